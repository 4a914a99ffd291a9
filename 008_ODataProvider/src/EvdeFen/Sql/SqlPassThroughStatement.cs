namespace EvdeFen.Sql
{
    /// <summary>A statement a dialect reads as text to send to the source as it is.</summary>
    public class SqlPassThroughStatement : SqlStatement
    {
        private readonly string _text;

        public SqlPassThroughStatement(IDialect dialectProcessor, string text) : base(dialectProcessor)
        {
            _text = text;
        }

        public string GetText()
        {
            return _text;
        }

        public override object Clone()
        {
            SqlPassThroughStatement copy = new SqlPassThroughStatement(dialectProcessor, _text);
            copy.Copy(this);
            return copy;
        }
    }
}
