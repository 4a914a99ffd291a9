using System;

namespace EvdeFen.Sql
{
    /// <summary>An error of the engine or of a command, with the code it is reported under.</summary>
    public class SqlEngineException : Exception
    {
        private readonly int _code;

        public SqlEngineException(int code, string message, Exception inner) : base(message, inner)
        {
            _code = code;
        }

        public int GetCode()
        {
            return _code;
        }
    }

    /// <summary>Builds the exceptions commands throw: a code, a message and the cause.</summary>
    public static class ErrorBuilder
    {
        public static Exception Build(int code)
        {
            return new SqlEngineException(code, "Error " + code + ".", null);
        }

        public static Exception Build(int code, string message)
        {
            return new SqlEngineException(code, message, null);
        }

        public static Exception Build(int code, string message, Exception inner)
        {
            return new SqlEngineException(code, message, inner);
        }

        /// <summary>An exception as it is, or another error wrapped with its message.</summary>
        public static Exception Build(Exception ex)
        {
            if (ex is SqlEngineException || ex is ArgumentException || ex is InvalidOperationException || ex is NotSupportedException)
                return ex;
            return new SqlEngineException(500, ex.Message, ex);
        }

        public static string Format(string format, params object[] args)
        {
            return args == null || args.Length == 0 ? format : string.Format(format, args);
        }
    }
}
