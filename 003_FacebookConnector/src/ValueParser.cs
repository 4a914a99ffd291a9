/*
 * Parses strings into int, long and bool. Null becomes 0 or false, surrounding whitespace is
 * trimmed, and text that cannot be parsed raises a DateException whose message includes the
 * original value.
 */
using FacebookConnector;
using System;
using System.Data.SqlTypes;

namespace FacebookConnector
{
    internal class ValueParser
    {
        public static int ParseInt(string value)
        {
            int result;
         // Only null maps to 0; an empty or blank string is trimmed to "" and then fails
         // int.Parse, so it surfaces as a DateException.
         if (null==value)
         {
         result=0;
         }
         else{
             // Every parse failure, overflow included (such as "2147483648"), is caught and
             // rethrown as a DateException, so callers see one exception type.
             try
               {
                result= int.Parse(value.Trim()); ;
               }
             catch (Exception)
                {
            	 throw new DateException("mirorel:StrFormat", "Error parsing integer value [" + value + "]");
                 }
         }

            return result;
        }
       
    
        /// <summary>
        /// Same rules as ParseInt over the long range; "5000000000" parses here but throws in
        /// ParseInt.
        /// </summary>
        public static long ParseLong(string value)
        {
            long result;
         if (null==value)
         {
         result=0;
         }
         else{
             try
               {
                result= long.Parse(value.Trim()); ;
               }
             catch (Exception)
                {
            	 throw new DateException("mirorel:StrFormat", "Error parsing long value [" + value + "]");
                 }
         }

            return result;
        }

        public static bool ParseBool(string value)
        {
            bool result;
            // Unlike the numeric parsers, an empty string also gives false, but "   " passes this
            // test, trims to "" and throws below.
            if (value == null || value.Length == 0)
            {
                result = false;
            }
            else
            {
                value = value.Trim();
                // Words are compared in lower case after trimming, so " TRUE " gives true and "No"
                // gives false; any other digit, such as "2", throws.
                if (value.Equals("1") || value.ToLower().Equals("yes") || value.ToLower().Equals("true"))
                {
                    result = true;
            }
                else if (value.Equals("0") || value.ToLower().Equals("no") || value.ToLower().Equals("false"))
                {
                    result = false;
                }
                else
                {
                    throw new DateException("mirorel:StrFormat", "Error parsing boolean value [" + value + "]");
                }
            }
            return result;
        }
            
    }

}
