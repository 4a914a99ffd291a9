/*
 * Checks that a valid license is present before the ADO.NET provider runs, and defines the
 * provider's public parameter, parameter-collection and factory types. The license path goes from
 * bEm.VerifyLicense to ReadProductLicense and then ReadLicense. That path reads a section from a
 * .reg-style file under the app's app_data folder, or else the same subkey from
 * HKEY_LOCAL_MACHINE, and hands the bytes to VtW helpers. It either returns a display string (a
 * masked serial or a trial notice) or throws an XI.E license exception whose code letter is 'A'
 * plus the status number. Two stack scans skip the license read when a caller in a namespace with
 * a certain prefix is signed with this assembly's public key. The static state they share is
 * hostState, which is guarded by syncRoot.
 */
using ceo190K;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using System.Drawing;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;
using System.IO;
using System.Diagnostics;

namespace ceo190K {
	#region License
	/// <summary>
	/// Wraps a raw key byte array as a component-model License. After Dispose sets Key to null,
	/// LicenseKey returns an empty string instead of converting bytes.
	/// </summary>
	internal sealed class bEP : System.ComponentModel.License {
		public byte[] Key;

		public bEP( byte[] key ) {
			this.Key = key;
		}

		public override string LicenseKey {
			get {
				return Key == null ? "" : VtW.r( Key, 0, Key.Length );
			}
		}

		public override void Dispose() {
			Key = null;
		}
	}
	#endregion
}

namespace System.Data.CData.Exchange {
	#region Nuget
	[ComVisible( false )]
	[EditorBrowsable( EditorBrowsableState.Never )]
	[Browsable( false )]
	public class Nuget {
		/// <summary>
		/// Runs bEm.G and reacts only if it throws. It shows an OK/Cancel box, and on OK it opens a
		/// URL built from plat, the code letter, the build number, VtW.L() and the serial number
		/// that G may have filled through its ref parameter before throwing.
		/// </summary>
		public static void CheckNugetLicense( string plat ) {
			string text = "CData ADO.NET Provider for Exchange 2019";

			int num = 0;
			string SerialNumber = null;
			try {
				ceo190K.bEm.G( 0, ( Type ) null, ref num, ref SerialNumber, false );
			}
			catch ( Exception ) {
				// num is passed by ref, so a value G set before failing picks the letter: 0 gives
				// 'A' and 8 gives 'I'.
				char c = ( char ) ( 65 + num );
				string format = "A valid license must be installed before using this product. Click OK below to visit our site and obtain trial keys. [Code {0}: NodeId: {1}]";
				if ( System.Windows.Forms.MessageBox.Show( string.Format( format, c, ceo190K.VtW.L() ), text, System.Windows.Forms.MessageBoxButtons.OKCancel ) == System.Windows.Forms.DialogResult.OK ) {
					string text2 = "http://www.vendor.example/lic/?prod=CEREA";
					// plat is optional, and the "&a=" query part is added only when it is
					// non-empty.
					if ( !string.IsNullOrEmpty( plat ) ) {
						text2 = text2 + "&a=" + plat;
					}
					text2 = string.Concat( text2, "&code=", c, "&bld=7285&nodeid=", ceo190K.VtW.L(), "&sno=", SerialNumber );
					System.Diagnostics.Process.Start( text2 );
				}
			}
		}
	}
	#endregion
}

namespace ceo190K {
	#region Helper Functions
	internal sealed partial class bEm : VtW {
		/// <summary>
		/// Lock object for the one-time host check in IsHostedBySync.
		/// </summary>
		private static object syncRoot = new object();
		/// <summary>
		/// Host-check state: 0 means not yet checked, 1 means a matching signed caller was found,
		/// and 2 means checked and not found or the scan failed.
		/// </summary>
		private static int hostState = 0;

		/// <summary>
		/// Writes 16 fixed bytes into the start of key, so the buffer must hold at least 16 bytes.
		/// When decode is nonzero, VtW.p then transforms the bytes in place with the constants 80
		/// and 65.
		/// </summary>
		private static void WriteRuntimeKey( byte[] key, int decode ) {
			int num = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			if ( decode != 0 ) {
				VtW.p( key, 80, 65 );
			}
		}

