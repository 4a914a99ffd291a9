/*
 * A DROP TABLE statement with an IF EXISTS flag, which HasIfExists and GetDropIfExist both return.
 */
namespace EvdeFen.Sql
{
    /// <summary>DROP TABLE [IF EXISTS] table.</summary>
    public class SqlDropStatement : SqlStatement
    {
        private bool _hasIfExists;

        public SqlDropStatement() : base(null)
        {
        }

        public SqlDropStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public bool HasIfExists()
        {
            return _hasIfExists;
        }

        public bool GetDropIfExist()
        {
            return _hasIfExists;
        }

        public void SetIfExists(bool hasIfExists)
        {
            _hasIfExists = hasIfExists;
        }

        public override object Clone()
        {
            SqlDropStatement copy = new SqlDropStatement(dialectProcessor);
            copy.Copy(this);
            // The flag is set by hand after Copy because it is a private field of this class and
            // the class does not override Copy.
            copy._hasIfExists = _hasIfExists;
            return copy;
        }
    }
}
