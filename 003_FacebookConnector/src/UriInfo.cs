/*
 * Parses a URI string once into a System.Uri and exposes its host, paths, port and scheme through
 * getter methods.
 */
using System;

namespace FacebookConnector {
    internal class UriInfo {
        private Uri uri;
        public UriInfo(String uriString) {
            // A null string throws ArgumentNullException, and a relative or malformed string
            // throws UriFormatException.
            uri = new Uri(uriString);
        }
        public String GetHost() {
            string host = uri.Host;
            return host;
        }
        public String GetAbsolutePath() {
            String absolutePath = uri.AbsolutePath;
            return absolutePath;
        }
        public String GetLocalPath() {
            // Unlike AbsolutePath, LocalPath is unescaped, so %20 becomes a space.
            String localPath = uri.LocalPath;
            return localPath;
        }
        public int GetPort() {
            // If the string names no port, this is the scheme's default port, for example 443 for
            // https.
            int port = uri.Port;
            return port;
        }
        public String GetScheme() {
            String scheme = uri.Scheme;
            return scheme;
        }
        public bool IsDefaultPort() {
            bool isDefaultPort = uri.IsDefaultPort;
            return isDefaultPort;
        }
    }
}