		private static void GetRuntimeKey( byte[] key ) {
			WriteRuntimeKey( key, 1 );
		}

		/// <summary>
		/// Same pattern as WriteRuntimeKey, but callers pass 17-byte buffers, so the last byte is
		/// left as allocated.
		/// </summary>
		private static void WriteInstallKey( byte[] key, int decode ) {
			int num = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			key[num++] = 0;
			if ( decode != 0 ) {
				VtW.p( key, 80, 65 );
			}
		}

		private static void GetInstallKey( byte[] key ) {
			WriteInstallKey( key, 1 );
		}

		/// <summary>
		/// Double-checked lock, so the stack scan runs at most once per process. Later calls read
		/// hostState without locking.
		/// </summary>
		public static bool IsHostedBySync() {
			if ( hostState == 0 ) {
				lock ( syncRoot ) {
					if ( hostState == 0 ) {
						// Setting 2 before scanning means an exception inside the try (for example
						// a frame with no declaring type) leaves the result as "not hosted"
						// instead of rescanning on every call.
						hostState = 2;
						try {
							string value = string.Format( "{0}{1}{1}{2}us.SyncO{3}s.", new object[] {
								'R',
								'S',
								'B',
								'p'} );
							StackFrame[] frames = new StackTrace( false ).GetFrames();
							for ( int i = 0; i < frames.Length; i++ ) {
								Type declaringType = frames[i].GetMethod().DeclaringType;
								if ( !declaringType.FullName.StartsWith( value ) ) {
									continue;
								}
								if ( Its.j( frames[i].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), typeof( bEm ).Assembly.GetName().GetPublicKey() ) ) {
									hostState = 1;
								}
								// Only the first frame whose type name has the prefix is judged.
								// If its public key differs, the scan stops with hostState 2.
								break;
							}
						}
						catch {
						}
					}
				}
			}
			return hostState == 1;
		}

		/// <summary>
		/// Appends a NUL terminator before converting text through VtW.A. A null text passes a null
		/// key, which makes ValidateKeyBytes fall through to the full license check.
		/// </summary>
		internal static void C( int version, Type type, string text, ref int result ) {
			ValidateKeyBytes( version, type, ( text == null ) ? null : VtW.A( text + "\0" ), ref result );
		}

		/// <summary>
		/// Status starts at 18 for a missing key. If VtW.m accepts the key against the install key
		/// for this version (status 0), the method returns at once and leaves result unchanged.
		/// </summary>
		internal static void ValidateKeyBytes( int version, Type type, byte[] key, ref int result ) {
			int status = 18;
			if ( key != null ) {
				byte[] array = new byte[17];
				GetInstallKey( array );
				status = VtW.m( key, array, version );
			}
			if ( status == 0 ) {
				return;
			}
			int[] array2 = new int[1];
			// Otherwise the full check runs, and it throws on failure. On success, result receives
			// the days-left value that VerifyLicense puts in array2[0].
			VerifyLicense( version, type, ref status, new string[1], array2 );
			result = array2[0];
		}

		/// <summary>
		/// Looks for the license file in two places under the application base directory: first
		/// app_data, then www\app_data. Returns null if neither exists, and the caller then reads
		/// the registry.
		/// </summary>
		private static string FindLicenseFile() {
			string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
			Uri uri = new Uri( baseDirectory );
			string fileName = "System.Data.CData.Exchange.lic";
			baseDirectory = Path.Combine( uri.LocalPath, "app_data\\" + fileName );
			string result;
			if ( File.Exists( baseDirectory ) ) {
				result = baseDirectory;
			} else {
				baseDirectory = Path.Combine( uri.LocalPath, "www\\app_data\\" + fileName );
				if ( File.Exists( baseDirectory ) ) {
					result = baseDirectory;
				} else {
					result = null;
				}
			}
			return result;
		}

