/*
 * Uploads a file to a library through a spsUploadDocument request and optionally updates metadata
 * on the new item. Execute points the connection's _subsite at the library's folder path, builds
 * the request entries and passes them to the statement with a ProcedureExecutor and this object as
 * the sink. Accept outputs result for each row it receives and records the row's ID in itemId;
 * when ReturnID is on, it also outputs the document id fields. Paired MetadataName and
 * MetadataValue inputs are then passed to ListOperationBase.UpdateItem together with that itemId.
 */
using System;
using System.IO;


namespace SharePointProvider
{
    internal class UploadDocumentAction : IOperation, INodeSink
    {
        ListQueryStatement statement;
        /// <summary>
        /// Filled by Accept; UpdateItem receives whatever value was stored last, or "" if Accept
        /// was never called.
        /// </summary>
        string itemId = "";
        /// <summary>
        /// Set in Execute before the request is sent, so Accept sees the caller's choice.
        /// </summary>
        bool returnId = false;
        public void Accept(IDataNode2 node)
        {
            DataRecord row = ((IResponseWrapper)(object)node).P();
            statement.Kx("result", row.s("result"));
            itemId = row.s("ID");
            if (returnId == true)
            {
                statement.Kx("ID", itemId);
                statement.Kx("_dlc_DocId", row.s("_dlc_DocId"));
                statement.Kx("_dlc_DocIdUrl", row.s("_dlc_DocIdUrl"));
                statement.Kx("vti_author", row.s("vti_author"));
                statement.Kx("vti_etag", row.s("vti_etag"));
                statement.Kx("FileRef", row.s("FileRef"));
            }

            statement.Bt();
        }

        /// <summary>
        /// Returns null rather than a schema string.
        /// </summary>
        public string Describe()
        {
            string schema = null;
            return schema;
        }

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;

            string library = statement.BQ("Library");
            SharePointConnection2 conn = (SharePointConnection2)statement.Bt("connection");
            conn.SetConnectionProperty("_subsite", ListOperationBase.GetFolderPath(library));

            IDataNode2 parameters = DataRowFactory.C();
            int attribCount = statement.BS("MetadataName");
            int valueCount = statement.BS("MetadataValue");
            returnId = CamlHelpers.W(statement.BQ("ReturnID"), false);

            // Metadata also causes ReturnID=True to be sent, and the later UpdateItem call uses
            // the ID that Accept captures; the extra ID outputs still depend only on returnId.
            if (attribCount > 0 || returnId)
            {
                parameters.AddEntry("ReturnID", "True");
            }
            parameters.AddEntry("File", statement.BQ("File"));
            parameters.AddEntry("Library", library);
            parameters.AddEntry("list", library);
            parameters.AddEntry("Name", statement.BQ("Name"));
            parameters.AddEntry("operationname", "spsUploadDocument");


            ((IVisitableStatement)(object)statement).p(new ProcedureExecutor(), parameters, this);

            // This check runs after the upload call, so a mismatch raises the error after the file
            // has already been sent.
            if (attribCount != valueCount)
            {
                throw ErrorFactory.D("SharePoint Exception", "Each MetadataName must have a corresponding MetadataValue.", new object[0]);
            }

            if (attribCount > 0)
            {
                TypedHashtable<string, string> values = new TypedHashtable<string, string>();
                // Pairs are matched by index: the ith name goes with the ith value.
                for (int i = 0; i < attribCount; i++)
                {
                    values.Put(statement.Kl("MetadataName", i), statement.Kl("MetadataValue", i));
                }

                ListOperationBase.UpdateItem(statement, library, values, itemId);
            }
        }

    }
}
