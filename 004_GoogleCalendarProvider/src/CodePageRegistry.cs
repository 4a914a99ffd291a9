using System.Threading;
namespace GoogleCalendarProvider
{
    /// <summary>
    /// Static lookup from Windows code page number to encoding name. The whole table is filled in
    /// the static constructor; nothing else in this file adds entries.
    /// </summary>
    internal class CodePageRegistry
    {
        /// <summary>
        /// Each number appears once below, but one name can serve two numbers (50220 and 50222 both
        /// give "iso-2022-jp").
        /// </summary>
        public static KeyedRows<int, string> CodePages = new KeyedRows<int, string>();
        /// <summary>
        /// Public so other code can hold the same lock while it reads or changes CodePages.
        /// </summary>
        public static object SyncRoot = new object();
        /// <summary>
        /// The runtime runs this once per application domain, before the class is first used.
        /// </summary>
        static CodePageRegistry()
        {
            // Taking SyncRoot keeps the fill from interleaving with other code that locks SyncRoot
            // around CodePages.
            Monitor.Enter(SyncRoot);
            try
            {
                // Entries are written only when CodePages.g() is zero; otherwise the table is left
                // as it is.
                bool flag = CodePageRegistry.CodePages.g() != 0;
                if (!flag)
                {
                    // Names keep the letter case given here, and it varies between entries
                    // ("IBM437" beside "ibm737"). Anything that compares case-sensitively sees
                    // them exactly as written.
                    CodePages.x(37, "IBM037");
                    CodePages.x(437, "IBM437");
                    CodePages.x(500, "IBM500");
                    CodePages.x(708, "ASMO-708");
                    CodePages.x(720, "DOS-720");
                    CodePages.x(737, "ibm737");
                    CodePages.x(775, "ibm775");
                    CodePages.x(850, "ibm850");
                    CodePages.x(852, "ibm852");
                    CodePages.x(855, "IBM855");
                    CodePages.x(857, "ibm857");
                    CodePages.x(858, "IBM00858");
                    CodePages.x(860, "IBM860");
                    CodePages.x(861, "ibm861");
                    CodePages.x(862, "DOS-862");
                    CodePages.x(863, "IBM863");
                    CodePages.x(864, "IBM864");
                    CodePages.x(865, "IBM865");
                    CodePages.x(866, "cp866");
                    CodePages.x(869, "ibm869");
                    CodePages.x(870, "IBM870");
                    CodePages.x(874, "windows-874");
                    CodePages.x(875, "cp875");
                    CodePages.x(932, "shift_jis");
                    CodePages.x(936, "gb2312");
                    CodePages.x(949, "ks_c_5601-1987");
                    CodePages.x(950, "big5");
                    CodePages.x(1026, "IBM1026");
                    CodePages.x(1047, "IBM01047");
                    CodePages.x(1140, "IBM01140");
                    CodePages.x(1141, "IBM01141");
                    CodePages.x(1142, "IBM01142");
                    CodePages.x(1143, "IBM01143");
                    CodePages.x(1144, "IBM01144");
                    CodePages.x(1145, "IBM01145");
                    CodePages.x(1146, "IBM01146");
                    CodePages.x(1147, "IBM01147");
                    CodePages.x(1148, "IBM01148");
                    CodePages.x(1149, "IBM01149");
                    CodePages.x(1200, "utf-16");
                    CodePages.x(1201, "unicodeFFFE");
                    CodePages.x(1250, "windows-1250");
                    CodePages.x(1251, "windows-1251");
                    CodePages.x(1252, "windows-1252");
                    CodePages.x(1253, "windows-1253");
                    CodePages.x(1254, "windows-1254");
                    CodePages.x(1255, "windows-1255");
                    CodePages.x(1256, "windows-1256");
                    CodePages.x(1257, "windows-1257");
                    CodePages.x(1258, "windows-1258");
                    CodePages.x(1361, "Johab");
                    CodePages.x(10000, "macintosh");
                    CodePages.x(10001, "x-mac-japanese");
                    CodePages.x(10002, "x-mac-chinesetrad");
                    CodePages.x(10003, "x-mac-korean");
                    CodePages.x(10004, "x-mac-arabic");
                    CodePages.x(10005, "x-mac-hebrew");
                    CodePages.x(10006, "x-mac-greek");
                    CodePages.x(10007, "x-mac-cyrillic");
                    CodePages.x(10008, "x-mac-chinesesimp");
                    CodePages.x(10010, "x-mac-romanian");
                    CodePages.x(10017, "x-mac-ukrainian");
                    CodePages.x(10021, "x-mac-thai");
                    CodePages.x(10029, "x-mac-ce");
                    CodePages.x(10079, "x-mac-icelandic");
                    CodePages.x(10081, "x-mac-turkish");
                    CodePages.x(10082, "x-mac-croatian");
                    CodePages.x(12000, "utf-32");
                    CodePages.x(12001, "utf-32BE");
                    CodePages.x(20000, "x-Chinese_CNS");
                    CodePages.x(20001, "x-cp20001");
                    CodePages.x(20002, "x_Chinese-Eten");
                    CodePages.x(20003, "x-cp20003");
                    CodePages.x(20004, "x-cp20004");
                    CodePages.x(20005, "x-cp20005");
                    CodePages.x(20105, "x-IA5");
                    CodePages.x(20106, "x-IA5-German");
                    CodePages.x(20107, "x-IA5-Swedish");
                    CodePages.x(20261, "x-cp20261");
                    CodePages.x(20269, "x-cp20269");
                    // Entries are not in ascending order: 20261 and 20269 come before 20108, and
                    // 54936 before 52936. Position in the list says nothing about the number.
                    CodePages.x(20108, "x-IA5-Norwegian");
                    CodePages.x(20127, "us-ascii");
                    CodePages.x(20273, "IBM273");
                    CodePages.x(20277, "IBM277");
                    CodePages.x(20278, "IBM278");
                    CodePages.x(20280, "IBM280");
                    CodePages.x(20284, "IBM284");
                    CodePages.x(20285, "IBM285");
                    CodePages.x(20290, "IBM290");
                    CodePages.x(20297, "IBM297");
                    CodePages.x(20420, "IBM420");
                    CodePages.x(20423, "IBM423");
                    CodePages.x(20424, "IBM424");
                    CodePages.x(20833, "x-EBCDIC-KoreanExtended");
                    CodePages.x(20838, "IBM-Thai");
                    CodePages.x(20866, "koi8-r");
                    CodePages.x(20871, "IBM871");
                    CodePages.x(20880, "IBM880");
                    CodePages.x(20905, "IBM905");
                    CodePages.x(20924, "IBM00924");
                    CodePages.x(20932, "EUC-JP");
                    CodePages.x(20936, "x-cp20936");
                    CodePages.x(20949, "x-cp20949");
                    CodePages.x(21025, "cp1025");
                    CodePages.x(21866, "koi8-u");
                    CodePages.x(28591, "iso-8859-1");
                    CodePages.x(28592, "iso-8859-2");
                    CodePages.x(28593, "iso-8859-3");
                    CodePages.x(28594, "iso-8859-4");
                    CodePages.x(28595, "iso-8859-5");
                    CodePages.x(28596, "iso-8859-6");
                    CodePages.x(28597, "iso-8859-7");
                    CodePages.x(28598, "iso-8859-8");
                    CodePages.x(28599, "iso-8859-9");
                    CodePages.x(28603, "iso-8859-13");
                    CodePages.x(28605, "iso-8859-15");
                    CodePages.x(29001, "x-Europa");
                    CodePages.x(38598, "iso-8859-8-i");
                    CodePages.x(50220, "iso-2022-jp");
                    CodePages.x(50221, "csISO2022JP");
                    CodePages.x(50222, "iso-2022-jp");
                    CodePages.x(50225, "iso-2022-kr");
                    CodePages.x(50227, "x-cp50227");
                    // 51932 and 20932 differ only by letter case ("euc-jp" and "EUC-JP").
                    CodePages.x(51932, "euc-jp");
                    CodePages.x(51936, "EUC-CN");
                    CodePages.x(51949, "euc-kr");
                    CodePages.x(54936, "GB18030");
                    CodePages.x(52936, "hz-gb-2312");
                    CodePages.x(57002, "x-iscii-de");
                    CodePages.x(57003, "x-iscii-be");
                    CodePages.x(57004, "x-iscii-ta");
                    CodePages.x(57005, "x-iscii-te");
                    CodePages.x(57006, "x-iscii-as");
                    CodePages.x(57007, "x-iscii-or");
                    CodePages.x(57008, "x-iscii-ka");
                    CodePages.x(57009, "x-iscii-ma");
                    CodePages.x(57010, "x-iscii-gu");
                    CodePages.x(57011, "x-iscii-pa");
                    CodePages.x(65000, "utf-7");
                    CodePages.x(65001, "utf-8");
                }
            }
            finally
            {
                // Exit sits in finally, so the lock is released even if filling the table throws.
                Monitor.Exit(SyncRoot);
            }
        }
    }
}
