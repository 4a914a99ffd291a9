/*
 * Checks for an installed license and turns the outcome into a status string or an exception.
 * BuildLicenseStatus fills the product key and may return early for a matching caller on the
 * stack. It then has ReadVersionedLicense read the serial and activation from a .lic file under
 * the application base directory, or from the registry. A nonzero code is thrown with a code
 * letter; zero yields a trial-days string or a formatted serial. IsTrustedCaller caches its own
 * stack check in static state.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Security;
using System.Text;
using System.Threading;

namespace FacebookConnector
{
	internal sealed class LicenseValidator : LicenseHelper
	{
		/// <summary>
		/// Both strings are 16 ASCII characters: they fill FillProductKey's 16-byte array exactly
		/// and leave the last byte of FillRuntimeKey's 17-byte array at zero.
		/// </summary>
		private const string ProductKeyPlaceholder = "PRODUCT_KEY_PH16";
		private const string RuntimeKeyPlaceholder = "RUNTIME_KEY_PH16";

		private static Object syncLock = new Object();
		/// <summary>
		/// 0 means not yet checked, 2 means checked and not trusted, 1 means trusted; once nonzero
		/// it never changes, so the stack scan runs at most once per AppDomain.
		/// </summary>
		private static int trustState = 0;

		private static void FillProductKey(byte[] key, int transform)
		{
			Encoding.ASCII.GetBytes(ProductKeyPlaceholder).CopyTo(key, 0);
			if (transform != 0)
			{
				LicenseHelper.E(key, (byte)80, (byte)65);
			}
		}

		private static void FillProductKey(byte[] key)
		{
			LicenseValidator.FillProductKey(key, 1);
		}

		private static void FillRuntimeKey(byte[] key, int transform)
		{
			Encoding.ASCII.GetBytes(RuntimeKeyPlaceholder).CopyTo(key, 0);
			if (transform != 0)
			{
				LicenseHelper.E(key, (byte)80, (byte)65);
			}
		}

		private static void FillRuntimeKey(byte[] key)
		{
			LicenseValidator.FillRuntimeKey(key, 1);
		}

		public static bool IsTrustedCaller()
		{
			// The outer test skips the lock once a state is settled; the inner one stops a thread
			// that waited on the lock from scanning again.
			if (trustState == 0)
			{
				Monitor.Enter(syncLock);
				try
				{
					if (trustState == 0)
					{
						// Set before scanning so that an exception swallowed by the empty catch,
						// or a stack with no matching frame, leaves the answer settled as
						// untrusted.
						trustState = 2;
						StackFrame[] frames;
						int i;
						try
						{
							String callerNamespace = String.Format("{0}{1}{1}{2}us.SyncO{3}s.", 'R', 'S', 'B', 'p');
							frames = (new StackTrace()).GetFrames();
							for (i = 0; frames != null && i < frames.Length; i++)
							{
								Type declaringType = frames[i].GetMethod().DeclaringType;
								// Frames outside the formatted prefix are skipped; the first
								// matching frame decides, since the loop breaks after it either
								// way.
								if (!declaringType.FullName.StartsWith(callerNamespace))
								{
									continue;
								}
								if (KeyComparer.q(frames[i].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), (typeof(LicenseValidator)).Assembly.GetName().GetPublicKey()))
								{
									trustState = 1;
								}
								break;
							}
						}
						catch
						{
						}
					}
				}
				finally
				{
					Monitor.Exit(syncLock);
				}
			}
			return trustState == 1;
		}

		internal static void ValidateLicenseKey(int version, Type licensedType, String runtimeKey, ref int daysLeft)
		{
			LicenseValidator.ValidateLicenseBytes(version, licensedType, (runtimeKey != null ? LicenseHelper.M(runtimeKey + "\0") : null), ref daysLeft);
		}

		internal static void ValidateLicenseBytes(int version, Type licensedType, byte[] runtimeKey, ref int daysLeft)
		{
			int result = 18;
			if (runtimeKey != null)
			{
				byte[] key = new byte[17];
				LicenseValidator.FillRuntimeKey(key);
				result = LicenseHelper.j(runtimeKey, key, version);
			}
			// Zero from LicenseHelper.j accepts the runtime key and leaves daysLeft as the caller
			// had it.
			if (result == 0)
			{
				return;
			}
			int[] days = new int[1];
			// BuildLicenseStatus throws on any failed lookup; on success only the days count is
			// kept and the serial array is discarded.
			BuildLicenseStatus(version, licensedType, ref result, new String[1], days);
			daysLeft = days[0];
		}

		private static String FindLicenseFile()
		{
			// The base directory goes through Uri.LocalPath, and app_data is tried before
			// www\app_data; a null result sends ReadLicense to the registry instead.
			String path = AppDomain.CurrentDomain.BaseDirectory;
			Uri uri = new Uri(path);
			String licenseFileName = "System.Data.CData.Facebook.lic";
			path = Path.Combine(uri.LocalPath, "app_data\\" + licenseFileName);
			if (File.Exists(path))
			{
				return path;
			}
			path = Path.Combine(uri.LocalPath, "www\\app_data\\" + licenseFileName);
			if (File.Exists(path))
			{
				return path;
			}
			return null;
		}

		private static int ReadLicense(String keyPath, byte[] productKey, ref String serial, ref byte[] licenseBytes)
		{
			byte[] activation = null;
			Hashtable entries = null;

			// 42 is the ASCII code of '*'; a node id starting with it later selects the "*" value
			// name and a null node id in the final LicenseHelper.I call.
			byte[] nodeId = new byte[20];
			nodeId[0] = 42;
			nodeId[1] = 0;
			int checkResult = 0;
			String licenseFile = LicenseValidator.FindLicenseFile();
			if (licenseFile != null)
			{
				entries = new Hashtable();
				StreamReader reader = File.OpenText(licenseFile);
				try
				{
					// The key path becomes a bracketed section header in the style of a registry
					// export, e.g. [HKEY_LOCAL_MACHINE\...\RBPEA], and lines are skipped until one
					// matches it exactly.
					keyPath = ("[HKEY_LOCAL_MACHINE\\" + keyPath + "]");
					String line;
					while ((line = reader.ReadLine()) != null && !line.Equals(keyPath))
					{
					}
					if (line == null)
					{
						return 6;
					}
					char[] quotes = new char[]
					{
						'"'
					};
					// Entries are name=value lines up to the first blank line or end of file, with
					// double quotes trimmed; a repeated name makes Hashtable.Add throw, and the
					// finally still closes the reader.
					while ((line = reader.ReadLine()) != null && line.Length != 0)
					{
						int separator = line.IndexOf("=");
						String name = line.Substring(0, separator);
						String value = line.Substring(separator + 1);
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
				serial = (String)entries["@"];
				licenseBytes = KeyEncoder.H(serial + "\0");
				// An RTK entry that passes LicenseHelper.j with version 1 returns early and skips
				// the activation lookup.
				if (entries.Contains("RTK"))
				{
					byte[] runtimeKey = LicenseHelper.M(entries["RTK"] + "\0");
					byte[] key = new byte[17];
					LicenseValidator.FillRuntimeKey(key);
					if (LicenseHelper.j(runtimeKey, key, 1) == 0)
					{
						return LicenseHelper.V(licenseBytes);
					}
				}
			}
			else
			{
				try
				{
					// A missing key makes OpenSubKey return null, so GetValue throws a
					// NullReferenceException that the general catch turns into code 6; only
					// SecurityException is rethrown.
					object registryValue = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue("");
					if (registryValue == null)
					{
						return 6;
					}
					serial = (String)registryValue;
					licenseBytes = KeyEncoder.H((string)registryValue + "\0");
				}
				catch (SecurityException s)
				{
					throw MessageFormatter.ti("LicenseException", "Error reading registry: {0}", s.Message);
				}
				catch (Exception)
				{
					return 6;
				}
			}

			LicenseHelper.k(licenseBytes, 0);
			if (licenseBytes[0] == 0)
			{
				return 7;
			}
			if (!LicenseHelper.H(licenseBytes[5]))
			{
				return 10;
			}
			if (LicenseHelper.I(licenseBytes[5]))
			{
				nodeId[0] = 42;
				nodeId[1] = 0;
			}
			else
			{
				nodeId = KeyEncoder.H(LicenseHelper.A());
			}
			try
			{
				// The first 8 node id bytes name the activation value; any name starting with '*'
				// collapses to exactly "*".
				String valueName = LicenseHelper.A(nodeId, 0, 8);
				if (valueName[0] == '*')
				{
					valueName = "*";
				}
				object activationValue = null;
				if (entries != null)
				{
					activationValue = entries[valueName];
				}
				else
				{
					activationValue = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue(valueName);
				}
				if (activationValue == null)
				{
					return 8;
				}
				activation = KeyEncoder.H(((string)activationValue) + "\0");
			}
			catch (Exception)
			{
				return 8;
			}
			if (nodeId[0] == 42)
			{
				checkResult = LicenseHelper.I(licenseBytes, (byte[])null, activation, productKey);
			}
			else
			{
				checkResult = LicenseHelper.I(licenseBytes, nodeId, activation, productKey);
			}
			if (checkResult != 0)
			{
				return 8;
			}
			return LicenseHelper.V(licenseBytes);
		}

		private static int ReadVersionedLicense(String keyPath, byte[] productKey, int version, ref String serial, ref byte[] licenseBytes)
		{
			int result = LicenseValidator.ReadLicense(keyPath, productKey, ref serial, ref licenseBytes);
			if (result != 0)
			{
				return result;
			}
			if (licenseBytes == null)
			{
				return result;
			}
			if (!LicenseHelper.C(licenseBytes[5]))
			{
				return result;
			}
			// Bytes 6 and 7 are ASCII digits forming a two-digit version: '1' and '3' give
			// 10*(49-48)+(51-48) = 13, the version DataSync passes.
			if (version == 10 * (int)(licenseBytes[6] - 48) + (int)(licenseBytes[7] - 48))
			{
				return 0;
			}
			int firstResult = result;
			// On mismatch the read is retried under a subkey named by the version, e.g.
			// ...\RBPEA\13, in the registry or as a file section header.
			keyPath = (keyPath + "\\" + version);
			result = LicenseValidator.ReadLicense(keyPath, productKey, ref serial, ref licenseBytes);
			if (result != 0)
			{
				// firstResult is always 0 here, so a 5 from the retry returns 0.
				if (result == 5)
				{
					return firstResult;
				}
				return result;
			}
			if (!LicenseHelper.C(licenseBytes[5]))
			{
				return 10;
			}
			if (version != 10 * (int)(licenseBytes[6] - 48) + (int)(licenseBytes[7] - 48))
			{
				return 11;
			}
			return 0;
		}

		internal static String GetLicenseMessage(int version, Type licensedType, ref int errorCode)
		{
			String result = LicenseValidator.GetLicenseMessageWithInfo(version, licensedType, ref errorCode, new String[1]);
			return result;
		}

		internal static String GetLicenseMessageWithInfo(int version, Type licensedType, ref int errorCode, String[] serial)
		{
			String result = LicenseValidator.BuildLicenseStatus(version, licensedType, ref errorCode, serial, new int[1]);
			return result;
		}

		internal static String BuildLicenseStatus(int version, Type licensedType, ref int errorCode, String[] serial, int[] daysLeft)
		{
			String result = "";
			byte[] productKey = new byte[16];
			LicenseValidator.FillProductKey(productKey);
			daysLeft[0] = -1;
			byte[] licenseBytes = null;
			try
			{
				// Unlike IsTrustedCaller, this scan does not stop at the first prefix match: any
				// such frame whose assembly passes KeyComparer.q and has a major version above 18
				// returns an empty string, with daysLeft left at -1.
				String callerNamespace = String.Format("{0}{1}{1}{2}us.SyncO{3}s.", 'R', 'S', 'B', 'p');
				StackFrame[] frames = (new StackTrace()).GetFrames();
				for (int index = 0; frames != null && index < frames.Length; index++)
				{
					Type declaringType = frames[index].GetMethod().DeclaringType;
					if (!declaringType.FullName.StartsWith(callerNamespace))
					{
						continue;
					}
					if (KeyComparer.q(frames[index].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), (typeof(LicenseValidator)).Assembly.GetName().GetPublicKey()) && frames[index].GetMethod().DeclaringType.Assembly.GetName().Version.Major > 18)
					{
						serial[0] = "";
						return serial[0];
					}
				}
			}
			catch
			{
			}
			errorCode = LicenseValidator.ReadVersionedLicense("SOFTWARE\\CData\\RT\\RBPEA", productKey, version, ref serial[0], ref licenseBytes);
			if (errorCode != 0)
			{
				// The code letter is 'A' offset by the error code, e.g. 6 gives 'G', 8 gives 'I'
				// and 9 gives 'J'.
				char codeLetter = (char)((int)'A' + errorCode);
				String nodeId = LicenseHelper.A();
				String productName = "CData Data Sync for Facebook";
				String arg = "the About page to install a new trial license";
				String arg2 = "support@provider.example";
				switch (errorCode)
				{
				case 8:
				{
					String text = "This system contains a license for {0} that has been installed but not activated." +
							"  You must run setup in order to activate the license on" +
							" this system [code: {3} nodeid: {4}].";
					result = text;
					break;
				}
				case 9:
				{
					String text = "This system contains a trial license for {0} that has expired." +
							"  Please visit {1} or email {2} for information on" +
							" purchasing a license or extending your trial [code: {3}" +
							" nodeid: {4}].";
					result = text;
					break;
				}
				default:
				{
					String text = "Could not find a valid license for using {0} on this system." +
							"  To obtain a trial license, please visit {1} or email {2} " +
							"[code: {3} nodeid: {4}].";
					result = text;
					break;
				}
				}
				// Every nonzero code throws; the five arguments fill {0} to {4} with product name,
				// where to go, contact, code letter and the value of LicenseHelper.A().
				throw MessageFormatter.ti("LicenseException:" + codeLetter, result, productName, arg, arg2, codeLetter, nodeId);
			}
			if (errorCode == 0 || errorCode == 8 || errorCode == 9)
			{
				// Reached only with code 0. The serial loses its dashes, gains a leading X, is
				// regrouped in fives and cut at 19 characters: ABCDE-FGHIJ-KLMNO-PQRS becomes
				// XABCD-EFGHI-JKLMN-OPQR*-*****.
				serial[0] = serial[0].Replace("-", "");
				if (!serial[0].StartsWith("X"))
				{
					serial[0] = "X" + serial[0];
				}
				int count = 0;
				String formatted = "";
				for (int index = 0; index < serial[0].Length; index++)
				{
					char character = serial[0][index];
					if (count > 0 && count % 5 == 0)
					{
						formatted += "-";
					}
					formatted += character;
					count++;
					if (count >= 19)
					{
						break;
					}
				}
				serial[0] = (formatted + "*-*****");
			}
			daysLeft[0] = LicenseHelper.MB(licenseBytes);
			// Byte 5 passing LicenseHelper.d selects the trial-days text; otherwise the formatted
			// serial is returned.
			if (LicenseHelper.d(licenseBytes[5]))
			{
				result = ("EXPIRING TRIAL [" + daysLeft[0] + " DAYS LEFT]");
			}
			else
			{
				result = serial[0];
			}
			return result;
		}
	}
}