		/// <summary>
		/// Returns 0 or the VtW.N result on success, and status codes such as 6 (no license entry),
		/// 7, 8 (node entry missing or rejected by VtW.u) or 10. text2 receives the raw license
		/// string and license the converted bytes. Both the file and the registry paths feed the
		/// same checks below.
		/// </summary>
		private static int ReadLicense( string text, byte[] key, ref string text2, ref byte[] license ) {
			byte[] array = null;
			Hashtable hashtable = null;
			byte[] array2 = new byte[20];
			array2[0] = 42;
			array2[1] = 0;
			int num = 0;
			string text3 = FindLicenseFile();
			if ( text3 != null ) {
				hashtable = new Hashtable();
				StreamReader streamReader = File.OpenText( text3 );
				try {
					// The file is read like a .reg export: lines are skipped until the section
					// header for this subkey, and a file without the header returns 6.
					text = "[HKEY_LOCAL_MACHINE\\" + text + "]";
					while ( ( text3 = streamReader.ReadLine() ) != null && !text3.Equals( text ) ) {
					}
					if ( text3 == null ) {
						return 6;
					}
					char[] array3 = new char[1];
					array3[0] = '"';
					char[] trimChars = array3;
					// Reads name=value pairs, with surrounding quotes trimmed, until a blank line
					// or end of file. Hashtable.Add throws if the same name appears twice.
					while ( ( text3 = streamReader.ReadLine() ) != null ) {
						if ( text3.Length == 0 ) {
							break;
						}
						int num2 = text3.IndexOf( "=" );
						string name = text3.Substring( 0, num2 );
						string value = text3.Substring( num2 + 1 );
						hashtable.Add( name.Trim( trimChars ), value.Trim( trimChars ) );
					}
				}
				finally {
					streamReader.Close();
				}
				// "@" holds the main license string, the same value as the registry key's default
				// value read in the else branch.
				if ( !hashtable.Contains( "@" ) ) {
					return 6;
				}
				text2 = ( string ) hashtable[ "@" ];
				license = Itm.Q( text2 + "\0" );
				// A valid RTK entry checked against the install key returns straight after VtW.N,
				// so the node lookup below is skipped.
				if ( hashtable.Contains( "RTK" ) ) {
					byte[] rtk = VtW.A( hashtable[ "RTK" ] + "\0" );
					byte[] array4 = new byte[17];
					GetInstallKey( array4 );
					if ( VtW.m( rtk, array4, 1 ) == 0 ) {
						return VtW.N( license );
					}
				}
			} else {
				try {
					// A missing subkey makes OpenSubKey return null. The resulting exception is
					// caught below and becomes status 6, while a permission failure is rethrown as
					// a license exception.
					object value2 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( text ).GetValue( "" );
					if ( value2 == null ) {
						return 6;
					}
					text2 = ( string ) value2;
					license = Itm.Q( ( string ) value2 + "\0" );
				}
				catch ( System.Security.SecurityException ex ) {
					throw XI.E( "LicenseException", "Error reading registry: {0}", new object[] { ex.Message } );
				}
				catch ( System.Exception ) {
					return 6;
				}
			}
			VtW.B( license, 0 );
			if ( license[ 0 ] == 0 ) {
				return 7;
			}
			if ( !VtW.E( license[ 5 ] ) ) {
				return 10;
			}
			// VtW.j on license byte 5 picks the lookup name: the '*' wildcard entry, or a name
			// taken from the first 8 characters of VtW.L().
			if ( VtW.j( license[ 5 ] ) ) {
				array2[0] = 42;
				array2[1] = 0;
			} else {
				array2 = Itm.Q( VtW.L() );
			}
			try {
				string name = VtW.r( array2, 0, 8 );
				// Any name starting with '*' is cut to exactly "*", so wildcard licenses look up
				// the single entry named "*".
				if ( name[ 0 ] == '*' ) {
					name = "*";
				}
				object obj = null;
				if ( hashtable != null ) {
					obj = hashtable[ name ];
				} else {
					obj = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( text ).GetValue( name );
				}
				if ( obj == null ) {
					return 8;
				}
				array = Itm.Q( ( string ) obj + "\0" );
			}
			catch ( System.Exception ) {
				return 8;
			}
			// Wildcard licenses pass null instead of the node bytes to VtW.u.
			if ( array2[ 0 ] == 42 ) {
				num = VtW.u( license, null, array, key );
			} else {
				num = VtW.u( license, array2, array, key );
			}
			if ( num != 0 ) {
				return 8;
			}
			return VtW.N( license );
		}

