/*
 * Counts queries reported for data connections and, after enough reports and a minimum interval,
 * sends one usage check in the background. Report gates on SetEnabled and the DisableTelemetry
 * property and counts with Interlocked. Under a lock it stamps the time, builds the message and a
 * proxy snapshot into shared fields, then starts a thread running HandleGetWait. The message
 * carries license type, product, the connection's rtk and OEM key, query count, processor count
 * and build details. PackFields encodes these fields, XteaCipher encrypts them, and a version byte
 * is put in front; exceptions while building or sending are caught and ignored.
 */
namespace ODataProvider
{
	using System;
	using System.Threading;

	internal sealed class UpdateChecker
	{
		/// <summary>
		/// Shared by caller threads and changed only through Interlocked; reset to 0 each time a
		/// check is started.
		/// </summary>
		private long queryCount;
		/// <summary>
		/// -1 means no check has run yet, so the first eligible Report checks at once.
		/// </summary>
		private long lastCheckTime;
		private bool checkEnabled;
		private string licenseType;
		private string product;
		private string telemetry;
		private string registered;
		private string buildYear;
		private string verCode;
		private int processorCount;
		private string checkMessage;
		private string oemOverride;
		/// <summary>
		/// Written under the lock in Report and read by the background thread started right after.
		/// </summary>
		private UpdateChecker.ProxySettings2 proxySettings;
		
		private static readonly string[] CONFIG_KEYS = new string[] { "TIME", "NID", "SKEY", "RTK", "OKEY", "QCNT", "CCNT", "SKU", "BETA", "VERCODE" };
		private static readonly byte MESSAGE_VERSION = 0x01;
		private static readonly string CHECK_URI = "https://vcheck.example";
		private static readonly string NETSKEY = "CHECK_KEY_PLACEHOLDER";
		/// <summary>
		/// With 10, the first nine counted calls return early and the tenth may go on to check.
		/// </summary>
		private static readonly int ALLOWED_QUERY_COUNT = 10;
		/// <summary>
		/// Interval between checks, in the units returned by ArrayHelper.CurrentTimeMillis().
		/// </summary>
		private static readonly int UPDATE_INTERVAL = 300000;
		
		public UpdateChecker(string licenseType, string product, bool telemetry, bool registered, int buildYear, string verCode)
		{
			this.queryCount = 0;
			this.lastCheckTime = -1;
			this.licenseType = licenseType;
			this.product = product;
			// Booleans are stored as "TRUE" or "FALSE" because every message field is a string.
			this.telemetry = telemetry ? "TRUE" : "FALSE";
			this.registered = registered ? "TRUE" : "FALSE";
			this.buildYear = "" + buildYear;
			this.verCode = verCode;
			this.checkEnabled = true;
			
			try {
				this.processorCount = System.Environment.ProcessorCount;
			}
			catch (Exception) {
				// If the processor count cannot be read, -1 is sent in its place.
				this.processorCount = -1;
			}
		}
		
		public void SetEnabled(bool firstCheck)
		{
			this.checkEnabled = firstCheck;
		}

		public void Report(EvdeFen.Sql.IDataConnection dataConnection)
		{
			// Disabled checkers, and connections with DisableTelemetry true, do not even count the
			// call.
			if (!enabled(dataConnection)) {
				return;
			}
			Interlocked.Increment(ref queryCount);
			long count = Interlocked.Read(ref queryCount);
			// Counts 0 to 9 return here; a negative count from overflow goes on to check.
			if (count < ALLOWED_QUERY_COUNT && count >= 0) {
				return;
			}
			// A cheap test without the lock, repeated inside it, so only one of several threads
			// passing together starts a check per interval.
			if (!shouldCheck()) {
				return;
			} 
			lock (this) {
				if (!shouldCheck()) {
					return;
				}
				// Stamped before the message is built, so callers arriving meanwhile see the
				// interval restarted.
				lastCheckTime = ArrayHelper.CurrentTimeMillis();

				// A non-positive count is sent as long.MaxValue.
				checkMessage = generateCheckMessage(dataConnection, count > 0 ? count : long.MaxValue);
				
				proxySettings = generatePropertySet(dataConnection);
				Interlocked.Exchange(ref queryCount, 0);

				try {
					// The request runs on its own lowest-priority thread so Report returns at
					// once; a failure to start the thread is ignored.
					Thread thr = new Thread(new ThreadStart(HandleGetWait));
					thr.Priority = ThreadPriority.Lowest;
					thr.Start();
				}
				catch (Exception) {
				}
			}
		}
		
