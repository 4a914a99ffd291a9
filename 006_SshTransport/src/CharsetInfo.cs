/*
 * Describes each character set the code knows by id, name, collation and .NET encoding name, and
 * keeps them in one static table. FindByName scans that table without regard to case and returns
 * the first match. GetEncoding turns an entry's encoding name into a System.Text.Encoding on first
 * use and caches it. DefaultEncoding is taken from the latin1 entry when the type initializes, and
 * CharsetSettings resolves its own encoding through FindByName and GetDotNetEncodingName.
 */
using System.Text;

namespace SshTransport
{
	internal class CharsetInfo
	{
		/// <summary>
		/// Numeric id of the character set; ids need not be unique, as utf8 and utf8mb3 share 33.
		/// </summary>
		private int id;

		private int maxLength;

		private int priority;

		private string charsetName;

		private string collation;

		private string description;

		private bool isDefault;

		private bool supportsMultibyte;

		/// <summary>
		/// Name handed to Encoding.GetEncoding; it comes from the constructor parameter
		/// javaCharsetName, and several entries share one value, for instance dec8, hp8, swe7 and
		/// armscii8 all resolve to latin1.
		/// </summary>
		private string encodingName;

		private string ioCharsetName;

		private byte[] statusBytes;

		/// <summary>
		/// Lazily filled cache for GetEncoding; null until the first successful lookup.
		/// </summary>
		private Encoding encoding;

		private CharsetInfo(int Id, string charsetName, string collation, bool isDefault, bool supportMB, int mblen, string javaCharsetName, string ioCharsetName, int status, string Name, int priority)
		{
			id = Id;
			encoding = null;
			this.collation = collation;
			this.charsetName = charsetName;
			this.isDefault = isDefault;
			supportsMultibyte = supportMB;
			maxLength = mblen;
			encodingName = javaCharsetName;
			this.ioCharsetName = ioCharsetName;
			// Allocates a zeroed array whose length is the status argument, rather than storing
			// the number itself.
			statusBytes = new byte[status];
			// The Name parameter lands in description, while charsetName keeps the short lookup
			// key that FindByName compares.
			description = Name;
			this.priority = priority;
		}

		public string GetName()
		{
			string result = charsetName;
			return result;
		}

		public Encoding GetEncoding()
		{
			Encoding result;
			// Resolves once per instance; if Encoding.GetEncoding throws for a name the runtime
			// does not know, nothing is cached and the next call tries again.
			if (encoding == null)
			{
				encoding = Encoding.GetEncoding(encodingName);
			}
			result = encoding;
			return result;
		}

		public string GetDotNetEncodingName()
		{
			string result = encodingName;
			return result;
		}

