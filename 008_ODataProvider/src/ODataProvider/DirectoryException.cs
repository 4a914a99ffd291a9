using System;

namespace ODataProvider
{
	/// <summary>
	/// The error the clients and parsers raise: a numeric code with its message, or a wrapped
	/// exception.
	/// </summary>
	internal class DirectoryException : Exception
	{
		private int code;

		public DirectoryException(int code, string message) : base(message)
		{
			this.code = code;
		}

		/// <summary>The message of the error.</summary>
		public static string P(Exception error) { return error == null ? "" : error.Message; }

		public DirectoryException(string message) : base(message)
		{
			this.code = -1;
		}

		public DirectoryException(Exception inner) : base(inner == null ? "" : inner.Message, inner)
		{
			DirectoryException other = inner as DirectoryException;
			this.code = other != null ? other.code : -1;
		}

		public DirectoryException(Exception inner, int code, string message) : base(message, inner)
		{
			this.code = code;
		}

		/// <summary>The error code.</summary>
		public int G() { return this.code; }

		/// <summary>The error code.</summary>
		public int O() { return this.code; }
	}
}