		/// <summary>
		/// Reads the base subkey first. When VtW.G flags the license byte 5, the license also
		/// carries a two-digit version in bytes 6 and 7, and that version must match the requested
		/// one.
		/// </summary>
		private static int ReadProductLicense( string text, byte[] key, int version, ref string text2, ref byte[] license ) {
			int num = ReadLicense( text, key, ref text2, ref license );
			if ( num != 0 ) {
				return num;
			}
			if ( license == null ) {
				return num;
			}
			if ( !VtW.G( license[ 5 ] ) ) {
				return num;
			}
			// Bytes 6 and 7 are ASCII digits: '1' and '9' give 10*(49-48)+57-48 = 19.
			if ( version == 10 * ( license[ 6 ] - 48 ) + license[ 7 ] - 48 ) {
				return 0;
			}
			int num2 = num;
			// On a version mismatch the method retries under a subkey named after the version, for
			// example "...\19".
			text += "\\" + version;
			num = ReadLicense( text, key, ref text2, ref license );
			if ( num != 0 ) {
				// Status 5 from the versioned read falls back to the base read's status, which is
				// 0 at this point. Other failures are returned, and a versioned license that still
				// mismatches gives 10 or 11.
				if ( num == 5 ) {
					return num2;
				}
				return num;
			}
			if ( !VtW.G( license[ 5 ] ) ) {
				return 10;
			}
			if ( version != 10 * ( license[ 6 ] - 48 ) + license[ 7 ] - 48 ) {
				return 11;
			}
			return 0;
		}

		internal static string GetLicenseInfo( int version, Type type, ref int status ) {
			return GetLicenseInfo( version, type, ref status, new string[1] );
		}

		internal static string GetLicenseInfo( int version, Type type, ref int status, string[] text2 ) {
			return VerifyLicense( version, type, ref status, text2, new int[1] );
		}

		/// <summary>
		/// Returns the display string and sets status. text2[0] receives the masked serial and
		/// daysLeft[0] the days value, which stays -1 if the method returns early. Any nonzero
		/// status from ReadProductLicense is thrown as a license exception instead of being
		/// returned.
		/// </summary>
		internal static string VerifyLicense( int version, Type type, ref int status, string[] text2, int[] daysLeft ) {
			string result = "";
			byte[] array = new byte[16];
			GetRuntimeKey( array );
			daysLeft[0] = -1;
			byte[] array2 = null;
			try {
				string value = string.Format( "{0}{1}{1}{2}us.SyncO{3}s.", new object[] {
					'R',
					'S',
					'B',
					'p'} );
				StackFrame[] frames = new StackTrace( false ).GetFrames();
				for ( int i = 0; i < frames.Length; i++ ) {
					Type declaringType = frames[i].GetMethod().DeclaringType;
					if ( !declaringType.FullName.StartsWith( value ) ) {
						continue;
					}
					// Unlike IsHostedBySync, this scan keeps looking past a non-matching frame and
					// also requires the caller's assembly major version to be above 18. A match
					// returns "" without reading any license.
					if ( Its.j( frames[i].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), typeof( bEm ).Assembly.GetName().GetPublicKey() ) && frames[i].GetMethod().DeclaringType.Assembly.GetName().Version.Major > 18 ) {
						text2[0] = "";
						return text2[0];
					}
				}
			}
			catch {
			}
			status = ReadProductLicense( "SOFTWARE\\CData\\RT\\CEPEA", array, version, ref text2[ 0 ], ref array2 );
			if ( status != 0 ) {
				// The letter in the exception code is 'A'+status; for example, status 9 (the
				// expired-trial message) gives 'J'.
				char c = ( char ) ( 65 + status );
				string id = ceo190K.VtW.L();
				string arg = "CData Data Sync for Exchange";
				string arg2 = "the About page to install a new trial license";
				string arg3 = "support@vendor.example";
				switch ( status ) {
				case 8:
					result = "This system contains a license for {0} that has been installed but not activated.  You must run setup in order to activate the license on this system [code: {3} nodeid: {4}].";
					break;
				case 9:
					result = "This system contains a trial license for {0} that has expired.  Please visit {1} or email {2} for information on purchasing a license or extending your trial [code: {3} nodeid: {4}].";
					break;
				default:
					result = "Could not find a valid license for using {0} on this system.  To obtain a trial license, please visit {1} or email {2} [code: {3} nodeid: {4}].";
					break;
				}
				throw XI.E( "LicenseException:" + c, result, new object[] { arg, arg2, arg3, c, id } );
			}
			if ( status == 0 || status == 8 || status == 9 ) {
				text2[0] = MaskSerialNumber( text2[0] );
			}
			// VtW.f on license byte 5 marks a trial. Trials show the days left instead of the
			// masked serial.
			daysLeft[ 0 ] = VtW.Z( array2 );
			if ( VtW.f( array2[ 5 ] ) ) {
				result = "EXPIRING TRIAL [" + daysLeft[ 0 ] + " DAYS LEFT]";
			} else {
				result = text2 [ 0 ];
			}
			return result;
		}
		/// <summary>
		/// Removes dashes, makes sure the key starts with 'X', puts a dash before every fifth
		/// character, keeps 19 characters, and appends a masked tail. For example,
		/// "ABCD-EFGH-IJKL-MNOP-QRST" becomes "XABCD-EFGHI-JKLMN-OPQR*-*****". A null key throws.
		/// </summary>
		internal static string MaskSerialNumber(string key) {
			key = key.Replace("-", "");
			if (!key.StartsWith("X")) {
				key = "X" + key;
			}
			int n = 0;
			string res = "";
			for (int i = 0; i < key.Length; ++i) {
				char c = key[i];
				if (n > 0 && (n % 5 == 0))
					res += "-";
				res += c;
				++n;
				if (n >= 19) break;
			}
			return res + "*-*****";
		}
		public bEm() {
		}
	}
	#endregion
}

