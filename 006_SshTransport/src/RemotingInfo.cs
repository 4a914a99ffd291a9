/*
 * Static product name, version and default charset name; utf8 exists in CharsetInfo.Charsets.
 */
namespace SshTransport
{
	internal class RemotingInfo
	{
		public RemotingInfo()
		{
		}

		public static string ProductName = "EvdeFen MySQL Remoting";

		public static string ProductVersion = "5.0.0";

		public static string DefaultCharset = "utf8";
	}
}
