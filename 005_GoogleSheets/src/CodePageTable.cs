/*
 * Provides a process-wide lookup from numeric code page identifiers to encoding name strings, held
 * in the static CodePages map. The static constructor creates the map and the SyncRoot lock
 * object, then fills the map under that lock, so the table is complete before any member of the
 * class is first used. Readers use CodePages directly; the instance constructor does nothing.
 */
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using System.Threading;

namespace GoogleSheets
{
	internal class CodePageTable
	{
		/// <summary>
		/// The runtime runs a static constructor once, before the first static access or instance
		/// creation. Both fields are assigned before locking because SyncRoot is itself the lock
		/// object, and Monitor.Enter rejects null.
		/// </summary>
		static CodePageTable()
		{
			CodePageTable.CodePages = new KeyIndexMap<int, string>();
			CodePageTable.SyncRoot = new object();
			checked
			{
				object obj;
				// Monitor.Enter paired with Exit in the finally block is the expanded form of a
				// lock statement, so the monitor is released even if registering an entry throws.
				Monitor.Enter(obj = CodePageTable.SyncRoot);
				try
				{
					// Entries are registered only while CodePages.B() returns 0; the map was
					// created a few lines above in this same constructor.
					if (CodePageTable.CodePages.B() == 0)
					{
						CodePageTable.CodePages.R(37, "IBM037");
						CodePageTable.CodePages.R(437, "IBM437");
						CodePageTable.CodePages.R(500, "IBM500");
						CodePageTable.CodePages.R(708, "ASMO-708");
						CodePageTable.CodePages.R(720, "DOS-720");
						CodePageTable.CodePages.R(737, "ibm737");
						CodePageTable.CodePages.R(775, "ibm775");
						CodePageTable.CodePages.R(850, "ibm850");
						CodePageTable.CodePages.R(852, "ibm852");
						CodePageTable.CodePages.R(855, "IBM855");
						CodePageTable.CodePages.R(857, "ibm857");
						CodePageTable.CodePages.R(858, "IBM00858");
						CodePageTable.CodePages.R(860, "IBM860");
						CodePageTable.CodePages.R(861, "ibm861");
						CodePageTable.CodePages.R(862, "DOS-862");
						CodePageTable.CodePages.R(863, "IBM863");
						CodePageTable.CodePages.R(864, "IBM864");
						CodePageTable.CodePages.R(865, "IBM865");
						CodePageTable.CodePages.R(866, "cp866");
						CodePageTable.CodePages.R(869, "ibm869");
						CodePageTable.CodePages.R(870, "IBM870");
						CodePageTable.CodePages.R(874, "windows-874");
						CodePageTable.CodePages.R(875, "cp875");
						CodePageTable.CodePages.R(932, "shift_jis");
						CodePageTable.CodePages.R(936, "gb2312");
						CodePageTable.CodePages.R(949, "ks_c_5601-1987");
						CodePageTable.CodePages.R(950, "big5");
						// IBM01140 through IBM01149 take the ten consecutive keys 1140 to 1149.
						CodePageTable.CodePages.R(1026, "IBM1026");
						CodePageTable.CodePages.R(1047, "IBM01047");
						CodePageTable.CodePages.R(1140, "IBM01140");
						CodePageTable.CodePages.R(1141, "IBM01141");
						CodePageTable.CodePages.R(1142, "IBM01142");
						CodePageTable.CodePages.R(1143, "IBM01143");
						CodePageTable.CodePages.R(1144, "IBM01144");
						CodePageTable.CodePages.R(1145, "IBM01145");
						CodePageTable.CodePages.R(1146, "IBM01146");
						CodePageTable.CodePages.R(1147, "IBM01147");
						CodePageTable.CodePages.R(1148, "IBM01148");
						CodePageTable.CodePages.R(1149, "IBM01149");
						// 1200 and 1201 are the little- and big-endian UTF-16 identifiers; 12000
						// and 12001 further down are the matching UTF-32 pair.
						CodePageTable.CodePages.R(1200, "utf-16");
						CodePageTable.CodePages.R(1201, "unicodeFFFE");
						CodePageTable.CodePages.R(1250, "windows-1250");
						CodePageTable.CodePages.R(1251, "windows-1251");
						CodePageTable.CodePages.R(1252, "windows-1252");
						CodePageTable.CodePages.R(1253, "windows-1253");
						CodePageTable.CodePages.R(1254, "windows-1254");
						CodePageTable.CodePages.R(1255, "windows-1255");
						CodePageTable.CodePages.R(1256, "windows-1256");
						CodePageTable.CodePages.R(1257, "windows-1257");
						CodePageTable.CodePages.R(1258, "windows-1258");
						CodePageTable.CodePages.R(1361, "Johab");
						// The x-mac block spans 10000 to 10082 with gaps, for example nothing at
						// 10009 or at 10011 to 10016.
						CodePageTable.CodePages.R(10000, "macintosh");
						CodePageTable.CodePages.R(10001, "x-mac-japanese");
						CodePageTable.CodePages.R(10002, "x-mac-chinesetrad");
						CodePageTable.CodePages.R(10003, "x-mac-korean");
						CodePageTable.CodePages.R(10004, "x-mac-arabic");
						CodePageTable.CodePages.R(10005, "x-mac-hebrew");
						CodePageTable.CodePages.R(10006, "x-mac-greek");
						CodePageTable.CodePages.R(10007, "x-mac-cyrillic");
						CodePageTable.CodePages.R(10008, "x-mac-chinesesimp");
						CodePageTable.CodePages.R(10010, "x-mac-romanian");
						CodePageTable.CodePages.R(10017, "x-mac-ukrainian");
						CodePageTable.CodePages.R(10021, "x-mac-thai");
						CodePageTable.CodePages.R(10029, "x-mac-ce");
						CodePageTable.CodePages.R(10079, "x-mac-icelandic");
						CodePageTable.CodePages.R(10081, "x-mac-turkish");
						CodePageTable.CodePages.R(10082, "x-mac-croatian");
						CodePageTable.CodePages.R(12000, "utf-32");
						CodePageTable.CodePages.R(12001, "utf-32BE");
						// Registration order is not strictly ascending: 20261 and 20269 are
						// registered before 20108, and later 54936 before 52936.
						CodePageTable.CodePages.R(20000, "x-Chinese_CNS");
						CodePageTable.CodePages.R(20001, "x-cp20001");
						CodePageTable.CodePages.R(20002, "x_Chinese-Eten");
						CodePageTable.CodePages.R(20003, "x-cp20003");
						CodePageTable.CodePages.R(20004, "x-cp20004");
						CodePageTable.CodePages.R(20005, "x-cp20005");
						CodePageTable.CodePages.R(20105, "x-IA5");
						CodePageTable.CodePages.R(20106, "x-IA5-German");
						CodePageTable.CodePages.R(20107, "x-IA5-Swedish");
						CodePageTable.CodePages.R(20261, "x-cp20261");
						CodePageTable.CodePages.R(20269, "x-cp20269");
						CodePageTable.CodePages.R(20108, "x-IA5-Norwegian");
						CodePageTable.CodePages.R(20127, "us-ascii");
						CodePageTable.CodePages.R(20273, "IBM273");
						CodePageTable.CodePages.R(20277, "IBM277");
						CodePageTable.CodePages.R(20278, "IBM278");
						CodePageTable.CodePages.R(20280, "IBM280");
						CodePageTable.CodePages.R(20284, "IBM284");
						CodePageTable.CodePages.R(20285, "IBM285");
						CodePageTable.CodePages.R(20290, "IBM290");
						CodePageTable.CodePages.R(20297, "IBM297");
						CodePageTable.CodePages.R(20420, "IBM420");
						CodePageTable.CodePages.R(20423, "IBM423");
						CodePageTable.CodePages.R(20424, "IBM424");
						CodePageTable.CodePages.R(20833, "x-EBCDIC-KoreanExtended");
						CodePageTable.CodePages.R(20838, "IBM-Thai");
						CodePageTable.CodePages.R(20866, "koi8-r");
						CodePageTable.CodePages.R(20871, "IBM871");
						CodePageTable.CodePages.R(20880, "IBM880");
						CodePageTable.CodePages.R(20905, "IBM905");
						CodePageTable.CodePages.R(20924, "IBM00924");
						// 20932 maps to EUC-JP and 51932 to euc-jp, names that differ only in
						// letter case, so a case-insensitive comparison of values matches both
						// keys.
						CodePageTable.CodePages.R(20932, "EUC-JP");
						CodePageTable.CodePages.R(20936, "x-cp20936");
						CodePageTable.CodePages.R(20949, "x-cp20949");
						CodePageTable.CodePages.R(21025, "cp1025");
						CodePageTable.CodePages.R(21866, "koi8-u");
						// Parts 1 to 9 of the iso-8859 block use 28590 plus the part number, so
						// part 9 is 28599; parts 13 and 15 sit at 28603 and 28605, and 38598 is
						// the iso-8859-8-i variant.
						CodePageTable.CodePages.R(28591, "iso-8859-1");
						CodePageTable.CodePages.R(28592, "iso-8859-2");
						CodePageTable.CodePages.R(28593, "iso-8859-3");
						CodePageTable.CodePages.R(28594, "iso-8859-4");
						CodePageTable.CodePages.R(28595, "iso-8859-5");
						CodePageTable.CodePages.R(28596, "iso-8859-6");
						CodePageTable.CodePages.R(28597, "iso-8859-7");
						CodePageTable.CodePages.R(28598, "iso-8859-8");
						CodePageTable.CodePages.R(28599, "iso-8859-9");
						CodePageTable.CodePages.R(28603, "iso-8859-13");
						CodePageTable.CodePages.R(28605, "iso-8859-15");
						CodePageTable.CodePages.R(29001, "x-Europa");
						CodePageTable.CodePages.R(38598, "iso-8859-8-i");
						// 50220 and 50222 are both registered with the same name iso-2022-jp while
						// 50221 gets csISO2022JP, so going from that name back to a number cannot
						// single out one key.
						CodePageTable.CodePages.R(50220, "iso-2022-jp");
						CodePageTable.CodePages.R(50221, "csISO2022JP");
						CodePageTable.CodePages.R(50222, "iso-2022-jp");
						CodePageTable.CodePages.R(50225, "iso-2022-kr");
						CodePageTable.CodePages.R(50227, "x-cp50227");
						CodePageTable.CodePages.R(51932, "euc-jp");
						CodePageTable.CodePages.R(51936, "EUC-CN");
						CodePageTable.CodePages.R(51949, "euc-kr");
						CodePageTable.CodePages.R(54936, "GB18030");
						CodePageTable.CodePages.R(52936, "hz-gb-2312");
						// ISCII entries occupy the consecutive keys 57002 to 57011, one per script
						// suffix.
						CodePageTable.CodePages.R(57002, "x-iscii-de");
						CodePageTable.CodePages.R(57003, "x-iscii-be");
						CodePageTable.CodePages.R(57004, "x-iscii-ta");
						CodePageTable.CodePages.R(57005, "x-iscii-te");
						CodePageTable.CodePages.R(57006, "x-iscii-as");
						CodePageTable.CodePages.R(57007, "x-iscii-or");
						CodePageTable.CodePages.R(57008, "x-iscii-ka");
						CodePageTable.CodePages.R(57009, "x-iscii-ma");
						CodePageTable.CodePages.R(57010, "x-iscii-gu");
						CodePageTable.CodePages.R(57011, "x-iscii-pa");
						CodePageTable.CodePages.R(65000, "utf-7");
						CodePageTable.CodePages.R(65001, "utf-8");
					}
				}
				finally
				{
					// obj holds the exact object passed to Monitor.Enter, so the release matches
					// the acquire even if SyncRoot were reassigned meanwhile.
					Monitor.Exit(obj);
				}
			}
		}

		public CodePageTable()
		{
		}

		public static KeyIndexMap<int, string> CodePages;

		/// <summary>
		/// Public, so other code reading or changing CodePages can take the same lock.
		/// </summary>
		public static object SyncRoot;
	}
}
