namespace RssDataProvider
{
    using System;

    /// <summary>
    /// The SELECT of the feed table: one row per item, with the columns that ListColumns reports
    /// (item tags, and channel tags with a "Feed" prefix). Each column is read at its xPath.
    /// </summary>
    internal class GetFeedProcedure : ProcedureBase, IOperation, IResultSink
    {
        public string GetDescription() => "<mirorel:info desc='Retrieve the items of the feed.'> <input name=uri desc='The feed url' /><input name=user desc='The username used for authentication.' /><input name=password desc='The password used for authentication.' /><input name=authscheme desc='The authorization method to use. Only relevant if user and password are provided.' values='BASIC,DIGEST,NONE,NTLM,NEGOTIATE' default='NONE' /><input name=kerberostoken desc='The kerberos token used for authentication.' /><output name='*' desc='The columns of each item.' /></mirorel:info>";

        private ItemList<ConfigReader> columns;

        public void Execute(ConfigSource p0)
        {
            InitArgs(p0);
            // The column list is the one the connection already read, or a new listing.
            columns = p0.GetObject("_columns") as ItemList<ConfigReader>;
            if (columns == null)
            {
                ResultRows listed = new ResultRows();
                Ops.Exec(new ListColumnsProcedure(), new ConfigReader(m_cOps), listed);
                columns = listed.Rows;
            }

            Setup();
            ConfigReader request = new ConfigReader(m_cOps);
            request.Push("repeatelement", ChannelPath + ItemPath);
            request.Push("getallrepeatelementtags", "FALSE");
            // Channel columns are read once, at their path below the channel, and added to every
            // item row under their column name.
            foreach (ConfigReader column in columns)
            {
                if (!IsItemColumn(column))
                {
                    request.Add("elementmappath", ChannelPath + column.Get("other:xPath"));
                    request.Add("elementmapname", column.Get("ColumnName"));
                }
            }
            Ops.Exec(new XmlGetRowsOperation(), request, this);
        }

        /// <summary>An item as the XML read gives it: its values named by their path below the item.</summary>
        public void AddRow(ConfigReader p_Row)
        {
            foreach (ConfigReader column in columns)
            {
                string name = column.Get("ColumnName");
                string value;
                if (IsItemColumn(column))
                {
                    string path = column.Get("other:xPath").Substring(ItemPath.Length + 1);
                    value = p_Row.Get(path);
                    // A repeated tag (several categories) gives all its values, one a line.
                    for (int i = 1; i < p_Row.Count(path); i++)
                    {
                        value += "\r\n" + p_Row.GetAt(path, i);
                    }
                }
                else
                {
                    value = p_Row.Get(name);
                }
                Ops.Add(name, value);
            }
            Ops.PushRow();
        }

        private bool IsItemColumn(ConfigReader column)
        {
            string path = column.Get("other:xPath") ?? "";
            return path.StartsWith(ItemPath + "/");
        }
    }

    /// <summary>Keeps the rows an operation pushes.</summary>
    internal class ResultRows : IResultSink
    {
        internal ItemList<ConfigReader> Rows = new ItemList<ConfigReader>();

        public void AddRow(ConfigReader p_Row) { Rows.Add(p_Row); }
    }
}
