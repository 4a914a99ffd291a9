/*
 * Writes leveled diagnostic entries to a log sink, doing nothing unless the configured level
 * reaches the entry's level and some target text has been appended. The logging overloads funnel
 * into LogMessage, which joins name, format and message into one entry. LogMessage hands the entry
 * to WriteEntry, which creates the sink lazily under a lock shared by all instances. Byte arrays
 * are first rendered as hex dumps.
 */
using System;

namespace SshTransport
{
	using ILogger = EvdeFen.Sql.ILogger;

    /// <summary>
    /// This class is the default MySQL logger.
    /// </summary>
	internal sealed class SqlLogger : ILogger
	{
        private int logLevel = 0;
		private string logTarget = null;
		internal LogFileSink sink;
		private SqlTextBuilder targetText = new SqlTextBuilder();

		public SqlLogger()
			: base()
		{
			Reset();
		}

		/// <summary>
		/// Clearing the level and target text turns logging off. logTarget and any sink already
		/// created are kept.
		/// </summary>
		public void Reset()
		{
			logLevel = 0;
			targetText.Clear();
		}

		public bool IsLoggingEnabled()
		{
			return logLevel > 0 && targetText.GetLength() > 0;
		}

		public int GetLevel()
		{
			return logLevel;
		}

		public void SetLevel(int level)
		{
			logLevel = level;
		}

		public void SetLogTarget(string target)
		{
			logTarget = target;
		}

		public int AppendText(string text)
		{
			return targetText.eY(text);
		}

		/// <summary>
		/// Each byte becomes two uppercase hex digits and a space, with a line break after every
		/// sixteenth byte. For example, bytes 0x0A and 0xFF give 0A FF.
		/// </summary>
		public void LogHexDump(int level, string name, byte[] data, int offset, int length)
		{
			if (logLevel >= level && targetText.GetLength() > 0)
			{
				TextBuffer text = new TextBuffer();
				text.Append("\r\n");
				int i = 1;
				int j = offset;
				while (j < length)
				{
					byte value = data[j];
					byte msb = (byte)((value >> 4) & 0xF);
					byte lsb = (byte)((value >> 0) & 0xF);
					text.Append(HexDigits[msb]);
					text.Append(HexDigits[lsb]);
					text.Append(" ");

					if (i % 16 == 0)
					{
						text.Append("\r\n");
					}

					j++;
					i++;
				}
				Log(level, name, text.ToString());
			}
		}

		public void Log(int level, string name, string message)
		{
			if (logLevel >= level && targetText.GetLength() > 0)
			{
				LogMessage(level, name, message, "");
			}
		}

		/// <summary>
		/// A null array gets length zero, and the next overload then skips it.
		/// </summary>
		public void Log(int level, string name, byte[] data)
		{
			Log(level, name, data, 0, (data != null) ? data.Length : 0);
		}

		public void Log(int level, string name, byte[] data, int offset, int length)
		{
			if (data != null)
			{
				LogHexDump(level, name, data, offset, length);
			}
		}

		public void Log(int level, string name, string messageTemplate, params string[] e)
		{
			string text = SecurityHelpers.FormatTemplate(messageTemplate, e);
			Log(level, name, text);
		}

		/// <summary>
		/// Only the level is checked here; Log checks the target text. The entry holds the message,
		/// the full type name and the stack trace on separate lines.
		/// </summary>
		public void LogException(int level, string name, Exception t)
		{
			if (level > logLevel)
			{
			}
			else
			{
				string typeName = t.GetType().FullName;
				Log(level, name, CryptoWrapException.GetMessage(t) + "\r\n" + typeName + "\r\n" + SecurityHelpers.GetStackTrace(t));
			}
		}

		public void LogWithValue(int level, string name, string format, int fcol)
		{
			if (logLevel >= level && targetText.GetLength() > 0)
			{
				SqlTextBuilder text = new SqlTextBuilder();
				text.Append(fcol);
				LogMessage(level, name, format, text.GetText());
			}
		}

		public void LogMessage(int level, string name, string format, string message)
		{
			if (logLevel >= level && targetText.GetLength() > 0)
			{
				SqlTextBuilder text = new SqlTextBuilder();
				text.Append(name);
				text.Append(" ");
				text.Append(format);
				text.Append(message);
				WriteEntry(level, text.GetText());
			}
		}

		/// <summary>
		/// The sink is built on the first write from the target text, level and logTarget as they
		/// are at that moment. If creation returns null, the entry is dropped and creation is tried
		/// again on the next write.
		/// </summary>
		private void WriteEntry(int level, string body)
		{
			lock (SyncRoot)
			{
				if (sink == null)
				{
					sink = LogFileSink.P(targetText.GetText(), logLevel, logTarget);
				}

				if (sink != null)
				{
					sink.G(level, body);
				}
			}
		}

		private static char[] HexDigits = { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F' };
        /// <summary>
        /// Because it is static, this one lock serializes sink creation and writes for every logger
        /// instance.
        /// </summary>
        private static Object SyncRoot = new Object();
    }
}
