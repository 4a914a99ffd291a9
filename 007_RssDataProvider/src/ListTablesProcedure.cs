/*
 * Reports the single table name for the feed. A TableName connection property is returned as is,
 * without contacting the feed. Otherwise, when uri is set, the first item is read with the channel
 * title mapped to FeedTitle, and that title, turned into an identifier, names the table. With
 * neither set, no row is produced.
 */
namespace RssDataProvider
{
    using System.Text;

    internal class ListTablesProcedure : ProcedureBase, IOperation, IResultSink
    {
        private string feedTitle;

        public string GetDescription()
        {
            StringBuilder metadata = new StringBuilder();
            metadata.Append("<mirorel:info                     desc='Lists tables available for the dataset in the specified project.'>");
            metadata.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
            metadata.Append("<output name='tablename'      desc='The name of the returned table.' />");
            metadata.Append("<output name='*'              desc='Entities may be returned with many values.' />");
            metadata.Append("</mirorel:info>");
            return metadata.ToString();
        }

        public void Execute(ConfigSource p0)
        {
            InitArgs(p0);
            if (!StringUtil2.IsNullOrEmpty(Connection.GetConnectionProperty("TableName")))
            {
                this.Ops.Add("tablename", Connection.GetConnectionProperty("TableName"));
                this.Ops.PushRow();
            }
            else if (!StringUtil2.IsNullOrEmpty(this.m_cOps.Get("uri")))
            {
                Setup();

                this.m_cOps.Push("repeatElement", ChannelPath + ItemPath);
                this.m_cOps.Push("elementMapPath#", ChannelPath + "title");
                this.m_cOps.Push("elementMapName#", "FeedTitle");
                // Only one row is requested; the row sink passes it to ReadFeedTitle, which stores
                // the title for the check below.
                this.m_cOps.Push("limit", "1");
                this.m_cOps.Push("getallrepeatelementtags", "FALSE");

                Ops.Exec(new XmlGetRowsOperation(), this.m_cOps, this);

                // An empty title, or an identifier longer than 127 characters, falls back to Feed.
                if (!StringUtil2.IsNullOrEmpty(this.feedTitle))
                {
                    this.feedTitle = StringUtil2.ToIdentifier(this.feedTitle);
                    if (this.feedTitle.Length > 127)
                    {
                        this.feedTitle = "Feed";
                    }
                }
                else
                {
                    this.feedTitle = "Feed";
                }

                this.Ops.Add("tablename", this.feedTitle);
                this.Ops.PushRow();
            }
        }

        public void ReadFeedTitle(ConfigReader p_Row)
        {
            this.feedTitle = p_Row.Get("FeedTitle");
        }

        void IResultSink.AddRow(ConfigReader p_Row)
        {
            ReadFeedTitle(p_Row);
        }
    }
}
