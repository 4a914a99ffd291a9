/*
 * Reports product identifiers and license state through caller-supplied string arrays;
 * CheckLicense needs at least three slots and writes status text, days left, and "2" when days
 * left is zero or below, else "1".
 */
using FacebookConnector;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace System.Data.CData.Facebook
{
	/// <summary>
	/// Provides access to DataSync-specific licensing and productisation functionality.
	/// </summary>
	[ComVisible(false)]
	[Browsable(false)]
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class DataSync 
	{
		public static void GetPROD(String[] infos)
		{
			infos[0] = "RBPEA";
			infos[1] = "7285";
		}

		public static void CheckLicense(String[] infos)
		{
			int val = 0;
			int[] ret_val = new int[1];
			int code = 0;

			infos[0] = "1";
			infos[1] = "0";
			infos[2] = "";
			String[] sn = new String[1];
			// A failed lookup throws here, leaving infos at "1", "0", "".
			infos[2] = LicenseValidator.BuildLicenseStatus(13, typeof(FacebookConnection), ref code, sn, ret_val);
			val = ret_val[0];
			infos[0] = (val <= 0 ? "2" : "1");
			infos[1] = val + "";
		}
	}
}
