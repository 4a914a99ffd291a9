/*
 * Builds the column list for a feed table. It runs an XML scan over the channel and item elements,
 * collects every reported column through AddRow, then emits one output row per column. The item
 * title column comes first, once, marked as the key; the remaining item columns follow, sorted and
 * renamed. Channel-level columns come last with a Feed prefix, and each row copies type, size,
 * description and XPath details from the scan.
 */
namespace RssDataProvider
{
    using System;

    internal class ListColumnsProcedure : ProcedureBase, IOperation, IResultSink
    {
        public string GetDescription() => "<mirorel:info desc='Retrieve and generate table columns from XML data.'> <input name=uri                        desc='The feed url' /><input name=user                       desc='The username used for authentication.' /><input name=password                   desc='The password used for authentication.' /><input name=authscheme                 desc='The authorization method to use. Only relevant if user and password are provided.' values='BASIC,DIGEST,NONE,NTLM,NEGOTIATE' default='NONE' /><input name=kerberostoken              desc='The kerberos token used for authentication.' /><output name='*'                       desc='Objects found.' /></mirorel:info>";

        internal StringList<ConfigReader> Rows = new StringList<ConfigReader>();

        public void Execute(ConfigSource p0)
        {
            InitArgs(p0);

            Setup();

            this.m_cOps.Push("repeatelement", ChannelPath);
            this.m_cOps.Push("subrepeatelement", ChannelPath + ItemPath);
            this.m_cOps.Push("getallrepeatelementtags", "TRUE");
            this.m_cOps.Push("indexparentnodes", "FALSE");
            this.m_cOps.Push("rowscandepth", "50");

            // The scan calls AddRow on this object for each column found, so Rows is filled before
            // the loop below runs.
            Ops.Exec(new XmlGetOperation(), this.m_cOps, this);

            var columns = new ItemList<ConfigReader>();
            var metacolumns = new ItemList<ConfigReader>();
            bool addedTitle = false;

            foreach (ConfigReader row in this.Rows)
            {
                string columnName = row.Get("ColumnName");

                // Rows whose names start with ItemPath belong to items. Only the first one equal
                // to ItemPath_TitleColumn, ignoring case, becomes the key and is emitted before
                // all others; any later match is treated as an ordinary column.
                if (columnName.StartsWith(ItemPath))
                {
                    if (!addedTitle && StringUtil2.EqualsIgnoreCase(columnName, ItemPath + "_" + TitleColumn))
                    {
                        UpdateColumn(row, TitleColumn, true);
                        addedTitle = true;
                    }
                    else
                    {
                        columns.Add(row);
                    }
                }
                else
                {
                    metacolumns.Add(row);
                }
            }

            AddColumns(columns);
            Publish(metacolumns);
        }

        private void AddColumns(ItemList<ConfigReader> a_getallcolumns)
        {
            foreach (ConfigReader row in a_getallcolumns.Sorted())
            {
                // Drops ItemPath and the separator after it: for an ItemPath of item,
                // item_pub_date becomes pub_date and then PubDate.
                string columnName = row.Get("ColumnName").Substring(ItemPath.Length + 1);

                UpdateColumn(row, ToColumnName(columnName), false);

            }
        }

        private void Publish(ItemList<ConfigReader> columns)
        {
            foreach (ConfigReader row in columns)
            {
                string columnName = "Feed" + ToColumnName(row.Get("ColumnName"));

                UpdateColumn(row, columnName, false);
            }
        }

        /// <summary>
        /// Clears the wildcard output, fills one column description and pushes it as a row. Every
        /// column is read-only and not required, and IsKey is set only when p_Conditional is true.
        /// </summary>
        private void UpdateColumn(ConfigReader row, string p_Name1, bool p_Conditional)
        {
            this.Ops.GetOutput().Remove("*");

            this.Ops.Add("ColumnName", p_Name1);
            this.Ops.Add("TableName", row.Get("TableName"));
            if (p_Conditional) this.Ops.Add("IsKey", "true");
            this.Ops.Add("DataTypeName", row.Get("DataTypeName"));
            this.Ops.Add("ColumnSize", row.Get("ColumnSize"));
            this.Ops.Add("Required", "false");
            this.Ops.Add("IsReadOnly", "true");
            this.Ops.Add("Description", row.Get("Description"));

            this.Ops.Add("other:xPath", row.Get("other:xPath"));
            this.Ops.Add("other:valueFormat", row.Get("other:valueFormat"));

            this.Ops.PushRow();
        }

        /// <summary>
        /// Capitalizes each underscore-separated part and joins the parts, so pub_date becomes
        /// PubDate.
        /// </summary>
        private string ToColumnName(string value)
        {
            string[] sA = StringUtil2.Split(value, true, "_");
            string ret = "";
            for (int i0 = 0; i0 < sA.Length; i0++)
            {
                ret += StringUtil2.Capitalize(sA[i0]);
            }
            return ret;
        }

        public void AddRow(ConfigReader p_Row)
        {
            this.Rows.Add(p_Row);
        }

    }
}
