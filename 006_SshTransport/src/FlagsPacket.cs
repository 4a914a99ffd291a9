/*
 * Keeps an OK status and a server status word, and answers whether given status bits are set.
 */
namespace SshTransport
{
	internal class FlagsPacket : FieldHeaderBase
	{
		private short okStatus;

		private short serverStatus;

		public int SetFlags(short p_OK, short p_stateChanged)
		{
			okStatus = p_OK;
			serverStatus = p_stateChanged;
			int result = 0;
			return result;
		}

		public short GetServerFlags()
		{
			short result = serverStatus;
			return result;
		}

		public static int EofMarker = 254;

		public bool HasFlag(short status)
		{
			// True if any requested bit is set: status 3 with argument 2 gives true.
			bool result = ((int)serverStatus & (int)status) > 0;
			return result;
		}
	}
}