namespace System.Data.CData.Exchange {
	#region DataSync
	[ComVisible( false )]
	[EditorBrowsable( EditorBrowsableState.Never )]
	[Browsable( false )]
	public class DataSync {
		/// <summary>
		/// infos must have at least two slots, and this method overwrites them.
		/// </summary>
		public static void GetPROD( string[] infos ) {
			infos[0] = "CEPEA";
			infos[1] = "7285";
		}

		/// <summary>
		/// infos needs three slots. Defaults are written first, so if VerifyLicense throws, the
		/// exception propagates with infos holding "1", "0", "".
		/// </summary>
		public static void CheckLicense( string[] infos ) {
			int num = 0;
			int[] daysLeft = new int[1];
			infos[0] = "1";
			infos[1] = "0";
			infos[2] = "";
			int num2 = 0;
			string[] array = new string[1];
			infos[2] = bEm.VerifyLicense(13, typeof(ExchangeConnection), ref num2, array, daysLeft );
			num = daysLeft[0];
			// "2" is reported when daysLeft is zero or less, which includes the -1 left by a
			// skipped or non-trial read. Otherwise "1" is reported, and infos[1] holds the day
			// count as text.
			infos[0] = ( num <= 0 ) ? "2" : "1";
			infos[1] = string.Concat( num );
		}
	}
	#endregion

	#region ExchangeParameter

	public class ExchangeParameter : ceo190K.ParameterBase , ICloneable {
		#region Constructors

		public ExchangeParameter() : this( null ) {
		}

		public ExchangeParameter( string name, DbType dbType ) : this( name ) {
			s = dbType;
			r = true;
		}

		public ExchangeParameter( string name, System.Object value ) : this( name ) {
			this.Value = value;
		}

		public ExchangeParameter( string name, int value ) : this( name ) {
			this.Value = value;
		}


		public ExchangeParameter( string name, System.Object value, DbType dbType )
			: this( name ) {
			s = dbType;
			r = true;
			this.Value = value;
		}

		public ExchangeParameter( string name, DbType dbType, int size ) : this( name ) {
			s = dbType;
			r = true;
			this.avv = size;
		}

