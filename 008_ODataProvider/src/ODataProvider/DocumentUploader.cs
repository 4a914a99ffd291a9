/*
 * Uploads a document to a library and then, when metadata is supplied and an item ID came back,
 * writes that metadata onto the item. UploadDocument saves the command arguments in a field and
 * builds a request session with the operation name spsUploadDocument. It runs that session through
 * OperationExecutor with this object as the callback. AddResult writes the returned values onto
 * the saved arguments and records the item ID, which UploadDocument then passes to
 * BatchOperation.UpdateListItem. The arguments field therefore has to be set before the upload
 * call is made.
 */
using System;

namespace ODataProvider
{
    internal class DocumentUploader : ConnectionCommandBase, ScriptSource
    {
        private CommandArguments arguments;

        /// <summary>
        /// The "result" value is always copied and one result is always pushed. The ID, document
        /// ID, author, etag and FileRef values are added only when ReturnID was true. itemId is
        /// read from "ID" in both cases, so the metadata step can run without ReturnID.
        /// </summary>
        public void AddResult(BuilderState a)
        {
            PropertyBag b = ((ArgumentWrapper)(object)a).O();
            arguments.SetProperty("result", b.m("result"));
            itemId = b.m("ID");
            bool c = !returnId;
            if (!c)
            {
                arguments.SetProperty("ID", itemId);
                arguments.SetProperty("_dlc_DocId", b.m("_dlc_DocId"));
                arguments.SetProperty("_dlc_DocIdUrl", b.m("_dlc_DocIdUrl"));
                arguments.SetProperty("vti_author", b.m("vti_author"));
                arguments.SetProperty("vti_etag", b.m("vti_etag"));
                arguments.SetProperty("FileRef", b.m("FileRef"));
            }
            arguments.PushResult();
        }

        public string DescribeOperation()
        {
            return null;
        }

        public void UploadDocument(CommandArguments a)
        {
            // Saved first because AddResult, which runs during the upload call further down,
            // writes to these arguments.
            arguments = a;
            string b = a.GetVariable("Library");
            SharePointConnection2 c = (SharePointConnection2)a.GetContextProperty("connection");
            // Before the request is sent, the connection's _subsite is set to the parent path of
            // the library.
            c.SetConnectionProperty("_subsite", BatchOperation.GetParentPath(b));
            BuilderState d = SessionFactory.CreateSession();
            int e = a.GetVariableIndex("MetadataName");
            int g = a.GetVariableIndex("MetadataValue");
            // ReturnID defaults to false.
            returnId = StringHelper.ToBool(a.GetVariable("ReturnID"), false);
            string i;
            string j;
            StringDictionary<string, string> k;
            string[] l;
            string[] n;
            bool s = !returnId;
            if (!s)
            {
                d.PutValue("ReturnID", "True");
            }
            i = a.GetVariable("File");
            j = a.GetVariable("FileContent");
            // At least one of File or FileContent has to be non-empty; if both are given, both are
            // passed on.
            s = !StringHelper.IsNullOrEmpty(j) || !StringHelper.IsNullOrEmpty(i);
            if (!s)
            {
                throw new CompileException("500", "One of File or FileContent must be specified.");
            }
            d.PutValue("File", i);
            d.PutValue("FileContent", j);
            d.PutValue("Library", b);
            d.PutValue("list", b);
            d.PutValue("Name", a.GetVariable("Name"));
            d.PutValue("operationname", "spsUploadDocument");
            ((BusItemCaller)(object)a).CallWithCallback(new OperationExecutor(), d, this);
            // Metadata is written only after an item ID came back and e is non-zero. e and g must
            // be equal, otherwise names and values cannot be paired.
            s = !StringHelper.IsNullOrEmpty(itemId) && e != 0;
            if (s)
            {
                s = e == g;
                if (!s)
                {
                    throw ErrorMessages.CreateError("SharePoint Exception", "Each MetadataName must have a corresponding MetadataValue.", new object[0]);
                }
                k = new StringDictionary<string, string>();
                // With exactly one MetadataName, both it and MetadataValue are split with
                // SplitValues and paired by position. With several, each indexed name is paired
                // with the value at the same index.
                s = e == 1;
                if (!s)
                {
                    for (int p = 0; p < e; p++)
                    {
                        k.O(a.GetVariableAt("MetadataName", p), a.GetVariableAt("MetadataValue", p));
                    }
                }
                else
                {
                    try
                    {
                        l = BatchOperation.SplitValues(a, a.GetVariable("MetadataName"));
                        n = BatchOperation.SplitValues(a, a.GetVariable("MetadataValue"));
                        s = l.Length == n.Length;
                        if (!s)
                        {
                            throw ErrorMessages.CreateError("SharePoint Exception", "Each MetadataName must have a corresponding MetadataValue.", new object[0]);
                        }
                        for (int p = 0; p < l.Length; p++)
                        {
                            k.O(l[p], n[p]);
                        }
                    }
                    catch (CompileException)
                    {
                        k.O(a.GetVariable("MetadataName"), a.GetVariable("MetadataValue"));
                    }
                }
                BatchOperation.UpdateListItem(a, b, k, itemId);
            }
        }

        private string itemId = "";

        private bool returnId = false;
    }
}
