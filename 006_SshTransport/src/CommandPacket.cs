/*
 * Carries one client command code with its text argument and statement fields, and turns the code
 * into a readable name for display. ToString picks a label from the code and falls back to the
 * bare command name.
 */
namespace SshTransport
{
	internal class CommandPacket : FieldHeaderBase
	{
		private int command;

		private string argument;

		private string extraArgument;

		private byte flags;

		private short parameterCount;

		private long statementId;

		private long iterationCount;

		private byte[] payload;

		private CommandPacket()
		{
			// -1 is outside the 0 to 28 range that ToCommandName names, so an untouched packet
			// reports an empty name.
			command = -1;
			argument = null;
			extraArgument = null;
			flags = 0;
			parameterCount = 0;
			statementId = 0L;
			iterationCount = 0L;
			payload = null;
		}

		public string CommandName()
		{
			string result = CommandPacket.ToCommandName(command);
			return result;
		}

		/// <summary>
		/// Maps codes 0 through 28 to their COM_ names in order, for example 3 to COM_QUERY and 22
		/// to COM_STMT_PREPARE; any other value, negative ones included, gives an empty string.
		/// </summary>
		public static string ToCommandName(int cnt)
		{
			string result;
			switch (cnt)
			{
			case 0:
				result = "COM_SLEEP";
				break;
			case 1:
				result = "COM_QUIT";
				break;
			case 2:
				result = "COM_INIT_DB";
				break;
			case 3:
				result = "COM_QUERY";
				break;
			case 4:
				result = "COM_FIELD_LIST";
				break;
			case 5:
				result = "COM_CREATE_DB";
				break;
			case 6:
				result = "COM_DROP_DB";
				break;
			case 7:
				result = "COM_REFRESH";
				break;
			case 8:
				result = "COM_SHUTDOWN";
				break;
			case 9:
				result = "COM_STATISTICS";
				break;
			case 10:
				result = "COM_PROCESS_INFO";
				break;
			case 11:
				result = "COM_CONNECT";
				break;
			case 12:
				result = "COM_PROCESS_KILL";
				break;
			case 13:
				result = "COM_DEBUG";
				break;
			case 14:
				result = "COM_PING";
				break;
			case 15:
				result = "COM_TIME";
				break;
			case 16:
				result = "COM_DELAYED_INSERT";
				break;
			case 17:
				result = "COM_CHANGE_USER";
				break;
			case 18:
				result = "COM_BINLOG_DUMP";
				break;
			case 19:
				result = "COM_TABLE_DUMP";
				break;
			case 20:
				result = "COM_CONNECT_OUT";
				break;
			case 21:
				result = "COM_REGISTER_SLAVE";
				break;
			case 22:
				result = "COM_STMT_PREPARE";
				break;
			case 23:
				result = "COM_STMT_EXECUTE";
				break;
			case 24:
				result = "COM_STMT_SEND_LONG_DATA";
				break;
			case 25:
				result = "COM_STMT_CLOSE";
				break;
			case 26:
				result = "COM_STMT_RESET";
				break;
			case 27:
				result = "COM_SET_OPTION";
				break;
			case 28:
				result = "COM_STMT_FETCH";
				break;
			default:
				result = "";
				break;
			}
			return result;
		}

		public override string ToString()
		{
			string result;
			// Codes 2, 5 and 6 print the argument as a database, 3 and 22 as SQL, and 4 as a
			// table. A null argument prints as empty text, so code 3 with no argument yields "SQL:
			// ". Every other code shows its COM_ name.
			switch (command)
			{
			case 2:
				result = "Database: " + ((argument != null) ? argument : "");
				break;
			case 3:
			case 22:
				result = "SQL: " + ((argument != null) ? argument : "");
				break;
			case 4:
				result = "Table: " + ((argument != null) ? argument : "");
				break;
			case 5:
			case 6:
				result = "Database: " + ((argument != null) ? argument : "");
				break;
			default:
				result = CommandName();
				break;
			}
			return result;
		}
	}
}