		public ExchangeParameter( string name, DbType dbType, int size, string sourceColumn ) : this( name ) {
			s = dbType;
			r = true;
			this.avv = size;
			this.e = sourceColumn;
		}

		public ExchangeParameter( string name, DbType dbType, string sourceColumn ) : this( name ) {
			s = dbType;
			r = true;
			this.e = sourceColumn;
		}

		/// <summary>
		/// Every public constructor chains here for defaults: DbType.Object, Input direction,
		/// Current row version and size -1. Each constructor that takes a DbType also sets r to
		/// true next to s.
		/// </summary>
		ExchangeParameter( string name ) {
			R = name;
			avw = null;
			e = null;
			avu = true;
			Y = DataRowVersion.Current;
			i = ParameterDirection.Input;
			s = DbType.Object;
			r = false;
			avv = -1;
		}
		#endregion

		#region Public static methods

		public static bool IsParam( string name ) {
			return ceo190K.ParameterBase.B( name );
		}
		#endregion

		#region ICloneable Members

		/// <summary>
		/// Builds the copy through the private constructor and then copies every field it sets, so
		/// the clone starts with the same state. The value field avw is assigned directly, not
		/// cloned.
		/// </summary>
		public virtual ExchangeParameter Clone() {
			ExchangeParameter clone = new ExchangeParameter( R );
			clone.avw = avw;
			clone.e = e;
			clone.avu = avu;
			clone.Y = Y;
			clone.i = i;
			clone.s = s;
			clone.r = r;
			clone.avv = avv;
			return clone;
		}

		object ICloneable.Clone() {
			return Clone();
		}
		#endregion

		#region DbParameter abstract overrides

		public override DbType DbType {
			get { return D(); }
			set { C( value ); }
		}

		public override ParameterDirection Direction {
			get {
				return m();
			}
			set {
				u( value );
			}
		}

		public override bool IsNullable {
			get {
				return Q();
			}
			set {
				p( value );
			}
		}

		public override string ParameterName {
			get {
				return I();
			}
			set {
				o( value );
			}
		}

		public override int Size {
			get {
				return V();
			}
			set {
				V( value );
			}
		}

		public override string SourceColumn {
			get {
				return H();
			}
			set {
				T( value );
			}
		}

		public override bool SourceColumnNullMapping {
			get {
				return N();
			}
			set {
				E( value );
			}
		}

		public override DataRowVersion SourceVersion {
			get {
				return u();
			}
			set {
				D( value );
			}
		}

		public override Object Value {
			get {
				return x();
			}
			set {
				L( value );
			}
		}
		#endregion

	}
	#endregion


	#region ExchangeParameterCollection

	/// <summary>
	/// Stores parameters in a KeyedCollection keyed by ParameterName, so lookups by name are
	/// dictionary lookups. Adding a second parameter with the same name throws ArgumentException.
	/// </summary>
	public class ExchangeParameterCollection : ceo190K.ParameterCollectionBase {
		#region Fields

		System.Collections.ObjectModel.KeyedCollection<String, ExchangeParameter> _parameters = new MyCollection();
		#endregion

		#region DbParameterCollection abstract overrides

		public override int Count {
			get { return _parameters.Count; }
		}

		public override bool IsFixedSize {
			get { return false; }
		}

		public override bool IsReadOnly {
			get { return false; }
		}

		public override bool IsSynchronized {
			get { return false; }
		}

		public override Object SyncRoot {
			get { return null; }
		}

		public ExchangeParameter this[string name] {
			get { return ( ExchangeParameter ) GetParameter( name ); }
			set { SetParameter( name, value ); }
		}

		public ExchangeParameter this[int index] {
			get { return ( ExchangeParameter ) GetParameter( index ); }
			set { SetParameter( index, value ); }
		}

		/// <summary>
		/// The argument is cast to ExchangeParameter, so any other type throws
		/// InvalidCastException. The return value is the new item's index, which is the last
		/// position.
		/// </summary>
		public override int Add( Object exchangeParameter ) {
			var parameter = ( ExchangeParameter ) exchangeParameter;
			_parameters.Add( parameter );
			return this.Count - 1;
		}

