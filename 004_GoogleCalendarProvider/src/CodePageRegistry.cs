/*
 * Holds a shared table from code page numbers to encoding name strings, filled by the static
 * constructor. The runtime runs that constructor once, before CodePages or SyncRoot is first used.
 * It also locks SyncRoot while it fills the table, so other code that locks SyncRoot waits until
 * filling is done. Each Put pairs a number with the name written beside it. Nothing in this class
 * reads the table back.
 */
using System.Threading;
namespace GoogleCalendarProvider
{
    internal class CodePageRegistry
    {
        /// <summary>
        /// Static field initializers run before the static constructor body, so CodePages already
        /// exists when the body fills it.
        /// </summary>
        public static KeyedRows<int, string> CodePages = new KeyedRows<int, string>();
        /// <summary>
        /// Public lock object; other code that locks it as well is held back while the table fills.
        /// </summary>
        public static object SyncRoot = new object();
        static CodePageRegistry()
        {
            // Monitor.Enter comes before try, so the finally block calls Exit only once the lock
            // is held.
            Monitor.Enter(SyncRoot);
            try
            {
                // The whole list below is skipped when CodePages.g() returns anything other than
                // 0.
                bool flag = CodePageRegistry.CodePages.g() != 0;
                if (!flag)
                {
                    // Names keep the casing they are written with, for example IBM037 beside
                    // ibm737 and cp866; nothing here changes their case, so anything that looks a
                    // name up must allow for mixed case.
                    CodePages.Put(37, "IBM037");
                    CodePages.Put(437, "IBM437");
                    CodePages.Put(500, "IBM500");
                    CodePages.Put(708, "ASMO-708");
                    CodePages.Put(720, "DOS-720");
                    CodePages.Put(737, "ibm737");
                    CodePages.Put(775, "ibm775");
                    CodePages.Put(850, "ibm850");
                    CodePages.Put(852, "ibm852");
                    CodePages.Put(855, "IBM855");
                    CodePages.Put(857, "ibm857");
                    CodePages.Put(858, "IBM00858");
                    CodePages.Put(860, "IBM860");
                    CodePages.Put(861, "ibm861");
                    CodePages.Put(862, "DOS-862");
                    CodePages.Put(863, "IBM863");
                    CodePages.Put(864, "IBM864");
                    CodePages.Put(865, "IBM865");
                    CodePages.Put(866, "cp866");
                    CodePages.Put(869, "ibm869");
                    CodePages.Put(870, "IBM870");
                    CodePages.Put(874, "windows-874");
                    CodePages.Put(875, "cp875");
                    CodePages.Put(932, "shift_jis");
                    CodePages.Put(936, "gb2312");
                    CodePages.Put(949, "ks_c_5601-1987");
                    CodePages.Put(950, "big5");
                    CodePages.Put(1026, "IBM1026");
                    CodePages.Put(1047, "IBM01047");
                    CodePages.Put(1140, "IBM01140");
                    CodePages.Put(1141, "IBM01141");
                    CodePages.Put(1142, "IBM01142");
                    CodePages.Put(1143, "IBM01143");
                    CodePages.Put(1144, "IBM01144");
                    CodePages.Put(1145, "IBM01145");
                    CodePages.Put(1146, "IBM01146");
                    CodePages.Put(1147, "IBM01147");
                    CodePages.Put(1148, "IBM01148");
                    CodePages.Put(1149, "IBM01149");
                    CodePages.Put(1200, "utf-16");
                    CodePages.Put(1201, "unicodeFFFE");
                    CodePages.Put(1250, "windows-1250");
                    CodePages.Put(1251, "windows-1251");
                    CodePages.Put(1252, "windows-1252");
                    CodePages.Put(1253, "windows-1253");
                    CodePages.Put(1254, "windows-1254");
                    CodePages.Put(1255, "windows-1255");
                    CodePages.Put(1256, "windows-1256");
                    CodePages.Put(1257, "windows-1257");
                    CodePages.Put(1258, "windows-1258");
                    CodePages.Put(1361, "Johab");
                    CodePages.Put(10000, "macintosh");
                    CodePages.Put(10001, "x-mac-japanese");
                    CodePages.Put(10002, "x-mac-chinesetrad");
                    CodePages.Put(10003, "x-mac-korean");
                    CodePages.Put(10004, "x-mac-arabic");
                    CodePages.Put(10005, "x-mac-hebrew");
                    CodePages.Put(10006, "x-mac-greek");
                    CodePages.Put(10007, "x-mac-cyrillic");
                    CodePages.Put(10008, "x-mac-chinesesimp");
                    CodePages.Put(10010, "x-mac-romanian");
                    CodePages.Put(10017, "x-mac-ukrainian");
                    CodePages.Put(10021, "x-mac-thai");
                    CodePages.Put(10029, "x-mac-ce");
                    CodePages.Put(10079, "x-mac-icelandic");
                    CodePages.Put(10081, "x-mac-turkish");
                    CodePages.Put(10082, "x-mac-croatian");
                    CodePages.Put(12000, "utf-32");
                    CodePages.Put(12001, "utf-32BE");
                    CodePages.Put(20000, "x-Chinese_CNS");
                    CodePages.Put(20001, "x-cp20001");
                    CodePages.Put(20002, "x_Chinese-Eten");
                    CodePages.Put(20003, "x-cp20003");
                    CodePages.Put(20004, "x-cp20004");
                    CodePages.Put(20005, "x-cp20005");
                    CodePages.Put(20105, "x-IA5");
                    CodePages.Put(20106, "x-IA5-German");
                    CodePages.Put(20107, "x-IA5-Swedish");
                    CodePages.Put(20261, "x-cp20261");
                    CodePages.Put(20269, "x-cp20269");
                    // Entries are not put in numeric order: 20108 comes after 20269 here, and
                    // 54936 comes before 52936 further down.
                    CodePages.Put(20108, "x-IA5-Norwegian");
                    CodePages.Put(20127, "us-ascii");
                    CodePages.Put(20273, "IBM273");
                    CodePages.Put(20277, "IBM277");
                    CodePages.Put(20278, "IBM278");
                    CodePages.Put(20280, "IBM280");
                    CodePages.Put(20284, "IBM284");
                    CodePages.Put(20285, "IBM285");
                    CodePages.Put(20290, "IBM290");
                    CodePages.Put(20297, "IBM297");
                    CodePages.Put(20420, "IBM420");
                    CodePages.Put(20423, "IBM423");
                    CodePages.Put(20424, "IBM424");
                    CodePages.Put(20833, "x-EBCDIC-KoreanExtended");
                    CodePages.Put(20838, "IBM-Thai");
                    CodePages.Put(20866, "koi8-r");
                    CodePages.Put(20871, "IBM871");
                    CodePages.Put(20880, "IBM880");
                    CodePages.Put(20905, "IBM905");
                    CodePages.Put(20924, "IBM00924");
                    // 20932 maps to EUC-JP and 51932 maps to euc-jp. The two names differ only in
                    // case, so a case-insensitive search by name finds two numbers.
                    CodePages.Put(20932, "EUC-JP");
                    CodePages.Put(20936, "x-cp20936");
                    CodePages.Put(20949, "x-cp20949");
                    CodePages.Put(21025, "cp1025");
                    CodePages.Put(21866, "koi8-u");
                    CodePages.Put(28591, "iso-8859-1");
                    CodePages.Put(28592, "iso-8859-2");
                    CodePages.Put(28593, "iso-8859-3");
                    CodePages.Put(28594, "iso-8859-4");
                    CodePages.Put(28595, "iso-8859-5");
                    CodePages.Put(28596, "iso-8859-6");
                    CodePages.Put(28597, "iso-8859-7");
                    CodePages.Put(28598, "iso-8859-8");
                    CodePages.Put(28599, "iso-8859-9");
                    CodePages.Put(28603, "iso-8859-13");
                    CodePages.Put(28605, "iso-8859-15");
                    CodePages.Put(29001, "x-Europa");
                    CodePages.Put(38598, "iso-8859-8-i");
                    // 50220 and 50222 both map to iso-2022-jp, so going from a name back to a
                    // number is not one-to-one; 50221 uses csISO2022JP.
                    CodePages.Put(50220, "iso-2022-jp");
                    CodePages.Put(50221, "csISO2022JP");
                    CodePages.Put(50222, "iso-2022-jp");
                    CodePages.Put(50225, "iso-2022-kr");
                    CodePages.Put(50227, "x-cp50227");
                    CodePages.Put(51932, "euc-jp");
                    CodePages.Put(51936, "EUC-CN");
                    CodePages.Put(51949, "euc-kr");
                    CodePages.Put(54936, "GB18030");
                    CodePages.Put(52936, "hz-gb-2312");
                    CodePages.Put(57002, "x-iscii-de");
                    CodePages.Put(57003, "x-iscii-be");
                    CodePages.Put(57004, "x-iscii-ta");
                    CodePages.Put(57005, "x-iscii-te");
                    CodePages.Put(57006, "x-iscii-as");
                    CodePages.Put(57007, "x-iscii-or");
                    CodePages.Put(57008, "x-iscii-ka");
                    CodePages.Put(57009, "x-iscii-ma");
                    CodePages.Put(57010, "x-iscii-gu");
                    CodePages.Put(57011, "x-iscii-pa");
                    CodePages.Put(65000, "utf-7");
                    CodePages.Put(65001, "utf-8");
                }
            }
            finally
            {
                // Runs on every way out of the try, including a throw from Put. The lock is
                // released, and the exception then reaches callers as a
                // TypeInitializationException when they use the class.
                Monitor.Exit(SyncRoot);
            }
        }
    }
}
