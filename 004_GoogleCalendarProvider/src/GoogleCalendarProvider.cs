/*
 * Decides whether the provider may run by locating a license record, validating it, and turning
 * the result into a display string or an exception. BuildLicenseText is the hub: it first walks
 * the call stack and returns an empty string for a qualifying caller. Otherwise it calls
 * ReadVersionedLicense, which calls ReadLicense once for the base key and again for a version
 * subkey when the stored version digits differ. ReadLicense takes its entries from a .lic file
 * under the application base directory when one exists, and from the HKEY_LOCAL_MACHINE registry
 * otherwise. A nonzero status from that chain becomes a thrown license error whose code letter is
 * 'A' plus the status.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Text;
using System.Windows.Forms;

using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>
	/// Holds raw key bytes as a License in a public field; Dispose clears that field, after which
	/// LicenseKey reports an empty string.
	/// </summary>
	internal sealed class LicenseKeyHolder : License
	{
		public LicenseKeyHolder(byte[] plat)
		{
			KeyData = plat;
		}

		public override void Dispose()
		{
			KeyData = null;
		}

		public override string LicenseKey
		{
			get
			{
				if (KeyData == null)
				{
					return "";
				}
				return LicenseHelper.S(KeyData, 0, KeyData.Length);
			}
		}

		public byte[] KeyData;
	}
}

namespace GoogleCalendarProvider
{
	internal sealed class LicenseChecker : LicenseHelper
	{
		static object syncLock = new object();
		/// <summary>
		/// 0 means not yet checked, 1 trusted and 2 checked but not trusted; only the first pass
		/// through the lock in IsCallerTrusted moves it away from 0.
		/// </summary>
		static int trustState = 0;
		/// <summary>
		/// Copies the 16 ASCII bytes of the fixed text into the start of buffer, which must be at
		/// least that long, then passes the buffer to p when scramble is nonzero; both wrappers
		/// below pass 1.
		/// </summary>
		static void FillProductKey(byte[] buffer, int scramble)
		{
			byte[] key = Encoding.ASCII.GetBytes("PRODUCT_KEY_0000");
			Array.Copy(key, buffer, key.Length);
			if (scramble != 0)
			{
				LicenseHelper.p(buffer, 80, 65);
			}
		}

		static void GetProductKey(byte[] buffer)
		{
			FillProductKey(buffer, 1);
		}

		static void FillActivationKey(byte[] buffer, int scramble)
		{
			byte[] key = Encoding.ASCII.GetBytes("ACTIVATE_KEY_000");
			Array.Copy(key, buffer, key.Length);
			if (scramble != 0)
			{
				LicenseHelper.p(buffer, 80, 65);
			}
		}

		static void GetActivationKey(byte[] buffer)
		{
			FillActivationKey(buffer, 1);
		}

		/// <summary>
		/// Double-checked locking: the unlocked read skips the lock once a result is cached, and
		/// the second read inside the lock stops two threads from both walking the stack.
		/// </summary>
		public static bool IsCallerTrusted()
		{
			if (trustState == 0)
			{
				lock (syncLock)
				{
					if (trustState == 0)
					{
						// Set to untrusted before the walk, so any exception swallowed below, such
						// as a frame with no declaring type, leaves the cached answer false
						// instead of causing a recheck.
						trustState = 2;
						try
						{
							string prefix = string.Format("{0}{1}{1}{2}us.SyncO{3}s.", 'R', 'S', 'B', 'p');
							StackFrame[] frames = new StackTrace(false).GetFrames();
							for (int index = 0; index < frames.Length; index++)
							{
								Type frameType = frames[index].GetMethod().DeclaringType;
								if (frameType.FullName.StartsWith(prefix))
								{
									// Only the first frame whose type name starts with the prefix
									// is judged; the break ends the walk whether or not its
									// assembly's public key matches the key of this assembly.
									if (KeyComparer.S(frames[index].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), typeof(LicenseChecker).Assembly.GetName().GetPublicKey()))
									{
										trustState = 1;
									}
									break;
								}
							}
						}
						catch
						{
						}
					}
				}
			}
			return trustState == 1;
		}

		/// <summary>
		/// Appends a terminating NUL to the key text before converting it to bytes; a null key is
		/// passed on as null.
		/// </summary>
		internal static void ValidateKey(int version, Type type, string key, ref int days)
		{
			ValidateKeyBytes(version, type, key != null ? LicenseHelper.c(key + "\0") : null, ref days);
		}

		internal static void ValidateKeyBytes(int version, Type type, byte[] key, ref int days)
		{
			// 18 is the status used when no key bytes are given, so a null key always falls
			// through to the full license lookup.
			int status = 18;
			if (key != null)
			{
				byte[] activationKey = new byte[17];
				GetActivationKey(activationKey);
				status = LicenseHelper.J(key, activationKey, version);
			}
			// A key that J accepts against the activation key returns at once and leaves days
			// unchanged.
			if (status == 0)
			{
				return;
			}
			int[] remaining = new int[1];
			// Otherwise the installed license decides: BuildLicenseText throws when it is invalid,
			// and otherwise reports the remaining days through the one-element array.
			BuildLicenseText(version, type, ref status, new string[1], remaining);
			days = remaining[0];
		}

		/// <summary>
		/// Looks in app_data and then in www\app_data under the application base directory; the
		/// first existing file wins, and null sends ReadLicense to the registry. Uri.LocalPath
		/// turns a URI-form base directory into a file system path.
		/// </summary>
		static string FindLicenseFile() 
		{ 
			string path = AppDomain.CurrentDomain.BaseDirectory; 
			Uri uri = new Uri(path); 
			string fileName = "System.Data.CData.GoogleCalendar.lic"; 
			path = Path.Combine(uri.LocalPath, "app_data\\" + fileName); 
			if (File.Exists(path)) 
				return path; 

			path = Path.Combine(uri.LocalPath, "www\\app_data\\" + fileName); 
			if (File.Exists(path)) 
				return path; 

			return null; 
		}

		/// <summary>
		/// Returns 0 or the value of f for a usable license, 6 when no record or serial is found, 7
		/// or 10 when the decoded data fails its checks, and 8 when the entry for this node is
		/// missing or fails H. The serial and licenseData outputs receive the stored serial and its
		/// encoded bytes.
		/// </summary>
		static int ReadLicense(string keyPath, byte[] productKey, ref string serial, ref byte[] licenseData)
		{
			byte[] nodeValue = null;
			string line;
			Hashtable entries = null;
			byte[] nodeId = new byte[20];
			nodeId[0] = (byte)42;
			nodeId[1] = 0;
			int result = 0;
			string licenseFile = FindLicenseFile();
			if (licenseFile != null)
			{
				entries = new Hashtable();
				StreamReader reader = File.OpenText(licenseFile);
				try
				{
					// The file has the layout of a registry export: entries follow a header naming
					// the same HKEY_LOCAL_MACHINE key path and end at the first blank line.
					string section = "[HKEY_LOCAL_MACHINE\\" + keyPath + "]";
					while ((line = reader.ReadLine()) != null)
					{
						if (line.Equals(section))
						{
							break;
						}
					}
					if (line == null)
					{
						return 6;
					}
					char[] quotes = new char[]{'"'};
					while ((line = reader.ReadLine()) != null)
					{
						if (line.Length == 0)
						{
							break;
						}
						// Each entry is name=value, with double quotes trimmed from both parts; a
						// line without '=' or a repeated name throws, and the finally block still
						// closes the reader.
						int separator = line.IndexOf("=");
						string name = line.Substring(0, separator);
						string value = line.Substring(separator + 1);
						entries.Add(name.Trim(quotes), value.Trim(quotes));
					}
				}

				finally
				{
					reader.Close();
				}
				if (!entries.Contains("@"))
				{
					return 6;
				}
				serial = (string)entries["@"];
				licenseData = KeyEncoder.a(serial + "\0");
				// An RTK entry that J accepts against the activation key returns straight away,
				// skipping the node lookup below.
				if (entries.Contains("RTK"))
				{
					byte[] runtimeKey = LicenseHelper.c(entries["RTK"] + "\0");
					byte[] activationKey = new byte[17];
					GetActivationKey(activationKey);
					if (LicenseHelper.J(runtimeKey, activationKey, 1) == 0)
					{
						return LicenseHelper.f(licenseData);
					}
				}
			}
			else
			{
				try
				{
					// A missing registry key throws inside this try and becomes 6, while a
					// SecurityException is rethrown as a license error carrying its message.
					object value = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue("");
					if (value == null)
					{
						return 6;
					}
					serial = (string)value;
					licenseData = KeyEncoder.a((string)value + "\0");
				}
				catch (System.Security.SecurityException ex)
				{
					string key = "LicenseException";
					string format = "Error reading registry: {0}";
					object[] args = new object[]{ex.Message};
					throw ErrorFactory.T(key, format, args);
				}
				catch (Exception)
				{
					return 6;
				}
			}
			LicenseHelper.J(licenseData, 0);
			if (licenseData[0] == 0)
			{
				return 7;
			}
			if (!LicenseHelper.J(licenseData[5]))
			{
				return 10;
			}
			// When D accepts byte 5 the lookup uses the wildcard entry; otherwise it uses an entry
			// named by the first 8 characters of the string from M.
			if (LicenseHelper.D(licenseData[5]))
			{
				nodeId[0] = 42;
				nodeId[1] = 0;
			}
			else
			{
				nodeId = KeyEncoder.a(LicenseHelper.M());
			}
			try
			{
				string nodeName = LicenseHelper.S(nodeId, 0, 8);
				// A leading '*' (byte 42) collapses the name to the single-character wildcard key.
				if (nodeName[0] == '*')
				{
					nodeName = "*";
				}
				object value = null;
				if (entries != null)
				{
					value = entries[nodeName];
				}
				else
				{
					value = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue(nodeName);
				}
				if (value == null)
				{
					return 8;
				}
				nodeValue = KeyEncoder.a((string)value + "\0");
			}
			catch (Exception)
			{
				return 8;
			}
			// In the wildcard case H receives null instead of the node bytes.
			if (nodeId[0] == 42)
			{
				result = LicenseHelper.H(licenseData, null, nodeValue, productKey);
			}
			else
			{
				result = LicenseHelper.H(licenseData, nodeId, nodeValue, productKey);
			}
			if (result != 0)
			{
				return 8;
			}
			return LicenseHelper.f(licenseData);
		}

		/// <summary>
		/// The license stores its version as two ASCII digits at bytes 6 and 7: for example '1','2'
		/// gives 10*1+2 = 12. When w accepts byte 5 and version 13 is asked for, keyPath\13 is read
		/// and must match exactly, else 10 or 11 is returned. A 5 from that second read falls back
		/// to the first result, which is 0 at that point.
		/// </summary>
		static int ReadVersionedLicense(string keyPath, byte[] productKey, int version, ref string serial, ref byte[] licenseData)
		{
			int result = ReadLicense(keyPath, productKey, ref serial, ref licenseData);
			if (result != 0)
			{
				return result;
			}
			if (licenseData == null)
			{
				return result;
			}
			if (!LicenseHelper.w(licenseData[5]))
			{
				return result;
			}
			if (version == 10 * (licenseData[6] - 48) + licenseData[7] - 48)
			{
				return 0;
			}
			int previous = result;
			keyPath += "\\" + version;
			result = ReadLicense(keyPath, productKey, ref serial, ref licenseData);
			if (result != 0)
			{
				if (result == 5)
				{
					return previous;
				}
				return result;
			}
			if (!LicenseHelper.w(licenseData[5]))
			{
				return 10;
			}
			if (version != 10 * (licenseData[6] - 48) + licenseData[7] - 48)
			{
				return 11;
			}
			return 0;
		}

		/// <summary>
		/// Convenience wrappers that discard the serial and day outputs by passing fresh
		/// one-element arrays.
		/// </summary>
		internal static string GetLicenseText(int version, Type type, ref int status)
		{
			string text = GetLicenseTextWithInfo(version, type, ref status, new string[1]);
			return text;
		}

		internal static string GetLicenseTextWithInfo(int version, Type type, ref int status, string[] serial)
		{
			string text = BuildLicenseText(version, type, ref status, serial, new int[1]);
			return text;
		}

		/// <summary>
		/// serial and days are one-element arrays used as output slots; days starts at -1, so the
		/// early return below reports -1.
		/// </summary>
		internal static string BuildLicenseText(int version, Type type, ref int status, string[] serial, int[] days)
		{
			string message = "";
			byte[] productKey = new byte[16];
			GetProductKey(productKey);
			days[0] = -1;
			byte[] licenseData = null;
			try
			{
				string prefix = string.Format("{0}{1}{1}{2}us.SyncO{3}s.", 'R', 'S', 'B', 'p');
				StackFrame[] frames = new StackTrace(false).GetFrames();
				for (int index = 0; index < frames.Length; index++)
				{
					Type frameType = frames[index].GetMethod().DeclaringType;
					if (frameType.FullName.StartsWith(prefix))
					{
						// A caller type with the prefix, the same public key as this assembly and
						// an assembly major version above 18 skips the license read and gets an
						// empty string. Unlike IsCallerTrusted, this walk continues past frames
						// that do not qualify.
						if (KeyComparer.S(frames[index].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), typeof(LicenseChecker).Assembly.GetName().GetPublicKey()) && frames[index].GetMethod().DeclaringType.Assembly.GetName().Version.Major > 18)
						{
							serial[0] = "";
							return serial[0];
						}
					}
				}
			}
			catch
			{
			}
			status = ReadVersionedLicense("SOFTWARE\\CData\\RT\\EGPEA", productKey, version, ref serial[0], ref licenseData);
			if (status != 0)
			{
				// The code letter is 'A' plus the status, so status 8 shows as 'I' and status 6 as
				// 'G'.
				char code = 'A';
				code = (char)(code + status);
				string nodeId = LicenseHelper.M();
				string product = "CData Data Sync for GoogleCalendar";
				string site = "the About page to install a new trial license";
				string email = "support@vendor.example";
				// Statuses 8 and 9 get their own messages; every other status uses the generic
				// not-found text.
				switch (status)
				{
					case 8:
						message = "This system contains a license for {0} that has been installed but not activated.  You must run setup in order to activate the license on this system [code: {3} nodeid: {4}].";
						break;
					case 9:
						message = "This system contains a trial license for {0} that has expired.  Please visit {1} or email {2} for information on purchasing a license or extending your trial [code: {3} nodeid: {4}].";
						break;
					default:
						message = "Could not find a valid license for using {0} on this system.  To obtain a trial license, please visit {1} or email {2} [code: {3} nodeid: {4}].";
						break;
				}
				string key = "LicenseException:" + code;
				string format = message;
				object[] args = new object[]{product, site, email, code, nodeId};
				throw ErrorFactory.T(key, format, args);
			}
			if (status == 0 || status == 8 || status == 9)
			{
				// Masks the serial: dashes removed, an X prefix ensured, then up to 19 characters
				// regrouped in fives. For example, ABCD-EFGH-IJKL becomes XABCDEFGHIJKL and then
				// XABCD-EFGHI-JKL*-*****.
				serial[0] = serial[0].Replace("-", "");
				if (!serial[0].StartsWith("X"))
				{
					serial[0] = "X" + serial[0];
				}
				int count = 0;
				string masked = "";
				for (int index = 0; index < serial[0].Length; index++)
				{
					char ch = serial[0][index];
					if (count > 0 & count % 5 == 0)
					{
						masked += "-";
					}
					masked += ch;
					count++;
					if (count >= 19)
					{
						break;
					}
				}
				serial[0] = masked + "*-*****";
			}
			days[0] = LicenseHelper.I(licenseData);
			// When U accepts byte 5, the caller sees the remaining-day string instead of the
			// masked serial.
			if (LicenseHelper.U(licenseData[5]))
			{
				return "EXPIRING TRIAL [" + days[0] + " DAYS LEFT]";
			}
			return serial[0];
		}
	}
}

namespace System.Data.CData.GoogleCalendar
{
	[Browsable(false), ComVisible(false), EditorBrowsable(EditorBrowsableState.Never)]
	public class Nuget
	{
		/// <summary>
		/// Runs the license check through LicenseKeyStore.o and, on any exception, shows an
		/// OK/Cancel box with the code letter and the string from M. Choosing OK opens a license
		/// page whose query carries plat (only when non-empty), the code, the build value, that
		/// string and the serial.
		/// </summary>
		public static void CheckNugetLicense(string plat)
		{
			string caption = "CData ADO.NET Provider for Google Calendar 2019";
			int status = 0;
			string serial = null;
			try
			{
				global::GoogleCalendarProvider.LicenseKeyStore.o(0, null, ref status, ref serial, false);
			}
			catch (Exception)
			{
				// status holds whatever o left in it before throwing; if o never changed it, the 0
				// gives code 'A'.
				char code = (char)(65 + status);
				string format = "A valid license must be installed before using this product. Click OK below to visit our site and obtain trial keys. [Code {0}: NodeId: {1}]";
				string message = string.Format(format, code, global::GoogleCalendarProvider.LicenseHelper.M());
				if (MessageBox.Show(message, caption, MessageBoxButtons.OKCancel) == DialogResult.OK)
				{
					string url = "http://www.vendor.example/lic/?prod=EGREA";
					if (!String.IsNullOrEmpty(plat))
					{
						url += "&a=" + plat;
					}
					string target = url + "&code=" + code + "&bld=7285&nodeid=" + global::GoogleCalendarProvider.LicenseHelper.M() + "&sno=" + serial;
					Process.Start(target);
				}
			}
		}
	}
}
