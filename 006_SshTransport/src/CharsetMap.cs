/*
 * Holds character-set and session settings for one instance, backed by a static table of named
 * charsets that every instance shares and that is filled once under a lock. The constructor and
 * Reset both run LoadDefaults, which fills that table only while it is empty, then picks latin1
 * for results and utf8 for the client and clears the per-instance lists. Lookups run from a code
 * page through registered pairs to a charset name, then through FindCharset to a CharsetSettings
 * entry. Encodings fall back to ISO-8859-1 or UTF-8 when no entry is set. A second pair of
 * parallel lists maps Java charset names to .NET names.
 */
using System.Text;

namespace SshTransport {
	/// <summary>
	/// Per-instance state sits in the fields below. The charset table and its lock are static, so
	/// every instance reads the same CharsetSettings objects; changing an entry changes it for all
	/// of them.
	/// </summary>
	internal class CharsetMap {
    /// <summary>
    /// Set only through SetMessenger and returned unchanged by GetMessenger. LoadDefaults sets it
    /// back to null, so after Reset a caller has to set it again.
    /// </summary>
    private MySqlMessenger messenger;
    /// <summary>
    /// Stored and returned as a plain int with no masking or checking. LoadDefaults sets it back to
    /// 0.
    /// </summary>
    private int serverCapabilities;
    private int clientCapabilities;
    /// <summary>
    /// Chosen by SetResultCharset or LoadDefaults. It can be null when FindCharset matches nothing;
    /// GetResultEncoding then falls back to ISO-8859-1.
    /// </summary>
    private CharsetSettings resultCharset;
    /// <summary>
    /// Chosen by SetClientCharset or LoadDefaults. It can be null when the name is not found;
    /// GetClientEncoding then falls back to UTF-8.
    /// </summary>
    private CharsetSettings clientCharset;
    /// <summary>
    /// Written only by SetSessionTimeZone. LoadDefaults does not touch it, so it keeps its value
    /// across Reset.
    /// </summary>
    private string sessionTimeZone;
    /// <summary>
    /// Collects strings passed to AddTimeZoneAlias. LoadDefaults clears it, so aliases added before
    /// a Reset are gone afterwards.
    /// </summary>
    private SqlTextBuilder timeZoneAliases = new SqlTextBuilder();
    /// <summary>
    /// Parallel to dotNetCharsetNames: a Java name and its .NET name share an index. Both lists are
    /// only added to together (in AddJavaCharsetMapping) or cleared together (in LoadDefaults), so
    /// their lengths stay equal.
    /// </summary>
    private ValueList javaCharsetNames = new ValueList();
    private ValueList dotNetCharsetNames = new ValueList();
    /// <summary>
    /// Parallel to codePageCharsetNames: the code page at index i pairs with the charset name at
    /// index i. AddCodePageMapping always appends to both lists at once.
    /// </summary>
    private ValueList codePages = new ValueList();
    private ValueList codePageCharsetNames = new ValueList();

    /// <summary>
    /// The instance starts in exactly the state Reset produces, because both go through
    /// LoadDefaults.
    /// </summary>
    public CharsetMap() { LoadDefaults(); }

