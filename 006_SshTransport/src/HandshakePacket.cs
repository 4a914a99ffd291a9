/*
 * Holds the values of a server greeting. Initialize stores all nine arguments as given and always
 * returns 0. The getters hand back the scramble, capability bits, character set and plugin name
 * unchanged.
 */
namespace SshTransport
{
	internal class HandshakePacket : FieldHeaderBase
	{
		private byte protocolVersion;

		private string serverVersion;

		private int connectionId;

		/// <summary>
		/// The array is kept by reference, not copied, so later changes the caller makes to it show
		/// through GetScramble.
		/// </summary>
		private byte[] scramble;

		private int serverFlags;

		private int capabilities;

		private int characterSet;

		private int statusFlags;

		private string authPluginName;

		public int Initialize(byte protocol, string version, int threadId, byte[] scrambleData, int flags, int serverCapabilities, int charset, int status, string pluginName)
		{
			int value = protocol;
			protocolVersion = (byte)value;
			connectionId = threadId;
			this.capabilities = serverCapabilities;
			this.characterSet = charset;
			this.statusFlags = status;
			serverFlags = flags;
			scramble = scrambleData;
			serverVersion = version;
			authPluginName = pluginName;
			return 0;
		}

		public byte[] GetScramble()
		{
			return scramble;
		}

		public int GetCapabilities()
		{
			return capabilities;
		}

		public int GetCharacterSet()
		{
			return characterSet;
		}

		public string GetAuthPluginName()
		{
			return authPluginName;
		}
	}
}
