/*
 * Static lookup paths into a Twitter JSON error body, plus the error codes grouped as unavailable,
 * shared by error handling in the connector.
 */
using System;

namespace Twitter.Connector
{
    #pragma warning disable 109

    internal class ErrorPaths
    {
        /// <summary>
        /// Private, so the class is never instantiated and only its static arrays are used.
        /// </summary>
        private ErrorPaths()
        {
        }

        /*
         * SCHEMA: 
         * "errors": [
    {
      "message": "Rate limit exceeded",
      "code": 88
    }
  ]
}
         */
        public static String[] ErrorMessagePaths = new String[] { "/json/errors/[1]/message" };
        public static String[] ErrorCodePaths = new String[] { "/json/errors/[1]/code" };
        public static String[] DuplicateErrorCodePaths= new String[] { "/json/errors/[1]/code", "/json/errors/[1]/code" };
        /// <summary>
        /// Compared as strings. "88" matches the code shown in the schema sample above.
        /// </summary>
        public static String[] UnavailableCodes = new String[] { "88", "SERVICE_UNAVAILABLE" };


    }
    #pragma warning restore 109
}
