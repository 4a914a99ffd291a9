using System;
using System.IO;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// Takes a streamed response as it arrives: its headers, then each line (OnDataReceived with
    /// a byte count of 1 for a line).
    /// </summary>
    internal interface IStreamListener
    {
        void OnHeader(string header, string value);
        void OnDataReceived(int byteCount, long position, int bufferSize, byte[] buffer);
    }

    /// <summary>
    /// Told when a streamed response ends (1: the stream was closed).
    /// </summary>
    internal interface IStreamEvents
    {
        void OnCloseRequested(int errno);
    }

    /// <summary>
    /// One chunk of a streamed response, as UTF-8 text.
    /// </summary>
    internal class ChunkParser
    {
        private byte[] buffer = new byte[0];

        public void InitBuffer(byte[] data)
        {
            buffer = data ?? new byte[0];
        }

        public string Content()
        {
            return Encoding.UTF8.GetString(buffer);
        }
    }

    /// <summary>
    /// Time and array helpers.
    /// </summary>
    internal static class ArrayUtil
    {
        public static long MillisecondsSinceMidnight()
        {
            return (long)DateTime.Now.TimeOfDay.TotalMilliseconds;
        }

        /// <summary>Copies length items of one array into another.</summary>
        public static void Copy(Array source, int sourceIndex, Array target, int targetIndex, int length)
        {
            Array.Copy(source, sourceIndex, target, targetIndex, length);
        }
    }

    /// <summary>
    /// Appends log lines to the file named by the logfile setting; without a file nothing is
    /// written.
    /// </summary>
    internal class Logger
    {
        private readonly string file;

        private Logger(string file)
        {
            this.file = file;
        }

        public static Logger Get(string file)
        {
            return new Logger(file);
        }

        public void Log(int verbosity, string message)
        {
            if (StringHelper.IsNullOrEmpty(file))
                return;
            lock (typeof(Logger))
                File.AppendAllText(file, DateTime.Now.ToString("s") + " [" + verbosity + "] " + message + Environment.NewLine);
        }
    }
}