 /// <summary>
 /// Resets per-instance state and fills the shared charset table on the first call. The empty check
 /// runs inside lock(syncRoot), so when two instances are built at once only one fills the table
 /// and the other sees a non-zero count. Later calls find the table non-empty and add nothing, so
 /// entries are never duplicated. FindCharset is called only after the lock is released; it takes
 /// the same lock itself.
 /// </summary>
 internal void LoadDefaults(){  messenger=null;   serverCapabilities=0; clientCapabilities=0; timeZoneAliases.Clear(); lock(syncRoot){ if (charsets.GetCount()==0){
// Each call passes a lookup name, an encoding name and two numbers, which go unchanged to
// CharsetSettings.Initialize. Several lookup names share one encoding; for example cp1251,
// cp1251cias, cp1251csas, win1251 and win1251ukr all pass "windows-1251" and 1251.
AddCharset("latin1","latin1",1252,1); // Same as cp1252
AddCharset("ascii","us-ascii",20127,1);
AddCharset("big5","big5",950,2);
// The encoding name and the number given here are passed as written and are not cross-checked
// against each other.
AddCharset("binary","iso-8859-1",20127,1);
AddCharset("cp1250","windows-1250",1250,1);
AddCharset("cp1251","windows-1251",1251,1);
AddCharset("cp1251cias","windows-1251",1251,1);
AddCharset("cp1251csas","windows-1251",1251,1);
AddCharset("cp1256","cp1256",1256,1);
AddCharset("cp1257","windows-1257",1257,1);
AddCharset("cp850","ibm850",850,1);
AddCharset("cp852","ibm852",852,1);
AddCharset("cp866","cp866",866,1);
AddCharset("cp932","sjis",932,2);
AddCharset("croat","iso-8859-2",28592,1);
AddCharset("czech","iso-8859-2",28592,1);
AddCharset("danish","iso-8859-1",1252,1); // Same as cp1252
AddCharset("dec8","latin1",1252,1);
AddCharset("dos","ibm437",437,1);
AddCharset("estonia","iso-8859-13",28603,1);
AddCharset("euc_kr","euc-kr",51949,1);
AddCharset("eucjpms","EUC-JP",51932,3);
AddCharset("euckr","euc-kr",51949,2);
AddCharset("gb2312","gb2312",936,2);
// gbk reuses the same encoding name and number as gb2312. The two stay separate entries because
// FindCharset matches on the first argument.
AddCharset("gbk","gb2312",936,2);
AddCharset("german1","iso-8859-1",1252,1); // Same as cp1252
AddCharset("greek","greek",28597,1);
AddCharset("hebrew","hebrew",28598,1);
AddCharset("hp8","latin1",1252,1); // yes, use cp1252
AddCharset("hungarian","iso-8859-2",28592,1);
AddCharset("keybcs2","latin1",1252,1);
AddCharset("koi8_ru","koi8-u",21866,1);
AddCharset("koi8r","koi8-u",21866,1);
AddCharset("koi8u","koi8-u",21866,1);
AddCharset("latin1_de","iso-8859-1",1252,1); // same as cp1252
AddCharset("latin2","latin2",28592,1);
AddCharset("latin3","latin3",28593,1);
AddCharset("latin4","latin4",28594,1);
AddCharset("latin5","latin5",28599,1);
AddCharset("latin7","iso-8859-13",28603,1);
AddCharset("latvian","iso-8859-13",28603,1);
AddCharset("latvian1","iso-8859-13",28603,1);
AddCharset("sjis","sjis",932,2);
AddCharset("swe7","latin1",1252,1);
AddCharset("tis620","windows-874",874,1);
// ucs2 and utf16 pass the same encoding number, 1201, but different final numbers, 2 and 4.
// Initialize receives each value exactly as given.
AddCharset("ucs2","UTF-16BE",1201,2);
AddCharset("ujis","EUC-JP",51932,3);
AddCharset("usa7","us-ascii",20127,1);
AddCharset("utf16","utf-16BE",1201,4);
AddCharset("utf32","utf-32BE",12001,4);
// utf8, utf8mb3 and utf8mb4 share "utf-8" and 65001 and differ only in the last argument. The
// default client charset looks up "utf8", so it resolves to this first entry.
AddCharset("utf8","utf-8",65001,3);
AddCharset("utf8mb3","utf-8",65001,3);
AddCharset("utf8mb4","utf-8",65001,4);
AddCharset("win1250","windows-1250",1250,1);
AddCharset("win1251","windows-1251",1251,1);
// This is the last entry added. Because FindCharset scans from index 0, an earlier entry that also
// answers IsCharset for a name would win over a later one.
AddCharset("win1251ukr","windows-1251",1251,1);


}
} // <- lock(syncRoot)

 // Defaults are chosen by name through FindCharset. If IsCharset matched neither name, the fields
 // would be null and the Get*Encoding methods would use their fallbacks.
 resultCharset=FindCharset("latin1");         clientCharset=FindCharset("utf8");
// Only the per-instance mapping lists are cleared here; the static charset table keeps its
// entries. Mappings added through AddJavaCharsetMapping or AddCodePageMapping must be added again
// after a Reset.
javaCharsetNames.Clear();
dotNetCharsetNames.Clear();
 codePages.Clear();
codePageCharsetNames.Clear();
}
 /// <summary>
 /// Stores the reference as given, including null, with no check.
 /// </summary>
 internal void SetMessenger(MySqlMessenger a){
messenger=a;
}
 /// <summary>
 /// Returns the stored reference. It is null until SetMessenger runs, and again after LoadDefaults.
 /// </summary>
 internal MySqlMessenger GetMessenger(){ 
MySqlMessenger a=messenger;
return a;
; }
 /// <summary>
 /// Hands the string to the builder's eY. The builder is cleared on each LoadDefaults.
 /// </summary>
 internal void AddTimeZoneAlias(string a){ timeZoneAliases.eY(a); }
 /// <summary>
 /// The value is kept as given; no bits are masked or merged with the server value.
 /// </summary>
 internal void SetClientCapabilities(int a){
clientCapabilities=a;
}
 internal int GetClientCapabilities(){ 
int a=clientCapabilities;
return a;
; }
 /// <summary>
 /// The value is kept as given and read back unchanged by GetServerCapabilities.
 /// </summary>
 internal void SetServerCapabilities(int a){
serverCapabilities=a;
}
 internal int GetServerCapabilities(){ 
int a=serverCapabilities;
return a;
; }
 /// <summary>
 /// Appends to both parallel lists without checking for duplicates. A later pair for the same code
 /// page is never returned, because GetCharsetNameForCodePage stops at the first match.
 /// </summary>
 internal void AddCodePageMapping(int a, string g){ codePages.Add(a);   codePageCharsetNames.Add(g); }
 /// <summary>
 /// A null Java name is ignored, so no pair is stored. A null .NET name is still stored, and
 /// MapJavaToDotNetName then returns null for that Java name, the same result as for an unknown
 /// name.
 /// </summary>
 internal void AddJavaCharsetMapping(string a, string g){ if (a!=null){ javaCharsetNames.Add(a);  dotNetCharsetNames.Add(g); } }
 /// <summary>
 /// Scans the registered code pages from index 0 and returns the name paired with the first match.
 /// With no match, including when nothing was registered, it returns "latin1". For example, after
 /// AddCodePageMapping(932, "sjis"), asking for 932 gives "sjis" and asking for 1252 gives
 /// "latin1".
 /// </summary>
 public string GetCharsetNameForCodePage(int a){ for (int g=0; g<codePages.GetCount(); g++){ if (codePages.GetInt(g)==a){ return codePageCharsetNames.GetString(g); } } return "latin1"; }
 /// <summary>
 /// Chains the code-page lookup with FindCharset. An unregistered code page resolves to the latin1
 /// entry. A registered name that IsCharset does not match gives null, so callers must handle a
 /// null result.
 /// </summary>
 public CharsetSettings GetCharsetByCodePage(int a){ string g=GetCharsetNameForCodePage(a); CharsetSettings l=FindCharset(g); return l; }
 /// <summary>
 /// An unknown name sets the field to null rather than keeping the old charset. GetClientEncoding
 /// then returns UTF-8.
 /// </summary>
 public void SetClientCharset(string a){ clientCharset=FindCharset(a); }
 /// <summary>
 /// Works like SetClientCharset: an unknown name leaves resultCharset null, and GetResultEncoding
 /// then falls back to ISO-8859-1.
 /// </summary>
 public void SetResultCharset(string a){ resultCharset=FindCharset(a); }
 /// <summary>
 /// Null input returns null without a search. Otherwise the index found in javaCharsetNames selects
 /// the .NET name at the same index in the parallel list; a missing name (index -1) also returns
 /// null.
 /// </summary>
 public string MapJavaToDotNetName(string a){ if (a!=null){ int g=javaCharsetNames.IndexOf(a); if (g>(-1)){ return dotNetCharsetNames.GetString(g); } } return null; }
 /// <summary>
 /// The value is stored as given. LoadDefaults does not reset it.
 /// </summary>
 public void SetSessionTimeZone(string a) { sessionTimeZone=a; }
 /// <summary>
 /// Returns the current result entry, which may be null after SetResultCharset is given an unknown
 /// name.
 /// </summary>
 public CharsetSettings GetResultCharset() { CharsetSettings a=resultCharset; return a; }
 /// <summary>
 /// With no result charset it returns ISO-8859-1; otherwise it returns the encoding that the
 /// CharsetSettings entry produces. A null result charset therefore never reaches GetEncoding.
 /// </summary>
 public System.Text.Encoding GetResultEncoding() { System.Text.Encoding a = (resultCharset==null ? System.Text.Encoding.GetEncoding("iso-8859-1"):resultCharset.GetEncoding()); return a; }
 /// <summary>
 /// The client side falls back to UTF-8 instead of ISO-8859-1, so a null client charset and a null
 /// result charset decode bytes differently.
 /// </summary>
 public System.Text.Encoding GetClientEncoding() { System.Text.Encoding a = (clientCharset==null ? System.Text.Encoding.UTF8 : clientCharset.GetEncoding()); return a; }
    /// <summary>
    /// Same as a new instance: clears the capability flags, the messenger and all per-instance mappings.
    /// </summary>
    public void Reset() { LoadDefaults(); }

