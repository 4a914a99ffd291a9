/*
 * Looks up text settings by code for one profile. A shared static table maps an upper-cased
 * profile name to an inner map of upper-cased codes; ForProfile binds a new instance to one inner
 * map, and every lookup method reads only that bound map.
 */
using System;
using System.Windows.Forms;

namespace FacebookConnector
{
    internal partial class FacebookTables
    {
        static private ConnectionDictionary<String, ConnectionDictionary<String, String>> messageMaps;

        private ConnectionDictionary<String, String> map;



        /// <summary>
        /// Returns null for a null or empty code, when no map is bound, or when the upper-cased
        /// code is absent; "abc" is looked up as "ABC".
        /// </summary>
        public String GetSetting(String erCode)
        {
            String msg = null;
            
            if (!String.IsNullOrEmpty(erCode))
            {
                String key = erCode.ToUpper();
                if (map != null && map.ContainsKey(key))
                {
                    msg = map.t(key);
                }
            }
            
            return msg;
        }
        
        public bool HasSetting(String erCode)
        {
            return GetSetting(erCode) != null;
        }
        
        public String[] GetSettingNames()
        {
		    // The array is sized from y() and filled in enumeration order while Fu() returns true.
		    KeyEnumerator enumer = map.i();
		    String[] arr = new String[map.y()];
		    int i = 0;
		    
		    while (enumer.Fu())
		    {
                arr[i++] = (String)enumer.Fm();
            }
		    
		    return arr;
        }
        
        public static FacebookTables ForFacebook() {
            return ForProfile("Facebook");
        }

        /// <summary>
        /// An unknown profile leaves map null, so GetSetting returns null for every code; source
        /// must be non-null because ToUpper is called on it.
        /// </summary>
        public static FacebookTables ForProfile(String source)
        {
            String key = source.ToUpper();
            FacebookTables mm = new FacebookTables();
		    
            if (FacebookTables.messageMaps.ContainsKey(key))
            {
                mm.map = FacebookTables.messageMaps.t(key);
            }
            
            return mm;
        }
    }

}
