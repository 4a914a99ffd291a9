// Stands in for the schema-script runtime that the part's source lacks: the retry settings of a
// connection (RetryPolicy.N: the first wait in milliseconds, J: the attempts) and the run of a
// response reader that keeps the errors it meets (Run, GetErrors).
using System;

namespace GoogleCalendarProvider
{
	internal class RetryPolicy
	{
		/// <summary>The wait before the first retry when an error names none; the connection has no retry setting.</summary>
		public const int DefaultWait = 1000;

		private readonly NativeConnection2 connection;
		private readonly ResponseReader reader;
		private readonly SimpleList<RetryRule> errors = new SimpleList<RetryRule>();

		public RetryPolicy(NativeConnection2 connection, ResponseReader reader)
		{
			this.connection = connection;
			this.reader = reader;
		}

		public static int N(NativeConnection2 connection) { return DefaultWait; }

		/// <summary>The attempts of a request: one, the connection has no retry setting.</summary>
		public static int J(NativeConnection2 connection) { return 1; }

		/// <summary>Runs the reader; an error it raises is kept (GetErrors).</summary>
		public void Run()
		{
			try
			{
				reader.Read();
			}
			catch (Exception e)
			{
				errors.Add(new RetryRule(e));
			}
		}

		public SimpleList<RetryRule> GetErrors() { return errors; }
	}
}