    /// <summary>
    /// The static list is shared by all instances and read under syncRoot. AddCharset is an
    /// instance method but appends to this static list; it is called only from LoadDefaults while
    /// the lock is held, which keeps the table from being filled twice.
    /// </summary>
    private static ObjectList<CharsetSettings> charsets=new ObjectList<CharsetSettings>(); private  void AddCharset(string a, string g, int l, int o){ CharsetSettings q=new CharsetSettings(); q.Initialize(a,g,l,o); charsets.Add(q); }
    /// <summary>
    /// Linear scan from index 0 under the shared lock; the first entry whose IsCharset accepts the
    /// name wins. It returns null when nothing matches. The method does not check for a null name
    /// itself and passes it straight to IsCharset.
    /// </summary>
    private CharsetSettings FindCharset(string a) { lock(syncRoot){ for (int g=0; g<charsets.GetCount(); g++) { CharsetSettings l = charsets.GetAt(g); if (l.IsCharset(a)) { return l; } } return null; }}

    /// <summary>
    /// Flat array of string pairs: each even index holds a name and the next index holds the zone
    /// it maps to. The first section maps Windows time zone display names, in both Standard and
    /// Daylight forms, to IANA zone ids. After a pair whose two strings start with '#', IANA
    /// aliases map to their target zones, and short abbreviations come last. Any code that walks
    /// this array must step by two to keep names and targets aligned.
    /// </summary>
    private static string[] timeZoneNames = new string[]
    {
        "AUS Central Daylight Time","Australia/Darwin",
        "AUS Central Standard Time","Australia/Darwin",
        "AUS Eastern Daylight Time","Australia/Sydney",
        "AUS Eastern Standard Time","Australia/Sydney",
        "Afghanistan Daylight Time","Asia/Kabul",
        "Afghanistan Standard Time","Asia/Kabul",
        "Alaskan Daylight Time","America/Anchorage",
        "Alaskan Standard Time","America/Anchorage",
        "Aleutian Daylight Time","America/Adak",
        "Aleutian Standard Time","America/Adak",
        "Altai Daylight Time","Asia/Barnaul",
        "Altai Standard Time","Asia/Barnaul",
        "Arab Daylight Time","Asia/Riyadh",
        "Arab Standard Time","Asia/Riyadh",
        "Arabian Daylight Time","Asia/Dubai",
        "Arabian Standard Time","Asia/Dubai",
        "Arabic Daylight Time","Asia/Baghdad",
        "Arabic Standard Time","Asia/Baghdad",
        "Argentina Daylight Time","America/Buenos_Aires",
        "Argentina Standard Time","America/Buenos_Aires",
        "Astrakhan Daylight Time","Europe/Astrakhan",
        "Astrakhan Standard Time","Europe/Astrakhan",
        "Atlantic Daylight Time","America/Halifax",
        "Atlantic Standard Time","America/Halifax",
        "Aus Central W. Daylight Time","Australia/Eucla",
        "Aus Central W. Standard Time","Australia/Eucla",
        "Azerbaijan Daylight Time","Asia/Baku",
        "Azerbaijan Standard Time","Asia/Baku",
        "Azores Daylight Time","Atlantic/Azores",
        "Azores Standard Time","Atlantic/Azores",
        "Bahia Daylight Time","America/Bahia",
        "Bahia Standard Time","America/Bahia",
        "Bangladesh Daylight Time","Asia/Dhaka",
        "Bangladesh Standard Time","Asia/Dhaka",
        "Belarus Daylight Time","Europe/Minsk",
        "Belarus Standard Time","Europe/Minsk",
        "Bougainville Daylight Time","Pacific/Bougainville",
        "Bougainville Standard Time","Pacific/Bougainville",
        "Canada Central Daylight Time","America/Regina",
        "Canada Central Standard Time","America/Regina",
        "Cape Verde Daylight Time","Atlantic/Cape_Verde",
        "Cape Verde Standard Time","Atlantic/Cape_Verde",
        "Caucasus Daylight Time","Asia/Yerevan",
        "Caucasus Standard Time","Asia/Yerevan",
        "Cen. Australia Daylight Time","Australia/Adelaide",
        "Cen. Australia Standard Time","Australia/Adelaide",
        "Central America Daylight Time","America/Guatemala",
        "Central America Standard Time","America/Guatemala",
        "Central Asia Daylight Time","Asia/Almaty",
        "Central Asia Standard Time","Asia/Almaty",
        "Central Brazilian Daylight Time","America/Cuiaba",
        "Central Brazilian Standard Time","America/Cuiaba",
        "Central Daylight Time","America/Chicago",
        "Central Daylight Time (Mexico)","America/Mexico_City",
        "Central Europe Daylight Time","Europe/Budapest",
        "Central Europe Standard Time","Europe/Budapest",
        "Central European Daylight Time","Europe/Warsaw",
        "Central European Standard Time","Europe/Warsaw",
        "Central Pacific Daylight Time","Pacific/Guadalcanal",
        "Central Pacific Standard Time","Pacific/Guadalcanal",
        "Central Standard Time","America/Chicago",
        "Central Standard Time (Mexico)","America/Mexico_City",
        "Chatham Islands Daylight Time","Pacific/Chatham",
        "Chatham Islands Standard Time","Pacific/Chatham",
        "China Daylight Time","Asia/Shanghai",
        "China Standard Time","Asia/Shanghai",
        "Cuba Daylight Time","America/Havana",
        "Cuba Standard Time","America/Havana",
        "Dateline Daylight Time","Etc/GMT+12",
        "Dateline Standard Time","Etc/GMT+12",
        "E. Africa Daylight Time","Africa/Nairobi",
        "E. Africa Standard Time","Africa/Nairobi",
        "E. Australia Daylight Time","Australia/Brisbane",
        "E. Australia Standard Time","Australia/Brisbane",
        "E. Europe Daylight Time","Europe/Chisinau",
        "E. Europe Standard Time","Europe/Chisinau",
        "E. South America Daylight Time","America/Sao_Paulo",
        "E. South America Standard Time","America/Sao_Paulo",
        "Easter Island Daylight Time","Pacific/Easter",
        "Easter Island Standard Time","Pacific/Easter",
        "Eastern Daylight Time","America/New_York",
        "Eastern Daylight Time (Mexico)","America/Cancun",
        "Eastern Standard Time","America/New_York",
        "Eastern Standard Time (Mexico)","America/Cancun",
        "Egypt Daylight Time","Africa/Cairo",
        "Egypt Standard Time","Africa/Cairo",
        "Ekaterinburg Daylight Time","Asia/Yekaterinburg",
        "Ekaterinburg Standard Time","Asia/Yekaterinburg",
        "FLE Daylight Time","Europe/Kiev",
        "FLE Standard Time","Europe/Kiev",
        "Fiji Daylight Time","Pacific/Fiji",
        "Fiji Standard Time","Pacific/Fiji",
        "GMT Daylight Time","Europe/London",
        "GMT Standard Time","Europe/London",
        "GTB Daylight Time","Europe/Bucharest",
        "GTB Standard Time","Europe/Bucharest",
        "Georgian Daylight Time","Asia/Tbilisi",
        "Georgian Standard Time","Asia/Tbilisi",
        "Greenland Daylight Time","America/Godthab",
        "Greenland Standard Time","America/Godthab",
        "Greenwich Daylight Time","Atlantic/Reykjavik",
        "Greenwich Standard Time","Atlantic/Reykjavik",
        "Haiti Daylight Time","America/Port-au-Prince",
        "Haiti Standard Time","America/Port-au-Prince",
        "Hawaiian Daylight Time","Pacific/Honolulu",
        "Hawaiian Standard Time","Pacific/Honolulu",
        "India Daylight Time","Asia/Calcutta",
        "India Standard Time","Asia/Calcutta",
        "Iran Daylight Time","Asia/Tehran",
        "Iran Standard Time","Asia/Tehran",
        "Israel Daylight Time","Asia/Jerusalem",
        "Israel Standard Time","Asia/Jerusalem",
        "Jordan Daylight Time","Asia/Amman",
        "Jordan Standard Time","Asia/Amman",
        "Kaliningrad Daylight Time","Europe/Kaliningrad",
        "Kaliningrad Standard Time","Europe/Kaliningrad",
        "Korea Daylight Time","Asia/Seoul",
        "Korea Standard Time","Asia/Seoul",
        "Libya Daylight Time","Africa/Tripoli",
        "Libya Standard Time","Africa/Tripoli",
        "Line Islands Daylight Time","Pacific/Kiritimati",
        "Line Islands Standard Time","Pacific/Kiritimati",
        "Lord Howe Daylight Time","Australia/Lord_Howe",
        "Lord Howe Standard Time","Australia/Lord_Howe",
        "Magadan Daylight Time","Asia/Magadan",
        "Magadan Standard Time","Asia/Magadan",
        "Marquesas Daylight Time","Pacific/Marquesas",
        "Marquesas Standard Time","Pacific/Marquesas",
        "Mauritius Daylight Time","Indian/Mauritius",
        "Mauritius Standard Time","Indian/Mauritius",
        "Middle East Daylight Time","Asia/Beirut",
        "Middle East Standard Time","Asia/Beirut",
        "Montevideo Daylight Time","America/Montevideo",
        "Montevideo Standard Time","America/Montevideo",
        "Morocco Daylight Time","Africa/Casablanca",
        "Morocco Standard Time","Africa/Casablanca",
        "Mountain Daylight Time","America/Denver",
        "Mountain Daylight Time (Mexico)","America/Chihuahua",
        "Mountain Standard Time","America/Denver",
        "Mountain Standard Time (Mexico)","America/Chihuahua",
        "Myanmar Daylight Time","Asia/Rangoon",
        "Myanmar Standard Time","Asia/Rangoon",
        "N. Central Asia Daylight Time","Asia/Novosibirsk",
        "N. Central Asia Standard Time","Asia/Novosibirsk",
        "Namibia Daylight Time","Africa/Windhoek",
        "Namibia Standard Time","Africa/Windhoek",
        "Nepal Daylight Time","Asia/Katmandu",
        "Nepal Standard Time","Asia/Katmandu",
        "New Zealand Daylight Time","Pacific/Auckland",
        "New Zealand Standard Time","Pacific/Auckland",
        "Newfoundland Daylight Time","America/St_Johns",
        "Newfoundland Standard Time","America/St_Johns",
        "Norfolk Daylight Time","Pacific/Norfolk",
        "Norfolk Standard Time","Pacific/Norfolk",
        "North Asia Daylight Time","Asia/Krasnoyarsk",
        "North Asia East Daylight Time","Asia/Irkutsk",
        "North Asia East Standard Time","Asia/Irkutsk",
        "North Asia Standard Time","Asia/Krasnoyarsk",
        "North Korea Daylight Time","Asia/Pyongyang",
        "North Korea Standard Time","Asia/Pyongyang",
        "Omsk Daylight Time","Asia/Omsk",
        "Omsk Standard Time","Asia/Omsk",
        "Pacific Daylight Time","America/Los_Angeles",
        "Pacific Daylight Time (Mexico)","America/Tijuana",
        "Pacific SA Daylight Time","America/Santiago",
        "Pacific SA Standard Time","America/Santiago",
        "Pacific Standard Time","America/Los_Angeles",
        "Pacific Standard Time (Mexico)","America/Tijuana",
        "Pakistan Daylight Time","Asia/Karachi",
        "Pakistan Standard Time","Asia/Karachi",
        "Paraguay Daylight Time","America/Asuncion",
        "Paraguay Standard Time","America/Asuncion",
        "Romance Daylight Time","Europe/Paris",
        "Romance Standard Time","Europe/Paris",
        "Russia Time Zone 10","Asia/Srednekolymsk",
        "Russia Time Zone 11","Asia/Kamchatka",
        "Russia Time Zone 3","Europe/Samara",
        "Russian Daylight Time","Europe/Moscow",
        "Russian Standard Time","Europe/Moscow",
        "SA Eastern Daylight Time","America/Cayenne",
        "SA Eastern Standard Time","America/Cayenne",
        "SA Pacific Daylight Time","America/Bogota",
        "SA Pacific Standard Time","America/Bogota",
        "SA Western Daylight Time","America/La_Paz",
        "SA Western Standard Time","America/La_Paz",
        "SE Asia Daylight Time","Asia/Bangkok",
        "SE Asia Standard Time","Asia/Bangkok",
        "Saint Pierre Daylight Time","America/Miquelon",
        "Saint Pierre Standard Time","America/Miquelon",
        "Sakhalin Daylight Time","Asia/Sakhalin",
        "Sakhalin Standard Time","Asia/Sakhalin",
        "Samoa Daylight Time","Pacific/Apia",
        "Samoa Standard Time","Pacific/Apia",
        "Singapore Daylight Time","Asia/Singapore",
        "Singapore Standard Time","Asia/Singapore",
        "South Africa Daylight Time","Africa/Johannesburg",
        "South Africa Standard Time","Africa/Johannesburg",
        "Sri Lanka Daylight Time","Asia/Colombo",
        "Sri Lanka Standard Time","Asia/Colombo",
        "Syria Daylight Time","Asia/Damascus",
        "Syria Standard Time","Asia/Damascus",
        "Taipei Daylight Time","Asia/Taipei",
        "Taipei Standard Time","Asia/Taipei",
        "Tasmania Daylight Time","Australia/Hobart",
        "Tasmania Standard Time","Australia/Hobart",
        "Tocantins Daylight Time","America/Araguaina",
        "Tocantins Standard Time","America/Araguaina",
        "Tokyo Daylight Time","Asia/Tokyo",
        "Tokyo Standard Time","Asia/Tokyo",
        "Tomsk Daylight Time","Asia/Tomsk",
        "Tomsk Standard Time","Asia/Tomsk",
        "Tonga Daylight Time","Pacific/Tongatapu",
        "Tonga Standard Time","Pacific/Tongatapu",
        "Transbaikal Daylight Time","Asia/Chita",
        "Transbaikal Standard Time","Asia/Chita",
        "Turkey Daylight Time","Europe/Istanbul",
        "Turkey Standard Time","Europe/Istanbul",
        "Turks And Caicos Daylight Time","America/Grand_Turk",
        "Turks And Caicos Standard Time","America/Grand_Turk",
        "US Eastern Daylight Time","America/Indianapolis",
        "US Eastern Standard Time","America/Indianapolis",
        "US Mountain Daylight Time","America/Phoenix",
        "US Mountain Standard Time","America/Phoenix",
        "UTC","Etc/GMT",
        "UTC+12","Etc/GMT-12",
        "UTC-02","Etc/GMT+2",
        "UTC-08","Etc/GMT+8",
        "UTC-09","Etc/GMT+9",
        "UTC-11","Etc/GMT+11",
        "Ulaanbaatar Daylight Time","Asia/Ulaanbaatar",
        "Ulaanbaatar Standard Time","Asia/Ulaanbaatar",
        "Venezuela Daylight Time","America/Caracas",
        "Venezuela Standard Time","America/Caracas",
        "Vladivostok Daylight Time","Asia/Vladivostok",
        "Vladivostok Standard Time","Asia/Vladivostok",
        "W. Australia Daylight Time","Australia/Perth",
        "W. Australia Standard Time","Australia/Perth",
        "W. Central Africa Daylight Time","Africa/Lagos",
        "W. Central Africa Standard Time","Africa/Lagos",
        "W. Europe Daylight Time","Europe/Berlin",
        "W. Europe Standard Time","Europe/Berlin",
        "W. Mongolia Daylight Time","Asia/Hovd",
        "W. Mongolia Standard Time","Asia/Hovd",
        "West Asia Daylight Time","Asia/Tashkent",
        "West Asia Standard Time","Asia/Tashkent",
        "West Bank Daylight Time","Asia/Hebron",
        "West Bank Standard Time","Asia/Hebron",
        "West Pacific Daylight Time","Pacific/Port_Moresby",
        "West Pacific Standard Time","Pacific/Port_Moresby",
        "Yakutsk Daylight Time","Asia/Yakutsk",
        "Yakutsk Standard Time","Asia/Yakutsk",
        "#Linked Time Zones alias","#Mon Apr 24 23:22:45 WEST 2017",
        "Africa/Addis_Ababa","Africa/Nairobi",
        "Africa/Asmara","Africa/Nairobi",
        "Africa/Asmera","Africa/Nairobi",
        "Africa/Bamako","Africa/Abidjan",
        "Africa/Bangui","Africa/Lagos",
        "Africa/Banjul","Africa/Abidjan",
        "Africa/Blantyre","Africa/Maputo",
        "Africa/Brazzaville","Africa/Lagos",
        "Africa/Bujumbura","Africa/Maputo",
        "Africa/Conakry","Africa/Abidjan",
        "Africa/Dakar","Africa/Abidjan",
        "Africa/Dar_es_Salaam","Africa/Nairobi",
        "Africa/Djibouti","Africa/Nairobi",
        "Africa/Douala","Africa/Lagos",
        "Africa/Freetown","Africa/Abidjan",
        "Africa/Gaborone","Africa/Maputo",
        "Africa/Harare","Africa/Maputo",
        "Africa/Juba","Africa/Khartoum",
        "Africa/Kampala","Africa/Nairobi",
        "Africa/Kigali","Africa/Maputo",
        "Africa/Kinshasa","Africa/Lagos",
        "Africa/Libreville","Africa/Lagos",
        "Africa/Lome","Africa/Abidjan",
        "Africa/Luanda","Africa/Lagos",
        "Africa/Lubumbashi","Africa/Maputo",
        "Africa/Lusaka","Africa/Maputo",
        "Africa/Malabo","Africa/Lagos",
        "Africa/Maseru","Africa/Johannesburg",
        "Africa/Mbabane","Africa/Johannesburg",
        "Africa/Mogadishu","Africa/Nairobi",
        "Africa/Niamey","Africa/Lagos",
        "Africa/Nouakchott","Africa/Abidjan",
        "Africa/Ouagadougou","Africa/Abidjan",
        "Africa/Porto-Novo","Africa/Lagos",
        "Africa/Sao_Tome","Africa/Abidjan",
        "Africa/Timbuktu","Africa/Abidjan",
        "America/Anguilla","America/Port_of_Spain",
        "America/Antigua","America/Port_of_Spain",
        "America/Argentina/ComodRivadavia","America/Argentina/Catamarca",
        "America/Aruba","America/Curacao",
        "America/Atka","America/Adak",
        "America/Buenos_Aires","America/Argentina/Buenos_Aires",
        "America/Catamarca","America/Argentina/Catamarca",
        "America/Cayman","America/Panama",
        "America/Coral_Harbour","America/Atikokan",
        "America/Cordoba","America/Argentina/Cordoba",
        "America/Dominica","America/Port_of_Spain",
        "America/Ensenada","America/Tijuana",
        "America/Fort_Wayne","America/Indiana/Indianapolis",
        "America/Grenada","America/Port_of_Spain",
        "America/Guadeloupe","America/Port_of_Spain",
        "America/Indianapolis","America/Indiana/Indianapolis",
        "America/Jujuy","America/Argentina/Jujuy",
        "America/Knox_IN","America/Indiana/Knox",
        "America/Kralendijk","America/Curacao",
        "America/Louisville","America/Kentucky/Louisville",
        "America/Lower_Princes","America/Curacao",
        "America/Marigot","America/Port_of_Spain",
        "America/Mendoza","America/Argentina/Mendoza",
        "America/Montreal","America/Toronto",
        "America/Montserrat","America/Port_of_Spain",
        "America/Porto_Acre","America/Rio_Branco",
        "America/Rosario","America/Argentina/Cordoba",
        "America/Santa_Isabel","America/Tijuana",
        "America/Shiprock","America/Denver",
        "America/St_Barthelemy","America/Port_of_Spain",
        "America/St_Kitts","America/Port_of_Spain",
        "America/St_Lucia","America/Port_of_Spain",
        "America/St_Thomas","America/Port_of_Spain",
        "America/St_Vincent","America/Port_of_Spain",
        "America/Tortola","America/Port_of_Spain",
        "America/Virgin","America/Port_of_Spain",
        "Antarctica/McMurdo","Pacific/Auckland",
        "Antarctica/South_Pole","Pacific/Auckland",
        "Arctic/Longyearbyen","Europe/Oslo",
        "Asia/Aden","Asia/Riyadh",
        "Asia/Ashkhabad","Asia/Ashgabat",
        "Asia/Bahrain","Asia/Qatar",
        "Asia/Calcutta","Asia/Kolkata",
        "Asia/Chongqing","Asia/Shanghai",
        "Asia/Chungking","Asia/Shanghai",
        "Asia/Dacca","Asia/Dhaka",
        "Asia/Harbin","Asia/Shanghai",
        "Asia/Istanbul","Europe/Istanbul",
        "Asia/Kashgar","Asia/Urumqi",
        "Asia/Katmandu","Asia/Kathmandu",
        "Asia/Kuwait","Asia/Riyadh",
        "Asia/Macao","Asia/Macau",
        "Asia/Muscat","Asia/Dubai",
        "Asia/Phnom_Penh","Asia/Bangkok",
        "Asia/Rangoon","Asia/Yangon",
        "Asia/Saigon","Asia/Ho_Chi_Minh",
        "Asia/Tel_Aviv","Asia/Jerusalem",
        "Asia/Thimbu","Asia/Thimphu",
        "Asia/Ujung_Pandang","Asia/Makassar",
        "Asia/Ulan_Bator","Asia/Ulaanbaatar",
        "Asia/Vientiane","Asia/Bangkok",
        "Atlantic/Faeroe","Atlantic/Faroe",
        "Atlantic/Jan_Mayen","Europe/Oslo",
        "Atlantic/St_Helena","Africa/Abidjan",
        "Australia/ACT","Australia/Sydney",
        "Australia/Canberra","Australia/Sydney",
        "Australia/LHI","Australia/Lord_Howe",
        "Australia/NSW","Australia/Sydney",
        "Australia/North","Australia/Darwin",
        "Australia/Queensland","Australia/Brisbane",
        "Australia/South","Australia/Adelaide",
        "Australia/Tasmania","Australia/Hobart",
        "Australia/Victoria","Australia/Melbourne",
        "Australia/West","Australia/Perth",
        "Australia/Yancowinna","Australia/Broken_Hill",
        "Brazil/Acre","America/Rio_Branco",
        "Brazil/DeNoronha","America/Noronha",
        "Brazil/East","America/Sao_Paulo",
        "Brazil/West","America/Manaus",
        "Canada/Atlantic","America/Halifax",
        "Canada/Central","America/Winnipeg",
        "Canada/East-Saskatchewan","America/Regina",
        "Canada/Eastern","America/Toronto",
        "Canada/Mountain","America/Edmonton",
        "Canada/Newfoundland","America/St_Johns",
        "Canada/Pacific","America/Vancouver",
        "Canada/Saskatchewan","America/Regina",
        "Canada/Yukon","America/Whitehorse",
        "Chile/Continental","America/Santiago",
        "Chile/EasterIsland","Pacific/Easter",
        "Cuba","America/Havana",
        "Egypt","Africa/Cairo",
        "Eire","Europe/Dublin",
        "Europe/Belfast","Europe/London",
        "Europe/Bratislava","Europe/Prague",
        "Europe/Busingen","Europe/Zurich",
        "Europe/Guernsey","Europe/London",
        "Europe/Isle_of_Man","Europe/London",
        "Europe/Jersey","Europe/London",
        "Europe/Ljubljana","Europe/Belgrade",
        "Europe/Mariehamn","Europe/Helsinki",
        "Europe/Nicosia","Asia/Nicosia",
        "Europe/Podgorica","Europe/Belgrade",
        "Europe/San_Marino","Europe/Rome",
        "Europe/Sarajevo","Europe/Belgrade",
        "Europe/Skopje","Europe/Belgrade",
        "Europe/Tiraspol","Europe/Chisinau",
        "Europe/Vaduz","Europe/Zurich",
        "Europe/Vatican","Europe/Rome",
        "Europe/Zagreb","Europe/Belgrade",
        "GB","Europe/London",
        "GB-Eire","Europe/London",
        "GMT+0","Etc/GMT",
        "GMT-0","Etc/GMT",
        "GMT0","Etc/GMT",
        "Greenwich","Etc/GMT",
        "Hongkong","Asia/Hong_Kong",
        "Iceland","Atlantic/Reykjavik",
        "Indian/Antananarivo","Africa/Nairobi",
        "Indian/Comoro","Africa/Nairobi",
        "Indian/Mayotte","Africa/Nairobi",
        "Iran","Asia/Tehran",
        "Israel","Asia/Jerusalem",
        "Jamaica","America/Jamaica",
        "Japan","Asia/Tokyo",
        "Kwajalein","Pacific/Kwajalein",
        "Libya","Africa/Tripoli",
        "Mexico/BajaNorte","America/Tijuana",
        "Mexico/BajaSur","America/Mazatlan",
        "Mexico/General","America/Mexico_City",
        "NZ","Pacific/Auckland",
        "NZ-CHAT","Pacific/Chatham",
        "Navajo","America/Denver",
        "PRC","Asia/Shanghai",
        "Pacific/Johnston","Pacific/Honolulu",
        "Pacific/Midway","Pacific/Pago_Pago",
        "Pacific/Ponape","Pacific/Pohnpei",
        "Pacific/Saipan","Pacific/Guam",
        "Pacific/Samoa","Pacific/Pago_Pago",
        "Pacific/Truk","Pacific/Chuuk",
        "Pacific/Yap","Pacific/Chuuk",
        "Poland","Europe/Warsaw",
        "Portugal","Europe/Lisbon",
        "ROC","Asia/Taipei",
        "ROK","Asia/Seoul",
        "Singapore","Asia/Singapore",
        "Turkey","Europe/Istanbul",
        "UCT","Etc/UCT",
        "US/Alaska","America/Anchorage",
        "US/Aleutian","America/Adak",
        "US/Arizona","America/Phoenix",
        "US/Central","America/Chicago",
        "US/East-Indiana","America/Indiana/Indianapolis",
        "US/Eastern","America/New_York",
        "US/Hawaii","Pacific/Honolulu",
        "US/Indiana-Starke","America/Indiana/Knox",
        "US/Michigan","America/Detroit",
        "US/Mountain","America/Denver",
        "US/Pacific","America/Los_Angeles",
        "US/Pacific-New","America/Los_Angeles",
        "US/Samoa","Pacific/Pago_Pago",
        "Universal","Etc/UTC",
        "W-SU","Europe/Moscow",
        "Zulu","Etc/UTC",
        "AWST","Australia/Perth",
        "BST","Europe/London",
        "CAT","Africa/Maputo",
        "ChST","Pacific/Guam",
        "HDT","America/Adak",
        "HKT","Asia/Hong_Kong",
        "IDT","Asia/Jerusalem",
        "JST","Asia/Tokyo",
        "NDT","America/St_Johns",
        "NST","America/St_Johns",
        "NZDT","Pacific/Auckland",
        "NZST","Pacific/Auckland",
        "PKT","Asia/Karachi",
        "SAST","Africa/Johannesburg",
        "SST","Pacific/Pago_Pago",
        "WAST","Africa/Windhoek",
        "WIT","Asia/Jayapura",
        "WITA","Asia/Makassar",
    };
    /// <summary>
    /// Shared lock for the static charsets list. Static field initializers all run before any
    /// instance constructor, so this object exists by the time LoadDefaults or FindCharset locks on
    /// it, even though it is declared after the list.
    /// </summary>
    private static object syncRoot=new object();

	}
}
