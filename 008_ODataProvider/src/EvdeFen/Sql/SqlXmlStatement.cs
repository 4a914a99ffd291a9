namespace EvdeFen.Sql
{
    /// <summary>A statement a dialect reads whose rows come from an XML document it holds.</summary>
    public class SqlXmlStatement : SqlStatement
    {
        private readonly string _xml;

        public SqlXmlStatement(IDialect dialectProcessor, string xml) : base(dialectProcessor)
        {
            _xml = xml;
        }

        public string GetXmlString()
        {
            return _xml;
        }

        public override object Clone()
        {
            SqlXmlStatement copy = new SqlXmlStatement(dialectProcessor, _xml);
            copy.Copy(this);
            return copy;
        }
    }
}
