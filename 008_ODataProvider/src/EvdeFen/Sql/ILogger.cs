/*
 * Writes log entries tagged with a level and a code. The entry can come from text, a byte array or
 * a slice of one, a format string with arguments, or an exception.
 */
using System;

namespace EvdeFen.Sql
{
    public interface ILogger
    {
        void Log(int logLevel, string code, string message);
        void Log(int logLevel, string code, byte[] message);
        void Log(int logLevel, string code, byte[] message, int offset, int length);
        void Log(int logLevel, string code, string format, params string[] args);
        void LogException(int verbosity, string code, Exception ex);
    }
}
