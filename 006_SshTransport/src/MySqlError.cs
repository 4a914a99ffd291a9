/*
 * Bundles a numeric error code, an SQLSTATE string and a message, and predefines common errors
 * with empty messages.
 */
using System;

namespace SshTransport
{
	internal class MySqlError
	{
		private int code;

		private string sqlState;

		private string message;

		public MySqlError(int code, string strcode, string message)
		{
			this.code = code;
			sqlState = strcode;
			this.message = message;
		}

		/// <summary>
		/// Returns only the exception's Message; a null ex throws NullReferenceException.
		/// </summary>
		public static string GetExceptionMessage(Exception ex)
		{
			string result = ex.Message;
			return result;
		}

		/// <summary>
		/// SQLSTATE values repeat across entries: 42000 is shared by four errors and 08S01 by two,
		/// so the numeric code is what tells them apart.
		/// </summary>
		public static MySqlError GeneralError = new MySqlError(1037, "HY001", "");

		public static MySqlError ServerGoneError = new MySqlError(1043, "08S01", "");

		public static MySqlError SyntaxError = new MySqlError(1064, "42000", "");

		public static MySqlError UnknownTableError = new MySqlError(1148, "42000", "");

		public static MySqlError LostConnectionError = new MySqlError(1047, "08S01", "");

		public static MySqlError NotSupportedError = new MySqlError(1314, "0A000", "");

		public static MySqlError AccessDeniedError = new MySqlError(1045, "28000", "");

		public static MySqlError InvalidArgumentError = new MySqlError(2001, "42000", "");

		public static MySqlError UnknownProcedureError = new MySqlError(1149, "42000", "");
	}
}
