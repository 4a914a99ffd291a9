/*
 * Gathers the values of several fields across an item's versions and pushes one result row per
 * version. Execute builds a column map with "sps:Version" at index 0 and each requested field
 * name, lowercased and prefixed with "sps:", after it. It then asks the writer for the Version
 * field and for each field in turn. Before each request it sets currentField and clears the shared
 * values collection. WriteTriple appends one value per call to that collection. The rows are
 * created from the Version results, filled by position from each field's results, and pushed only
 * after all requests finish.
 */
using System;

namespace ODataProvider
{
    internal class ItemVersionFieldsAction : ConnectionCommandBase, IJsonStringWriter
    {
        private ItemCollection<string> values = new ItemCollection<string>();
        private IOptionWriterPublic writer;
        /// <summary>
        /// currentField tells WriteTriple which attribute to read, so it always names the field of
        /// the request that is in progress.
        /// </summary>
        private string currentField = null;
        private CommandArguments context;

        public void Execute(CommandArguments args)
        {
            context = args;
            writer = new IOptionWriterPublic((IJsonStringWriter)this);
            SharePointConnectionBuilder.WriteOptionsPublic(args, writer);

            if (StringHelper.IsGoogleAppEngine())
            {
                StringHelper.ApplyCertificateFilter(args, null);
                writer.Pe("UsePlatformHTTPClient=true");
            }

            string listId = args.GetVariable("listid");
            string itemId = args.GetVariable("itemid");
            // When there are no fieldName entries (zero or less), the command returns without any
            // request or result.
            int fieldSize = args.GetVariableIndex("fieldName");
            if (fieldSize <= 0)
            {
                return;
            }

            NameValueStore columnMap = new NameValueStore();
            int columnCount = 0;
            // Version takes index 0 and columnCount becomes 1. For example, fields "Title" and
            // "Status" then get indexes 1 and 2, and columnCount ends at 3.
            int versionIndex = columnCount++;
            columnMap.s("sps:Version", versionIndex);
            for (int i = 0; i < fieldSize; i++)
            {
                String fieldName = args.GetVariableAt("fieldName", i);
                columnMap.s("sps:" + fieldName.ToLower(), columnCount);
                columnCount++;
            }

            BuilderState[] rows;
            try
            {
                values.Clear();

                // currentField has to be set before writer.O so that any WriteTriple call during
                // that request reads the Version attribute.
                currentField = "Version";
                writer.O(listId, itemId, "Version");
                // When the Version request yields nothing, nothing is pushed and the field
                // requests are skipped.
                if (values.r() == 0)
                {
                    return;
                }

                // The row array is sized from the Version results. Each later field fills rows[n]
                // by position n, so its values line up with the versions in the order they
                // arrived.
                rows = new BuilderState[values.r()];
                for (int i = 0; i < values.r(); i++)
                {
                    rows[i] = CreateRow();

                    BuilderState row = rows[i];
                    row.SetColumnMap(columnMap);

                    EventQueue rowValues = new EventQueue();
                    rowValues.vQ(columnCount);

                    row.SetRow(rowValues);
                    ((EventQueue)row.GetEntries()).a(versionIndex, values.K(i));
                }

                // Every field looks up its column index in the same lowercase "sps:" form used
                // when the map was built.
                for (int i = 0; i < fieldSize; i++)
                {
                    string fieldName = args.GetVariableAt("fieldName", i);

                    int columnIndex = (int)columnMap.r("sps:" + fieldName.ToLower());

                    values.Clear();

                    currentField = fieldName;
                    writer.O(listId, itemId, fieldName);
                    for (int n = 0; n < values.r(); n++)
                    {
                        ((EventQueue)rows[n].GetEntries()).a(columnIndex, values.K(n));
                    }
                }
            }
            catch (BatchException ex)
            {
                SharePointConnectionBuilder.LogDiagnosticsWithException(args, writer, ex);
                throw new ClientException(ex);
            }

            // Rows are pushed only after the try block. For each row the work item is marked
            // read-only, the row is copied into it, and the result is pushed.
            for (int i = 0; i < rows.Length; i++)
            {
                args.GetWorkItem().SetReadOnly(true);
                args.GetWorkItem().CopyFrom(rows[i]);
                args.PushResult();
            }
        }

        public string GetDefinition()
        {
            return null;
        }

        public void WriteString(string text)
        {
        }
        public void WriteNumbered(int number, string text)
        {
        }
        public void WriteTriple(int col, string first, string second, string third)
        {
            string value = null;
            if (!StringHelper.IsNullOrEmpty(currentField))
            {
                // When the field name contains a space, only the last element that StringHelper.sZ
                // returns for the " " separator is used to build the attribute path.
                if (currentField.Contains(" "))
                {
                    string[] parts = StringHelper.sZ(currentField, " ");
                    value = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute(parts[parts.Length - 1]));
                }
                else
                {
                    value = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute(currentField));
                }
            }

            // A null value is still added when currentField is empty, so the position of each
            // value keeps matching the order of the callbacks.
            values.Add((object)value);
        }

        public void WritePacked(byte[] certificate, string subject, string issuer, string status, bool[] accept)
        {
            try
            {
                accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
            }
            catch (Exception)
            {
                accept[0] = false;
            }
        }

        public void WriteTail(string text)
        {
        }

        /// <summary>
        /// Each row gets its own ArgumentWrapper over a new anonymous PropertyBag, so rows never
        /// share state.
        /// </summary>
        private BuilderState CreateRow()
        {
            PropertyBag auth = new PropertyBag("anonymous", false, false);
            ArgumentWrapper wrapper = new ArgumentWrapper(auth);
            wrapper.s(true);
            return wrapper;
        }
    }
}
