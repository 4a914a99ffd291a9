using System;

namespace EvdeFen.Sql
{
    /// <summary>A warning a data access gives with a result, as the command lists them.</summary>
    public class SQLWarning
    {
        private readonly string _message;
        private readonly int _code;

        public SQLWarning(string message) : this(message, 0)
        {
        }

        public SQLWarning(string message, int code)
        {
            _message = message;
            _code = code;
        }

        public string GetMessage()
        {
            return _message;
        }

        public int GetCode()
        {
            return _code;
        }

        public override string ToString()
        {
            return _message;
        }
    }
}