		public ExchangeParameter Add( string name ) {
			var param = new ExchangeParameter( name, ( object ) null );
			this.Add( ( object ) param );

			return param;
		}

		public ExchangeParameter Add( string name, string sourceColumn ) {
			var param = new ExchangeParameter( name, DbType.Object, sourceColumn );

			this.Add( ( object ) param );

			return param;
		}

		public ExchangeParameter Add( string name, Object value ) {
			var param = new ExchangeParameter( name, value );

			this.Add( ( object ) param );

			return param;
		}

		/// <summary>
		/// Behaves the same as Add(string, object).
		/// </summary>
		public ExchangeParameter AddWithValue( string name, Object value ) {
			var param = new ExchangeParameter( name, value );

			this.Add( ( object ) param );

			return param;
		}

		public ExchangeParameter Add( string name, DbType dbType ) {
			var param = new ExchangeParameter( name, dbType );
			this.Add( ( object ) param );

			return param;
		}

		public ExchangeParameter Add( string name, DbType dbType, int size ) {
			var param = new ExchangeParameter( name, dbType, size );
			this.Add( ( object ) param );

			return param;
		}

		public ExchangeParameter Add( string name, DbType dbType, int size, string sourceColumn ) {
			var param = new ExchangeParameter( name, dbType, size, sourceColumn );
			this.Add( ( object ) param );

			return param;
		}

		/// <summary>
		/// Each element is cast and added in turn, so a bad element or a duplicate name stops the
		/// loop with the earlier items already added.
		/// </summary>
		public override void AddRange( System.Array values ) {
			foreach ( ExchangeParameter parameter in values ) {
				_parameters.Add( parameter );
			}
		}

		public override void Clear() {
			_parameters.Clear();
		}

		public override bool Contains( string value ) {
			return _parameters.Contains( value );
		}

		/// <summary>
		/// Compares by reference, not by name or value, unlike Contains(string).
		/// </summary>
		public override bool Contains( Object value ) {
			foreach ( var item in _parameters )
				if ( value == item )
					return true;

			return false;
		}

		/// <summary>
		/// Writes item i to array[i + index] and stops at the end of the collection.
		/// </summary>
		public override void CopyTo( System.Array array, int index ) {
			for ( int i = 0; i < this.Count && i < index + array.Length; i++ ) {
				array.SetValue( this[i], i + index );
			}
		}

		public override System.Collections.IEnumerator GetEnumerator() {
			return _parameters.GetEnumerator();
		}

		protected override DbParameter GetParameter( string parameterName ) {
			return _parameters[parameterName];
		}

		protected override DbParameter GetParameter( int index ) {
			return _parameters[index];
		}

		/// <summary>
		/// Linear scan comparing ParameterName with ==, so the match is case-sensitive. Returns -1
		/// when no parameter has the name.
		/// </summary>
		public override int IndexOf( string parameterName ) {

			for ( int i = 0; i < this.Count; i++ ) {
				if ( this[i].ParameterName == parameterName ) {
					return i;
				}
			}

			return -1;
		}

		public override int IndexOf( Object value ) {
			return _parameters.IndexOf( ( ExchangeParameter ) value );
		}

		public override void Insert( int index, Object value ) {
			_parameters.Insert( index, ( ExchangeParameter ) value );
		}

		public override void Remove( Object value ) {
			_parameters.Remove( ( ExchangeParameter ) value );
		}

		/// <summary>
		/// A missing name yields -1, which RemoveAt rejects with an exception.
		/// </summary>
		public override void RemoveAt( string parameterName ) {
			int index = this.IndexOf( parameterName );

			_parameters.RemoveAt( index );
		}

		public override void RemoveAt( int index ) {
			_parameters.RemoveAt( index );
		}

		/// <summary>
		/// Replacing an existing name removes the old item and inserts the new one at the same
		/// position, keeping the order.
		/// </summary>
		protected override void SetParameter( string parameterName, DbParameter value ) {
			int index = this.IndexOf( parameterName );
			if ( index >= 0 ) {
				_parameters.RemoveAt( index );
			}
			this.Insert( index, value );
		}

		protected override void SetParameter( int index, DbParameter value ) {
			_parameters[index] = ( ExchangeParameter ) value;
		}
		#endregion

