/*
 * Stores an error reply's code, SQL state and message and formats them as one line of text.
 */
namespace SshTransport
{
	internal class ErrorPacket : FieldHeaderBase
	{
		private short errorCode;

		private string charset;

		private string sqlState;

		private string message;

		/// <summary>
		/// Returns 0 regardless of input.
		/// </summary>
		public int Initialize(short code, string cs, string state, string text)
		{
			errorCode = code;
			charset = cs;
			sqlState = state;
			message = text;
			int result = 0;
			return result;
		}

		public short GetErrorCode()
		{
			short result = errorCode;
			return result;
		}

		public string GetSqlState()
		{
			string result = sqlState;
			return result;
		}

		public string GetMessage()
		{
			string result = message;
			return result;
		}

		/// <summary>
		/// With state "42000", message "Syntax error." and code 1064 the output is "[42000] Syntax
		/// error. (1064)". A null state drops the bracket part, a null message drops both text and
		/// code, and both null give an empty string.
		/// </summary>
		public string ToDisplayString()
		{
			TextBuffer sb = new TextBuffer();
			if (GetSqlState() != null)
			{
				sb.Append("[").Append(GetSqlState()).Append("] ");
			}
			if (GetMessage() != null)
			{
				sb.Append(GetMessage()).Append(" (").Append((object)GetErrorCode()).Append(")");
			}
			string result = sb.ToString();
			return result;
		}

		public static int MaxNameLength = 255;
	}
}
