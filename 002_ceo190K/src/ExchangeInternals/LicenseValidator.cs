using System;

namespace ceo190K {
	/// <summary>
	/// The rest of the licence validator: an OEM key validator is missing, so T refuses every key;
	/// no runtime key is derived (m gives none once the licence is checked) and V reports every
	/// key invalid.
	/// </summary>
	internal sealed partial class bEm {
		internal static bool T(string oemKey) {
			return false;
		}
		internal static string m(int version, Type type, out int status) {
			status = 0;
			VerifyLicense(version, type, ref status, new string[1], new int[1]);
			return null;
		}
		internal static int V(int version, string key) {
			if (key == null) {
				return 18;
			}
			byte[] installKey = new byte[17];
			GetInstallKey(installKey);
			return VtW.m(A(key + "\0"), installKey, version);
		}
		internal static void G(int version, Type type, ref int status, ref string serialNumber, bool flag) {
			string[] serial = new string[1];
			VerifyLicense(version, type, ref status, serial, new int[1]);
			serialNumber = serial[0];
		}
		/// <summary>The licence text for the provider information, or why there is none.</summary>
		internal static string Y() {
			int status = 0;
			try {
				return GetLicenseInfo(13, typeof(System.Data.CData.Exchange.ExchangeConnection), ref status);
			}
			catch (Exception ex) {
				return ex.Message;
			}
		}
		/// <summary>The licence state: its text (or why there is none) and the days left.</summary>
		internal static tg Q() {
			int status = 0;
			int[] days = new int[1];
			try {
				string text = VerifyLicense(13, typeof(System.Data.CData.Exchange.ExchangeConnection), ref status, new string[1], days);
				return new tg(text, days[0]);
			}
			catch (Exception ex) {
				return new tg(ex.Message, -1);
			}
		}
		/// <summary>The masked serial number of the installed licence.</summary>
		internal static string D(object a, object b, object c) {
			string[] serial = new string[1];
			int status = 0;
			VerifyLicense(13, typeof(System.Data.CData.Exchange.ExchangeConnection), ref status, serial, new int[1]);
			return serial[0];
		}
	}

	/// <summary>The licence checks when the provider is hosted by the sync application.</summary>
	internal static class bEC {
		internal static bool K() {
			return bEm.IsHostedBySync();
		}
		internal static void E(int version, Type type, string key, out int daysLeft) {
			int[] days = new int[1];
			int status = 0;
			bEm.VerifyLicense(version, type, ref status, new string[1], days);
			daysLeft = days[0];
		}
		internal static string r(int version, Type type, out int status) {
			return bEm.m(version, type, out status);
		}
	}
}
