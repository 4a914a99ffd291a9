/*
 * Supplies saved license keys from a serialized licenses table that is loaded once per context and
 * then served from memory. When no resourceAssembly is passed, a license file configured for the
 * AppDomain is read through a URI. Without such a file, the table comes from a manifest resource
 * named after the entry assembly or, failing that, after the first loaded assembly that carries
 * one. LoadLicenses accepts a stream only when its first element matches the expected uppercase
 * name. Once Licenses is set, even to an empty table, no further loading is attempted.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security;
using System.Security.Permissions;
using System.Security.Principal;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Data.CData.GoogleSheets;

namespace GoogleSheets {
	#region Classes

	sealed class EmbeddedLicenseContext : LicenseContext {
		/// <summary>
		/// Maps assembly-qualified type names to license keys; null means not yet loaded, and an
		/// empty table means loading found nothing.
		/// </summary>
		internal Hashtable Licenses;

		public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly) {
			if (Licenses == null) {
				Uri uri = null;
				if (resourceAssembly == null) {
					string licenseFile = AppDomain.CurrentDomain.SetupInformation.LicenseFile;
					// The application base is read under an asserted unrestricted file permission,
					// which the finally block reverts so the assert does not outlive the read.
					FileIOPermission fileIOPermission = new FileIOPermission(PermissionState.Unrestricted);
					fileIOPermission.Assert();
					string appBase;
					try {
						appBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
					}
					finally {
						CodeAccessPermission.RevertAssert();
					}
					// A relative license file name is resolved against the application base, e.g.
					// base C:\app\ and file app.exe.licenses give C:\app\app.exe.licenses.
					if (licenseFile != null && appBase != null) {
						uri = new Uri(new Uri(appBase), licenseFile);
					}
				}
				// Reached only when no resourceAssembly was passed and no license file is
				// configured; a caller-supplied resourceAssembly skips every lookup and leaves an
				// empty table.
				if (uri == null && resourceAssembly == null) {
					resourceAssembly = Assembly.GetEntryAssembly();
					if (resourceAssembly == null) {
						// Without an entry assembly, each loaded assembly is tried in turn and the
						// first with a matching resource wins.
						Assembly[] assems = AppDomain.CurrentDomain.GetAssemblies();
						for (int i = 0; i < assems.Length; i++) {
							Assembly curAsm = assems[i];
							// Assemblies built in memory have no code base to take a file name
							// from, so they are skipped.
							if (curAsm is AssemblyBuilder) {
								continue;
							}
							// The resource name is the assembly file name plus .licenses, e.g.
							// App.exe gives App.exe.licenses, and the uppercase file name APP.EXE
							// is the name the serialized table must carry.
							string name = new Uri(curAsm.EscapedCodeBase, true).LocalPath;
							name = new FileInfo(name).Name;
							Stream res = curAsm.GetManifestResourceStream(name + ".licenses");
							if (res == null) {
								res = getCaseInsensitiveData(curAsm, name + ".licenses");
							}
							if (res != null) {
								LoadLicenses(res, name.ToUpper(CultureInfo.InvariantCulture), this);
								break;
							}
						}
					}
					else {
						string name = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
						name = new FileInfo(name).Name;
						string resName = name + ".licenses";
						Stream res = resourceAssembly.GetManifestResourceStream(resName);
						// An exact-name miss falls back to a case-insensitive search of the
						// resource names under the invariant culture.
						if (res == null) {
							String realName = null;
							CompareInfo ci = CultureInfo.InvariantCulture.CompareInfo;
							String[] names = resourceAssembly.GetManifestResourceNames();
							for (int i = 0; i < names.Length; i++) {
								string curName = names[i];
								if (ci.Compare(curName, resName, CompareOptions.IgnoreCase) == 0) {
									realName = curName;
									break;
								}
							}
							if (realName != null) {
								res = resourceAssembly.GetManifestResourceStream(realName);
							}
						}
						if (res != null) {
							LoadLicenses(res, name.ToUpper(CultureInfo.InvariantCulture), this);
						}
					}
				}
				if (uri != null && this.Licenses == null) {
					Stream licenseStream = getDataFromUri(uri);
					if (licenseStream != null) {
						string[] segments = uri.Segments;
						string file = segments[segments.Length - 1];
						// The expected name is the last URI segment without its final extension,
						// so app.exe.licenses gives APP.EXE.
						string licCacheKey = file.Substring(0, file.LastIndexOf("."));
						LoadLicenses(licenseStream, licCacheKey.ToUpper(CultureInfo.InvariantCulture), this);
					}
				}
				if (this.Licenses == null) {
					this.Licenses = new Hashtable();
				}
			}
			// A type with no entry yields null.
			string licCacheTypeName = (string)this.Licenses[type.AssemblyQualifiedName];
			return licCacheTypeName;
		}

		/// <summary>
		/// Uses the first resource name that equals filename ignoring case; with no match the
		/// original name is tried, and GetManifestResourceStream then returns null.
		/// </summary>
		private Stream getCaseInsensitiveData(Assembly resourceAssembly, string filename) {
			CompareInfo ci = CultureInfo.InvariantCulture.CompareInfo;
			String[] names = resourceAssembly.GetManifestResourceNames();
			for (int i = 0; i < names.Length; i++) {
				string curName = names[i];
				if (ci.Compare(curName, filename, CompareOptions.IgnoreCase) == 0) {
					filename = curName;
					break;
				}
			}
			Stream licenseStream = resourceAssembly.GetManifestResourceStream(filename);
			return licenseStream;
		}

		/// <summary>
		/// Expects an object array whose first element is the expected name and whose second is the
		/// key table; any other shape or name leaves ctx.Licenses untouched.
		/// </summary>
		internal void LoadLicenses(Stream licenseStream, string name, EmbeddedLicenseContext ctx) {
			IFormatter formatter = new BinaryFormatter();
			// Permissions are narrowed to serialization, and that permission is asserted, only
			// around Deserialize; the finally block reverts both.
			new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).PermitOnly();
			new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).Assert();
			object inUseObject;
			try {
				inUseObject = formatter.Deserialize(licenseStream);
			}
			finally {
				CodeAccessPermission.RevertAssert();
				CodeAccessPermission.RevertPermitOnly();
			}
			if ((inUseObject is object[])) {
				object[] dat = (object[])inUseObject;
				if (((dat[0] is string)) && ((string)dat[0]) == name) {
					ctx.Licenses = (Hashtable)dat[1];
				}
			}
		}

		/// <summary>
		/// WebClient opens both file and web URIs; any failure yields null instead of an exception.
		/// </summary>
		private static Stream getDataFromUri(Uri uri) {
			Stream licenseStream = null;
			PermissionSet restrictedPermSet = new PermissionSet(PermissionState.Unrestricted);
			restrictedPermSet.Assert();
			try {
				licenseStream = new WebClient().OpenRead(uri.ToString());
			}
			catch (Exception) {
				// No license stream obtained.
			}
			finally {
				CodeAccessPermission.RevertAssert();
			}
			return licenseStream;
		}
	}
	#endregion
}