		private bool enabled(EvdeFen.Sql.IDataConnection dataConnection) {
			if (!checkEnabled) {
				return false;
			}

			// A null connection, or one whose property lookup throws, counts as enabled.
			if (dataConnection != null) {
				try {
					return !StringHelper.ToBool(dataConnection.GetConnectionProperty("DisableTelemetry"), false);
				}
				catch (Exception) {
				}
			}
			return true;
		}
		
		private bool shouldCheck() {
			// True when no check has run or at least UPDATE_INTERVAL has passed; with
			// lastCheckTime 1000 and a current time of 200000 the gap is 199000, inside the
			// interval, so false.
			if (lastCheckTime <= -1 || !(ArrayHelper.CurrentTimeMillis() - lastCheckTime < UPDATE_INTERVAL)) {
				return true;
			}
			return false;
		}
		
		private void HandleGetWait() {
			try {
				Connection httpManager = new Connection();
				// Reads the shared settings once, so a later Report replacing the field cannot mix
				// two sets within this run.
				UpdateChecker.ProxySettings2 settings = proxySettings;
				httpManager.xH(settings.TimeoutSeconds);
				httpManager.f(settings.Retries);
				// When ProxyAutoDetect is "true", none of the manual proxy settings below are
				// applied.
				bool raiseErrors = StringHelper.EqualsIgnoreCase(settings.ProxyAutoDetect, "true");
				if (raiseErrors) {
					httpManager.xn("RaiseProxyReadErrors=false");
					httpManager.xg(true);
				} else {
					if (!StringHelper.GD(settings.ProxyServer)) {
						httpManager.k(settings.ProxyServer, settings.ProxyPort);
						if (!StringHelper.GD(settings.ProxyAuthScheme)) {
							// Scheme names map to codes 0 to 5 in the order basic, digest,
							// proprietary, none, ntlm, negotiate, matched case-insensitively; an
							// unknown name sets nothing.
							if (StringHelper.EqualsIgnoreCase(settings.ProxyAuthScheme, "basic")) {
								httpManager.xx(0);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxyAuthScheme, "digest")) {
								httpManager.xx(1);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxyAuthScheme, "proprietary")) {
								httpManager.xx(2);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxyAuthScheme, "none")) {
								httpManager.xx(3);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxyAuthScheme, "ntlm")) {
								httpManager.xx(4);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxyAuthScheme, "negotiate")) {
								httpManager.xx(5);
							}
						}
						if (!StringHelper.GD(settings.ProxyUser)) {
							httpManager.xU(settings.ProxyUser);
						}
						if (!StringHelper.GD(settings.ProxyPassword)) {
							httpManager.xE(settings.ProxyPassword);
						}
						if (!StringHelper.GD(settings.ProxySslType)) {
							// SSL types map auto 0, always 1, never 2 and tunnel 3; other values
							// set nothing.
							if (StringHelper.EqualsIgnoreCase(settings.ProxySslType, "auto")) {
								httpManager.xL(0);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxySslType, "always")) {
								httpManager.xL(1);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxySslType, "never")) {
								httpManager.xL(2);
							}
							else if (StringHelper.EqualsIgnoreCase(settings.ProxySslType, "tunnel")) {
								httpManager.xL(3);
							}
						}
						if (!StringHelper.GD(settings.ProxyExceptions)) {
							httpManager.xn("ProxyExceptionsList=" + settings.ProxyExceptions);
						}
					}
				}
				// Firewall settings are applied on both the auto-detect and manual proxy paths.
				if (!StringHelper.GD(settings.FirewallServer)) {
					httpManager.a();
					httpManager.v(settings.FirewallServer);
					httpManager.aan(settings.FirewallPort);
					if (!StringHelper.GD(settings.FirewallUser)) {
						httpManager.n(settings.FirewallUser);
					}
					if (!StringHelper.GD(settings.FirewallPassword)) {
						httpManager.J(settings.FirewallPassword);
					}
					// Firewall types map none 0, tunnel 1, socks4 2 and socks5 3; other values set
					// no type.
					if (StringHelper.EqualsIgnoreCase(settings.FirewallType, "none")) {
						httpManager.D(0);
					}
					else if (StringHelper.EqualsIgnoreCase(settings.FirewallType, "tunnel")) {
						httpManager.D(1);
					}
					else if (StringHelper.EqualsIgnoreCase(settings.FirewallType, "socks4")) {
						httpManager.D(2);
					}
					else if (StringHelper.EqualsIgnoreCase(settings.FirewallType, "socks5")) {
						httpManager.D(3);
					}
				}
				// The encoded message travels as the sid query value under the check path, and any
				// failure ends the thread silently.
				httpManager.xt(settings.CheckUrl + "/check?sid=" + checkMessage);
			}
			catch (Exception) {
			}
		}
		
		/// <summary>
		/// Each stage runs only if the one before produced a result, so a failure anywhere leaves
		/// the returned string empty.
		/// </summary>
		private string generateCheckMessage(EvdeFen.Sql.IDataConnection dataConnection, long num) {
			string rtk = "";
			string tmpStr = null;
			if (dataConnection != null) {
				try {
					rtk = dataConnection.GetConnectionProperty("rtk");
				}
				catch (Exception) {
				}

				try {
					if (StringHelper.GD(oemOverride)) {
						// A value for which GD is true becomes null, so PackFields leaves field 4
						// out.
						tmpStr = dataConnection.GetConnectionProperty("OEMKey");
					}
					if (StringHelper.GD(tmpStr)) {
						tmpStr = null;
					}
				}
				catch (Exception) {
				}
			}

			// Each field's position in this list becomes its index byte, so reordering these Adds
			// changes the message layout.
			ValueList<string> properties = new ValueList<string>();
			properties.Add("" + (DateTimeParser.m().s() / 10000000L));
			properties.Add(licenseType);
			properties.Add(product);
			properties.Add(rtk);
			properties.Add(tmpStr);
			properties.Add("" + num);
			properties.Add("" + processorCount);
			properties.Add(verCode);
			properties.Add(telemetry);
			properties.Add(buildYear);
			byte[] buffer = null;
			try {
				buffer = PackFields(properties);
			}
			catch (Exception) {
			}

			byte[] sendData = null;
			if (buffer != null) {
				try {
					sendData = new UpdateChecker.XteaCipher(NETSKEY).Encrypt(buffer);
				}
				catch (Exception) {
				}
			}
			byte[] data = null;
			if (sendData != null) {
				try {
					data = new byte[1 + sendData.Length];
					// The version byte goes in front of the encrypted bytes, not inside them.
					data[0] = MESSAGE_VERSION;
					ArrayHelper.Copy(sendData, 0, data, 1, sendData.Length);
				}
				catch (Exception) {
				}
			}
			string ret = "";
			if (data != null) {
				try {
					ret = StringHelper.bs(data);
				}
				catch (Exception) {
				}
			}
			return ret;
		}
		
		private UpdateChecker.ProxySettings2 generatePropertySet(EvdeFen.Sql.IDataConnection dataConnection) {
			// Timeout and retries are fixed; every other field comes from a connection property
			// read in its own try, so one failing lookup, or a null connection, leaves only those
			// fields at their defaults.
			UpdateChecker.ProxySettings2 ret = new UpdateChecker.ProxySettings2();
			ret.CheckUrl = CHECK_URI;
			ret.TimeoutSeconds = 30;
			ret.Retries = 1;
			
			/* ProxyAutoDetect */
			try {
				ret.ProxyAutoDetect = dataConnection.GetConnectionProperty("ProxyAutoDetect");
			}
			catch (Exception) {
			}

			/* ProxyServer */
			try {
				ret.ProxyServer = dataConnection.GetConnectionProperty("ProxyServer");
			}
			catch (Exception) {
			}

			/* ProxyPort */
			try {
				// -1 is the default passed to ToInt for the port.
				ret.ProxyPort = StringHelper.ToInt(dataConnection.GetConnectionProperty("ProxyPort"), -1);
			}
			catch (Exception) {
			}

			/* ProxyAuthScheme */
			try {
				ret.ProxyAuthScheme = dataConnection.GetConnectionProperty("ProxyAuthScheme");
			}
			catch (Exception) {
			}

			/* ProxyUser */
			try {
				ret.ProxyUser = dataConnection.GetConnectionProperty("ProxyUser");
			}
			catch (Exception) {
			}

			/* ProxyPassword */
			try {
				ret.ProxyPassword = dataConnection.GetConnectionProperty("ProxyPassword");
			}
			catch (Exception) {
			}
			
			/* ProxySSLType */
			try {
				ret.ProxySslType = dataConnection.GetConnectionProperty("ProxySSLType");
			}
			catch (Exception) {
			}
			
			/* ProxyExceptions */
			try {
				ret.ProxyExceptions = dataConnection.GetConnectionProperty("ProxyExceptions");
			}
			catch (Exception) {
			}
			
			/* FirewallServer */
			try {
				ret.FirewallServer = dataConnection.GetConnectionProperty("FirewallServer");
			}
			catch (Exception) {
			}
			
			/* FirewallPort */
			try {
				ret.FirewallPort = StringHelper.ToInt(dataConnection.GetConnectionProperty("FirewallPort"), -1);
			}
			catch (Exception) {
			}

			/* FirewallUser */
			try {
				ret.FirewallUser = dataConnection.GetConnectionProperty("FirewallUser");
			}
			catch (Exception) {
			}
			
			/* FirewallPassword */
			try {
				ret.FirewallPassword = dataConnection.GetConnectionProperty("FirewallPassword");
			}
			catch (Exception) {
			}
			
			/* FirewallType */
			try {
				ret.FirewallType = dataConnection.GetConnectionProperty("FirewallType");
			}
			catch (Exception) {
			}
			
			return ret;
		}
		
		/// <summary>
		/// Writes each non-null string as its list index in one byte, a length prefix and its UTF-8
		/// bytes; ["ab", null, "x"] gives 00 02 61 62 02 01 78, with index 1 absent.
		/// </summary>
		public static byte[] PackFields(ValueList<string> list) {
			ByteBuffer bos = new ByteBuffer();

			int i = 0;
			String tmp = null;
			byte[] val = null;
			int COUNT = list.G();
			while (i < COUNT) {
				if ((tmp = list.Cy(i)) != null) {
					val = StringHelper.Ug(tmp, "utf-8");
					// The index is cast to byte, so only the first 256 positions stay distinct.
					bos.d((byte)i);
					bos.b(EncodeLength(val.Length));
					bos.b(val);
				}
				i++;
			}

			return bos.h();
		}

		/// <summary>
		/// Encodes a length as a variable-size prefix.
		/// </summary>
		/// <param name="val">Length to encode</param>
		/// <returns>The encoded length.</returns>
		public static byte[] EncodeLength(long val) {
			byte[] b;

			// Lengths below 251 take a single byte; 300 becomes 0xFC followed by 2C 01, low byte
			// first.
			if (val < 251L) {
				b = new byte[1];
				b[0] = (byte) (0xFFL & val);
			}
			else if (val < 65535L) {
				b = new byte[3];
				b[0] = (byte) 0xFC;
				b[1] = (byte) (0xFFL & val);
				b[2] = (byte) (0xFFL & (val >> 8));
			}
			else if (val < 16777215L) {
				b = new byte[4];
				b[0] = (byte) 0xFD;
				b[1] = (byte) (0xFFL & val);
				b[2] = (byte) (0xFFL & (val >> 8));
				b[3] = (byte) (0xFFL & (val >> 16));
			}
			else {
				b = new byte[9];
				b[0] = (byte) 0xFE;
				b[1] = (byte) (0xFFL & val);
				b[2] = (byte) (0xFFL & (val >> 8));
				b[3] = (byte) (0xFFL & (val >> 16));
				b[4] = (byte) (0xFFL & (val >> 24));
				b[5] = (byte) (0xFFL & (val >> 32));
				b[6] = (byte) (0xFFL & (val >> 40));
				b[7] = (byte) (0xFFL & (val >> 48));
				b[8] = (byte) (0xFFL & (val >> 56));
			}
			
			return b;
		}
		
		/// <summary>
		/// Encrypts 64-bit blocks under a 128-bit key with 32 rounds each; the output begins with
		/// an unencrypted word holding the plaintext length.
		/// </summary>
		internal sealed class XteaCipher {
			private uint[] key;
			
			public XteaCipher(string keyText) {
				byte[] tmpKey = new byte[16];
				try {
					byte[] strbytes = StringHelper.Ug(keyText, "utf-8");
					// The key text is cut to its first 16 UTF-8 bytes, and shorter text is padded
					// with zero bytes.
					ArrayHelper.Copy(strbytes, 0, tmpKey, 0, strbytes.Length < 16 ? strbytes.Length : 16);
				}
				catch (Exception) {
				}

				key = new uint[4];
				int pos = 0, i = 0;
				while (i < 4) {
					// Each key word takes four bytes low byte first, so bytes 01 02 03 04 become
					// 0x04030201.
					key[i] = (uint)(tmpKey[pos++] & 0xFF | ((tmpKey[pos++] & 0xFF) << 8) | ((tmpKey[pos++] & 0xFF) << 16)) | ((uint)(tmpKey[pos++] & 0xFF) << 24);
					i++;
				}
			}

			public byte[] Encrypt(byte[] data) {
				if (data == null || data.Length < 1) {
					return new byte[0];
				}
				// Rounds the data up to whole 8-byte blocks counted in words: 13 bytes gives 2
				// blocks or 4 words, plus word 0 holding 13, for 20 output bytes.
				int binarylength = (data.Length / 8 + (data.Length % 8 == 0 ? 0 : 1)) * 2;
				uint[] tbuf = new uint[binarylength + 1];
				tbuf[0] = (uint)data.Length;
				byte[] bytebuf = new byte[(binarylength + 1) * 4];
				PackBytes(data, 0, tbuf, 1);
				// Encryption starts at word 1, so the length word stays in clear.
				EncryptBlocks(tbuf, 1, key);
				UnpackWords(tbuf, 0, bytebuf, 0);
				return bytebuf;
			}

			private void EncryptBlocks(uint[] v, int index, uint[] k) {
				uint y;
				uint z;
				uint sum;
				
				const uint DELTA = 0x9e3779b9;
				// Each pair of words is one block, processed on its own with the same key, so
				// equal plaintext blocks give equal output.
				for (int i = index; i < v.Length; i += 2) {
					y    = v[i    ];
					z    = v[i + 1];
					sum  = 0;
					for (int j = 0; j < 32; j++) {
						sum += DELTA;
						y   += (((z << 4) + k[0]) ^ z) + (sum ^ (z >> 5)) + k[1];
						z   += (((y << 4) + k[2]) ^ y) + (sum ^ (y >> 5)) + k[3];
					}
					v[i    ] = y;
					v[i + 1] = z;
				}
			}
			
			private void PackBytes(byte[] data, int index, uint[] tbuf, int n) {
				int _s = 24;
				tbuf[n] = 0;
				for (int i = index; i < data.Length; i++) {
					// Data bytes fill each word from the high byte down, and tail bytes past the
					// data stay zero.
					tbuf[n] |= (((uint) (data[i]) & 0xFF) << _s);
					if (_s == 0) {
						// This bound check avoids writing past the array when the data ends
						// exactly on a word boundary.
						if (++n < tbuf.Length) {
							tbuf[n] = 0;
						}
						_s = 24;
					}
					else {
						_s -= 8;
					}
				}
			}

			private void UnpackWords(uint[] tdata, int tindex, byte[] data, int index) {
				int _s = 0;
				int end = data.Length;
				for (int i = tindex, j = index; j < end; j++) {
					// Words are written high byte first, matching the order PackBytes reads them.
					data[j] = (byte) ((tdata[i] >> (24 - 8 * _s)) & 0xFF);
					if (++_s == 4) {
						_s = 0;
						i++;
					}
				}
			}
		}

		/// <summary>
		/// A snapshot of connection-derived network settings for one check; the ports stay 0 if
		/// their lookup throws.
		/// </summary>
		internal sealed class ProxySettings2 {
			public string CheckUrl;
			public int Retries;
			public int TimeoutSeconds;
			public string ProxyAutoDetect;
			public string ProxyServer;
			public int ProxyPort;
			public string ProxyAuthScheme;
			public string ProxyUser;
			public string ProxyPassword;
			public string ProxySslType;
			public string ProxyExceptions;
			public string FirewallServer;
			public int FirewallPort;
			public string FirewallUser;
			public string FirewallPassword;
			public string FirewallType;
			
			public ProxySettings2() {
			}
		}
	}

	internal sealed partial class ConnectionProperties
	{
     /// <summary>
     /// Returns the checker supplied by LicenseValidator unchanged.
     /// </summary>
     public static UpdateChecker GetSession()
    {
      UpdateChecker result = LicenseValidator.GetUpdateChecker();
      return result;
    }
	}
}
