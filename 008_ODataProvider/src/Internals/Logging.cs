using System;
using System.Collections.Generic;
using System.IO;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>Receives the log lines of a connection (the public connection raises its Log event from them).</summary>
	internal interface ILogSink
	{
		void Log(int level, string message);
	}

	/// <summary>
	/// A log destination by name: a file, or "SINKEVENT://..." for a sink only. Lines go to the file
	/// (a new file is begun, the old one kept as name.1 ... up to the file count, once it passes the
	/// size limit, "10MB", "500KB" or a number of bytes) and to the attached sink.
	/// </summary>
	internal sealed class Logger
	{
		private static readonly Dictionary<string, Logger> loggers = new Dictionary<string, Logger>(StringComparer.OrdinalIgnoreCase);

		private readonly string file;
		private readonly long maxSize;
		private readonly int maxCount;
		private int verbosity;
		private string prefix = "";
		private ILogSink sink;

		private Logger(string file, int verbosity, long maxSize, int maxCount)
		{
			this.file = file;
			this.verbosity = verbosity;
			this.maxSize = maxSize;
			this.maxCount = maxCount;
		}

		/// <summary>The logger of the file, made or set anew with the verbosity and limits.</summary>
		public static Logger n(string file, int verbosity, string maxSize, int maxCount)
		{
			lock (loggers)
			{
				Logger logger = new Logger(file, verbosity, ParseSize(maxSize), maxCount);
				Logger existing;
				if (loggers.TryGetValue(file, out existing)) logger.sink = existing.sink;
				loggers[file] = logger;
				return logger;
			}
		}

		/// <summary>The logger of the name, or null.</summary>
		public static Logger Get(string name)
		{
			Logger logger;
			lock (loggers) return name != null && loggers.TryGetValue(name, out logger) ? logger : null;
		}

		private static long ParseSize(string text)
		{
			if (StringHelper.IsNullOrEmpty(text)) return -1;
			string value = text.Trim().ToUpperInvariant();
			long factor = 1;
			if (value.EndsWith("KB")) { factor = 1024; value = value.Substring(0, value.Length - 2); }
			else if (value.EndsWith("MB")) { factor = 1024 * 1024; value = value.Substring(0, value.Length - 2); }
			else if (value.EndsWith("GB")) { factor = 1024L * 1024 * 1024; value = value.Substring(0, value.Length - 2); }
			long number;
			return long.TryParse(value.Trim(), out number) ? number * factor : -1;
		}

		/// <summary>Attaches the sink.</summary>
		public void a(ILogSink value) { this.sink = value; }

		/// <summary>Sets the text put before each line.</summary>
		public void Y(string value) { this.prefix = value ?? ""; }

		/// <summary>The logger's name (its file).</summary>
		public string q() { return this.file; }

		/// <summary>Writes the line when its level is within the verbosity.</summary>
		public void Write(int level, string message)
		{
			if (level > this.verbosity) return;
			string line = this.prefix + DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fff") + "\t" + level + "\t" + message;
			ILogSink target = this.sink;
			if (target != null) target.Log(level, line);
			if (this.file.StartsWith("SINKEVENT://", StringComparison.OrdinalIgnoreCase)) return;
			lock (this)
			{
				if (this.maxSize > 0 && File.Exists(this.file) && new FileInfo(this.file).Length >= this.maxSize) this.Roll();
				File.AppendAllText(this.file, line + Environment.NewLine);
			}
		}

		private void Roll()
		{
			int count = this.maxCount > 0 ? this.maxCount : 1;
			string oldest = this.file + "." + count;
			if (File.Exists(oldest)) File.Delete(oldest);
			for (int i = count - 1; i >= 1; i--) if (File.Exists(this.file + "." + i)) File.Move(this.file + "." + i, this.file + "." + (i + 1));
			File.Move(this.file, this.file + ".1");
		}

		/// <summary>The logger of the file, made (writing every level) when there is none yet.</summary>
		public static Logger V(string file) { return Get(file) ?? n(file, int.MaxValue, null, 0); }

		/// <summary>Writes the line when its level is within the verbosity.</summary>
		public void a(int level, string message) { this.Write(level, message); }

		public void Log(int level, string message) { this.Write(level, message); }

		/// <summary>Writes the formatted line when its level is within the verbosity.</summary>
		public void a(int level, string format, params object[] values) { this.Write(level, string.Format(format, values)); }

		// The names the online cookie operation (SharePointCookieActivity) calls.
		public static Logger getinstance(string file) { return V(file); }

		public static Logger GetLogger(string file) { return V(file); }
		public void log(int level, string format, string[] values) { this.a(level, format, (object[])values); }

		/// <summary>Drops the logger of the name.</summary>
		public static void Close(string name) { lock (loggers) if (name != null) loggers.Remove(name); }

		/// <summary>Sets the sink of the logger.</summary>
		public void SetSink(ILogSink value) { this.sink = value; }
	}

	/// <summary>The connection's logger: writes through the named Logger, levels up to the verbosity.</summary>
	internal sealed class NamedLogger : ILogger
	{
		private readonly string name;
		private readonly int verbosity;

		public NamedLogger(string name, int verbosity)
		{
			this.name = name;
			this.verbosity = verbosity;
		}

		private void Write(int level, string message)
		{
			if (level > this.verbosity) return;
			Logger logger = Logger.Get(this.name);
			if (logger != null) logger.Write(level, message);
		}

		public void Log(int logLevel, string code, string message) { this.Write(logLevel, StringHelper.IsNullOrEmpty(code) ? message : code + "\t" + message); }

		public void Log(int logLevel, string code, byte[] message) { this.Log(logLevel, code, message, 0, message == null ? 0 : message.Length); }

		public void Log(int logLevel, string code, byte[] message, int offset, int length)
		{
			if (logLevel > this.verbosity || message == null) return;
			this.Log(logLevel, code, System.Text.Encoding.UTF8.GetString(message, offset, length));
		}

		public void Log(int logLevel, string code, string format, string[] args) { this.Log(logLevel, code, args == null || args.Length == 0 ? format : string.Format(format, (object[])args)); }

		public void LogException(int verbosity, string code, Exception ex) { this.Log(verbosity, code, ex == null ? "" : ex.ToString()); }

		/// <summary>Closes the log.</summary>
		public void G() { Logger.Close(this.name); }

		/// <summary>Sets the sink the lines also go to.</summary>
		public void G(ILogSink sink)
		{
			Logger logger = Logger.Get(this.name);
			if (logger != null) logger.SetSink(sink);
		}
	}

	/// <summary>A writer the log lines of a connection are handed to, one line at a time.</summary>
	internal sealed class LogWriter
	{
		private readonly TextWriter writer;

		public LogWriter(TextWriter writer) { this.writer = writer; }

		/// <summary>Writes the line.</summary>
		public void X(string message)
		{
			lock (this.writer)
			{
				this.writer.WriteLine(message);
				this.writer.Flush();
			}
		}
	}

	/// <summary>The connection's logger over a log writer: levels up to the verbosity (and level -1) go to the writer.</summary>
	internal sealed class LogWriterLogger : ILogger
	{
		private readonly LogWriter writer;
		private readonly int verbosity;

		public LogWriterLogger(LogWriter writer, int verbosity)
		{
			this.writer = writer;
			this.verbosity = verbosity;
		}

		public void Log(int logLevel, string code, string message)
		{
			if (logLevel != -1 && logLevel > this.verbosity) return;
			this.writer.X(StringHelper.IsNullOrEmpty(code) ? message : code + "\t" + message);
		}

		public void Log(int logLevel, string code, byte[] message) { this.Log(logLevel, code, message, 0, message == null ? 0 : message.Length); }

		public void Log(int logLevel, string code, byte[] message, int offset, int length)
		{
			if (message == null) return;
			this.Log(logLevel, code, System.Text.Encoding.UTF8.GetString(message, offset, length));
		}

		public void Log(int logLevel, string code, string format, string[] args) { this.Log(logLevel, code, args == null || args.Length == 0 ? format : string.Format(format, (object[])args)); }

		public void LogException(int verbosity, string code, Exception ex) { this.Log(verbosity, code, ex == null ? "" : ex.ToString()); }
	}
}
