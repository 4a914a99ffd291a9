/*
 * Runs LicenseKeyStore.P and, if it throws, shows an OK/Cancel box with a code letter and the
 * value of LicenseHelper.A(). Choosing OK opens a web page whose query carries the product code,
 * escaped platform, code letter, build, that value and the serial.
 */
using FacebookConnector;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace System.Data.CData.Facebook
{
	[ComVisible(false)]
	[Browsable(false)]
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class Nuget
	{
		public static void CheckNugetLicense(string plat)
		{
			String caption = "CData ADO.NET Provider for Facebook 2019";
			int code = 0;
			String sn = null;

			try
			{
				LicenseKeyStore.P(0, null, ref code, ref sn, false);
			}
			catch (Exception)
			{
				// code holds whatever P stored before throwing, so 0 gives 'A' and 6 gives 'G'.
				char dcode = (char)((int)'A' + code);
				String message = "A valid license must be installed before using this product. " +
					"Click OK below to visit our site and obtain trial keys. [Code {0}: NodeId: {1}]";

				if (MessageBox.Show(String.Format(message, dcode, LicenseHelper.A()), caption, MessageBoxButtons.OKCancel) == DialogResult.OK)
				{
					String url = "http://www.provider.example/lic/?prod=RBREA";
					if (!String.IsNullOrEmpty(plat))
						url += "&a=" + Uri.EscapeDataString(plat);
					url += "&code=" + dcode + "&bld=7285&nodeid=" + LicenseHelper.A() + "&sno=" + sn;
					Process.Start(url);
				}
			}
		}
	}
}