		public static CharsetInfo FindByName(string charsetName)
		{
			CharsetInfo result = null;
			// Linear scan in table order, so with duplicate names the earliest entry wins: a
			// lookup of "UTF8MB4" returns the id-45 utf8mb4_general_ci entry, never the later
			// id-46, 255 or 224 rows. No match leaves result null.
			for (int num = 0; num < Charsets.Length; num++)
			{
				CharsetInfo charset = Charsets[num];
				if (PathHelpers.EqualsIgnoreCase(charsetName, charset.GetName()))
				{
					result = charset;
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// Must stay declared above DefaultEncoding and Charsets, because static field initializers
		/// run in textual order; placed below them it would still be null, DefaultEncoding would
		/// throw during type initialization and Charsets would hold a null slot.
		/// </summary>
		private static CharsetInfo Latin1 = new CharsetInfo(8, "latin1", "latin1_swedish_ci", true, true, 1, "latin1", "latin1", 1, "latin1_swedish_ci", 1);

		/// <summary>
		/// Resolved during type initialization, so a failure here makes the whole CharsetInfo type
		/// unusable.
		/// </summary>
		public static Encoding DefaultEncoding = Latin1.GetEncoding();

		/// <summary>
		/// Lookup table read by FindByName; order matters only where names repeat. The shared
		/// Latin1 instance sits in the array, so the encoding cached when DefaultEncoding was built
		/// is reused by latin1 lookups. Entries with the same .NET name, like utf8, utf8mb3 and the
		/// utf8mb4 rows, still each keep their own cache field.
		/// </summary>
		public static CharsetInfo[] Charsets = new CharsetInfo[]
		{
			new CharsetInfo(1, "big5", "big5_chinese_ci", true, true, 1, "big5", "big5", 1, "big5_chinese_ci", 2),
			new CharsetInfo(3, "dec8", "dec8_swedish_ci", true, true, 1, "latin1", "Cp1252", 1, "dec8_swedish_ci", 1),
			new CharsetInfo(4, "cp850", "cp850_general_ci", true, true, 1, "ibm850", "cp850", 1, "cp850_general_ci", 1),
			new CharsetInfo(6, "hp8", "hp8_english_ci", true, true, 1, "latin1", "Cp1252", 1, "hp8_english_ci", 1),
			new CharsetInfo(7, "koi8r", "koi8r_general_ci", true, true, 1, "KOI8-R", "KOI8_R", 1, "koi8r_general_ci", 1),
			CharsetInfo.Latin1,
			new CharsetInfo(9, "latin2", "latin2_general_ci", true, true, 1, "latin2", "latin2", 1, "latin2_general_ci", 1),
			new CharsetInfo(10, "swe7", "swe7_swedish_ci", true, true, 1, "latin1", "Cp1252", 1, "swe7_swedish_ci", 1),
			new CharsetInfo(11, "ascii", "swe7_swedish_ci", true, true, 1, "us-ascii", "ascii", 1, "ascii_general_ci", 1),
			new CharsetInfo(12, "ujis", "ujis_japanese_ci", true, true, 1, "EUC-JP", "EUC_JP", 1, "ujis_japanese_ci", 3),
			new CharsetInfo(13, "sjis", "sjis_japanese_ci", true, true, 1, "sjis", "sjis", 1, "ujis_japanese_ci", 2),
			new CharsetInfo(16, "hebrew", "hebrew_general_ci", true, true, 1, "hebrew", "hebrew", 1, "hebrew_general_ci", 1),
			new CharsetInfo(18, "tis620", "tis620_thai_ci", true, true, 4, "windows-874", "tis620", 1, "tis620_thai_ci", 1),
			new CharsetInfo(19, "euckr", "euckr_korean_ci", true, true, 1, "euc-kr", "euckr", 1, "euckr_korean_ci", 2),
			new CharsetInfo(22, "koi8u", "koi8u_general_ci", true, true, 1, "KOI8-R", "KOI8_R", 1, "koi8u_general_ci", 1),
			new CharsetInfo(24, "gb2312", "gb2312_chinese_ci", true, true, 1, "gb2312", "gb2312", 1, "GB2312 Simplified Chinese", 2),
			new CharsetInfo(25, "greek", "greek_general_ci", true, true, 1, "greek", "greek", 1, "greek_general_ci", 1),
			new CharsetInfo(26, "cp1250", "cp1250_general_ci", true, true, 1, "windows-1250", "cp1250", 1, "cp1250_general_ci", 1),
			new CharsetInfo(28, "gbk", "gbk_chinese_ci", true, true, 1, "gb2312", "gbk", 1, "gbk_chinese_ci", 2),
			new CharsetInfo(30, "latin5", "latin5_turkish_ci", true, true, 1, "latin5", "latin5", 1, "latin5_turkish_ci", 1),
			new CharsetInfo(32, "armscii8", "armscii8_general_ci", true, true, 1, "latin1", "Cp1252", 1, "armscii8_general_ci", 1),
			new CharsetInfo(33, "utf8", "utf8_general_ci", true, true, 1, "utf-8", "utf-8", 1, "UTF-8 Unicode", 3),
			new CharsetInfo(33, "utf8mb3", "utf8mb3_general_ci", true, true, 1, "utf-8", "utf-8", 1, "UTF-8 Unicode", 3),
			new CharsetInfo(35, "ucs2", "ucs2_general_ci", true, true, 1, "UTF-16BE", "UnicodeBig", 1, "ucs2_general_ci", 2),
			new CharsetInfo(36, "cp866", "cp866_general_ci", true, true, 1, "cp866", "cp866", 1, "cp866_general_ci", 1),
			new CharsetInfo(37, "keybcs2", "keybcs2_general_ci", true, true, 1, "latin1", "Cp852", 1, "keybcs2_general_ci", 1),
			new CharsetInfo(38, "macce", "macce_general_ci", true, true, 1, "latin1", "MacCentralEurope", 1, "macce_general_ci", 1),
			new CharsetInfo(39, "macroman", "macroman_general_ci", true, true, 1, "macintosh", "macroman", 1, "macroman_general_ci", 1),
			new CharsetInfo(40, "cp852", "cp852_general_ci", true, true, 1, "ibm852", "cp852", 1, "cp852_general_ci", 1),
			new CharsetInfo(41, "latin7", "latin7_general_ci", true, true, 1, "ISO-8859-13", "ISO-8859-13", 1, "latin7_general_ci", 1),
			new CharsetInfo(45, "utf8mb4", "utf8mb4_general_ci", true, true, 1, "utf-8", "UTF-8", 1, "utf8mb4_general_ci", 3),
			new CharsetInfo(46, "utf8mb4", "utf8mb4_bin", true, true, 1, "utf-8", "UTF-8", 1, "utf8mb4_bin", 3),
			new CharsetInfo(51, "cp1251", "cp1251_general_ci", true, true, 1, "windows-1251", "cp1251", 1, "cp1251_general_ci", 1),
			new CharsetInfo(54, "utf16", "utf16_general_ci", true, true, 1, "utf-16BE", "utf16", 1, "utf16_general_ci", 4),
			new CharsetInfo(56, "utf16le", "utf16le_general_ci", true, true, 1, "UTF-16LE", "UTF-16LE", 1, "utf16le_general_ci", 4),
			new CharsetInfo(57, "cp1256", "cp1256_general_ci", true, true, 1, "cp1256", "cp1256", 1, "cp1256_general_ci", 1),
			new CharsetInfo(59, "cp1257", "cp1257_general_ci", true, true, 1, "windows-1257", "cp1257", 1, "cp1257_general_ci", 1),
			new CharsetInfo(60, "utf32", "utf32_general_ci", true, true, 1, "utf-32BE", "utf32", 1, "utf32_general_ci", 4),
			new CharsetInfo(63, "binary", "binary", true, true, 1, "iso-8859-1", "iso-8859-1", 1, "Binary", 1),
			new CharsetInfo(92, "geostd8", "geostd8_general_ci", true, true, 1, "windows-1252", "Cp1252", 1, "geostd8_general_ci", 1),
			new CharsetInfo(95, "cp932", "cp932_japanese_ci", true, true, 1, "sjis", "sjis", 1, "cp932_japanese_ci", 2),
			new CharsetInfo(97, "eucjpms", "eucjpms_japanese_ci", true, true, 1, "EUC-JP", "EUC-JP", 1, "eucjpms_japanese_ci", 3),
			new CharsetInfo(248, "gb18030", "gb18030_chinese_ci", true, true, 1, "GB18030", "GB18030", 1, "gb18030_chinese_ci", 4),
			new CharsetInfo(255, "utf8mb4", "utf8mb4_0900_ai_ci", true, true, 1, "utf-8", "UTF-8", 1, "utf8mb4_0900_ai_ci", 4),
			new CharsetInfo(224, "utf8mb4", "utf8mb4_unicode_ci", true, true, 1, "utf-8", "UTF-8", 1, "utf8mb4_unicode_ci", 4)
		};
	}
}