		#region KeyedCollection subclass

		/// <summary>
		/// The key is the item's ParameterName at the time it is added.
		/// </summary>
		sealed class MyCollection : System.Collections.ObjectModel.KeyedCollection<String, ExchangeParameter> {
			protected override String GetKeyForItem( ExchangeParameter item ) {
				return item.ParameterName;
			}
		}
		#endregion
	}
	#endregion

	#region ExchangeProviderFactory

	/// <summary>
	/// A single shared Instance creates this provider's connection, command, builder, parameter and
	/// adapter objects. Data-source enumeration and permissions throw NotSupportedException.
	/// </summary>
	public class ExchangeProviderFactory : ceo190K.ProviderFactoryBase, System.IServiceProvider {
		public static ExchangeProviderFactory Instance = new ExchangeProviderFactory();

		/// <summary>
		/// Resolved once when the type loads. Passing false makes GetType return null instead of
		/// throwing when the entity assembly is not available.
		/// </summary>
		private static Type dbProviderServicesType = Type.GetType( "System.Data.Common.DbProviderServices, System.Data.Entity, Version=3.5.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", false );

		public override DbConnection CreateConnection() {
			return new ExchangeConnection();
		}

		public override DbCommand CreateCommand() {
			return new ExchangeCommand();
		}

		public override DbConnectionStringBuilder CreateConnectionStringBuilder() {
			return new ExchangeConnectionStringBuilder();
		}

		public override DbParameter CreateParameter() {
			return new ExchangeParameter();
		}

		public override DbDataAdapter CreateDataAdapter() {
			return new ExchangeDataAdapter();
		}

		public override DbCommandBuilder CreateCommandBuilder() {
			return new ExchangeCommandBuilder();
		}

		public override DbDataSourceEnumerator CreateDataSourceEnumerator() {
			throw new NotSupportedException();
		}

		public override System.Security.CodeAccessPermission CreatePermission( System.Security.Permissions.PermissionState state ) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Collects provider details from ProviderInfo.T under fixed key names, plus one entry
		/// keyed by the PreferredCacheOptions option name with its configured value as a string.
		/// </summary>
		public static Dictionary<string, string> GetInformation(string platform) {
			var info = new Dictionary<string, string>();
			info.Add("Product", ProviderInfo.T("Product") );
			info.Add("Version", ProviderInfo.T("Version") );
			info.Add("Datasource", ProviderInfo.T("Datasource") );
			info.Add("NodeId", ProviderInfo.T("NodeId") );
			info.Add("HelpURL", ProviderInfo.T("HelpURL") );
			info.Add("SKU", ProviderInfo.T("SKU") );
			info.Add("License", ProviderInfo.T("License") );
			info.Add("Location", ProviderInfo.T("Location") );
			info.Add("Environment", ProviderInfo.T("Environment") );
			info.Add("DataSyncVersion", ProviderInfo.T("DataSyncVersion") );
			info.Add("DataSyncCategory", ProviderInfo.T("DataSyncCategory") );
			info.Add("AppCfg", ProviderInfo.T("AppCfg") );
			info.Add(global::EvdeFen.Sql.DbOptions.PreferredCacheOptions.ToString(), ExchangeProviderConfig.G.GetConfigAsString(global::EvdeFen.Sql.DbOptions.PreferredCacheOptions));
			return info;
		}
		/// <summary>
		/// Answers only requests for the DbProviderServices type. It loads the entities assembly by
		/// strong name and returns the static Instance field of ExchangeProviderServices, and
		/// returns null for any other type or when the type or field is not found.
		/// </summary>
		object IServiceProvider.GetService( Type serviceType ) {
			if ( serviceType == dbProviderServicesType ) {
				Assembly asmb = Assembly.Load("System.Data.CData.Exchange.Entities, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf");
				Type t = asmb.GetType("System.Data.CData.Exchange.ExchangeProviderServices");
				if (t!=null) {
					FieldInfo fld = t.GetField("Instance");
					if (fld!=null) {
						return fld.GetValue(null);
					}
				}
			}
			return null;
		}
	}
	#endregion
}
