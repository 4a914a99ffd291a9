// Stand-in for the RSS, Atom and OData client components (nsoftware.IPWorksSSL), as far as
// 001_DP2010 calls them. This file: what the three share - the proxy and firewall settings,
// Config("Name=Value") settings, the runtime key (only stored), and the fetch of a document
// over HTTP(S), from a file: URL or from a local path.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Text;

namespace nsoftware.IPWorksSSL
{
    /// <summary>Proxy settings: a server (with optional user) or the system's detected proxy.</summary>
    public class Proxy
    {
        public bool AutoDetect { get; set; }
        public string Server { get; set; } = "";
        public int Port { get; set; }
        public string User { get; set; } = "";
        public string Password { get; set; } = "";
    }

    /// <summary>Firewall settings; only AutoDetect is set by the add-in, and it is kept as given.</summary>
    public class Firewall
    {
        public bool AutoDetect { get; set; }
    }

    /// <summary>What the three components share: settings and the fetch of one document.</summary>
    public abstract class Transport : Component
    {
        readonly Dictionary<string, string> _config = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        protected Transport() { }
        protected Transport(IContainer container) { container?.Add(this); }

        public string About { get; set; } = "";
        /// <summary>The runtime key the caller passes; it is stored as given and checked by nothing here.</summary>
        public string RuntimeLicense { get; set; } = "";
        /// <summary>Seconds a request may take; 0 waits without limit.</summary>
        public int Timeout { get; set; } = 60;
        public Proxy Proxy { get; } = new Proxy();
        public Firewall Firewall { get; } = new Firewall();
        public string User { get; set; } = "";
        public string Password { get; set; } = "";

        /// <summary>"Name=Value" sets a setting (UserAgent, Encoding); "Name" returns its value.</summary>
        public string Config(string configurationString)
        {
            int eq = configurationString.IndexOf('=');
            if (eq < 0)
                return _config.TryGetValue(configurationString.Trim(), out var v) ? v : "";
            _config[configurationString.Substring(0, eq).Trim()] = configurationString.Substring(eq + 1);
            return "";
        }

        protected string ConfigValue(string name) => _config.TryGetValue(name, out var v) ? v : null;

        protected virtual void Authorize(HttpWebRequest request) { }

        /// <summary>Reads the document at url: http(s) and file: URLs, or a local path.</summary>
        protected string Fetch(string url, string accept)
        {
            if (string.IsNullOrEmpty(url)) throw new ArgumentException("No URL was given.");
            Encoding encoding = ConfigValue("Encoding") is string name && name != "" ? Encoding.GetEncoding(name) : null;
            if (!Uri.TryCreate(url, UriKind.Absolute, out Uri uri) || uri.IsFile)
            {
                string path = uri != null && uri.IsFile ? uri.LocalPath : url;
                return encoding == null ? File.ReadAllText(path) : File.ReadAllText(path, encoding);
            }
            var request = (HttpWebRequest)WebRequest.Create(uri);
            request.Timeout = Timeout > 0 ? Timeout * 1000 : System.Threading.Timeout.Infinite;
            request.Accept = accept;
            request.UserAgent = ConfigValue("UserAgent");
            request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
            if (!string.IsNullOrEmpty(Proxy.Server))
            {
                var proxy = new WebProxy(Proxy.Server, Proxy.Port);
                if (!string.IsNullOrEmpty(Proxy.User)) proxy.Credentials = new NetworkCredential(Proxy.User, Proxy.Password);
                request.Proxy = proxy;
            }
            else if (Proxy.AutoDetect)
                request.Proxy = WebRequest.GetSystemWebProxy();
            else
                request.Proxy = null;
            Authorize(request);
            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                using (var stream = response.GetResponseStream())
                {
                    if (encoding == null && !string.IsNullOrEmpty(response.CharacterSet))
                        try { encoding = Encoding.GetEncoding(response.CharacterSet); } catch (ArgumentException) { }
                    using (var reader = encoding == null ? new StreamReader(stream, true) : new StreamReader(stream, encoding))
                        return reader.ReadToEnd();
                }
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse failed)
            {
                throw new WebException("HTTP " + (int)failed.StatusCode + " " + failed.StatusDescription + " from " + url, ex, ex.Status, ex.Response);
            }
        }
    }
}
