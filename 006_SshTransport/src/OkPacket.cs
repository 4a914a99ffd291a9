/*
 * Stores the fields of a success reply through Initialize, which always returns 0, and exposes
 * them through getters.
 */
namespace SshTransport
{
	internal class OkPacket : FieldHeaderBase
	{
		public static int Count = 0;

		private int affectedRows;

		private int lastInsertId;

		private short statusFlags;

		private short warningCount;

		private string message;

		public int Initialize(int affected, int insertId, short status, short warnings, string info)
		{
			affectedRows = affected;
			lastInsertId = insertId;
			statusFlags = status;
			warningCount = warnings;
			message = info;

			return 0;
		}

		public int GetAffectedRows()
		{
			return affectedRows;
		}

		public int GetLastInsertId()
		{
			return lastInsertId;
		}

		/// <summary>
		/// True when any bit of flag is set in statusFlags: status 0x0003 with flag 0x0002 gives
		/// true, and with flag 0x0004 gives false.
		/// </summary>
		public bool HasStatusFlag(short flag)
		{
			return (int)(statusFlags & flag) > 0;
		}
	}
}
