using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A statement that can't be parsed. SqlParser.Parse keeps it in failedParseException rather
    /// than throwing, and callers throw it or wrap its message.
    /// </summary>
    public class SqlParseException : Exception
    {
        private readonly string _statement;
        private readonly int _position;

        public SqlParseException(string message, string statement, int position)
            : base(position >= 0 ? string.Format("Malformed SQL Statement: {0} At position {1}.", message, position) : "Malformed SQL Statement: " + message)
        {
            _statement = statement;
            _position = position;
        }

        public string GetStatement()
        {
            return _statement;
        }

        public int GetPosition()
        {
            return _position;
        }
    }
}
