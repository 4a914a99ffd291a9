namespace RssDataProvider
{
    using System;

    /// <summary>
    /// The base of the feed procedures (ListTables, ListColumns, GetFeed, TestConnection,
    /// CreateSchema): it takes the run's context and the connection's settings, and knows where
    /// the channel and its items stand in an RSS or an Atom document.
    /// </summary>
    internal class ProcedureBase
    {
        /// <summary>The name of the item column that is the table's key.</summary>
        protected internal const string TitleColumn = "title";

        /// <summary>The context the procedure runs in; rows are pushed through it.</summary>
        protected internal ConfigSource Ops;

        /// <summary>The inputs handed to the XML operations the procedure runs.</summary>
        protected internal ConfigReader m_cOps;

        /// <summary>The connection's settings (the connection string's properties).</summary>
        protected internal ConfigReader Connection;

        /// <summary>The path of the channel element, with a trailing '/': /rss/channel/ or /feed/.</summary>
        protected internal string ChannelPath = "/rss/channel/";

        /// <summary>The name of the item element below the channel: item or entry.</summary>
        protected internal string ItemPath = "item";

        protected internal void InitArgs(ConfigSource p0)
        {
            this.Ops = p0;
            this.m_cOps = new ConfigReader(p0.GetSettings());
            this.Connection = p0.GetObject("_connection") as ConfigReader ?? new ConfigReader();
            if (StringUtil2.IsNullOrEmpty(this.m_cOps.Get("uri")))
            {
                this.m_cOps.Push("uri", this.Connection.GetConnectionProperty("URI"));
            }
        }

        /// <summary>
        /// Hands the connection's transfer settings to the XML operations and sets the channel
        /// and item paths from the Format setting (ATOM, otherwise RSS).
        /// </summary>
        protected internal void Setup()
        {
            Copy("user", "User");
            Copy("password", "Password");
            Copy("authscheme", "AuthScheme");
            Copy("kerberostoken", "AuthToken");
            Copy("timeout", "Timeout");
            Copy("filelocation", "Location");
            Copy("logfile", "Logfile");
            Copy("verbosity", "Verbosity");
            Copy("proxy_server", "ProxyServer");
            Copy("proxy_port", "ProxyPort");
            Copy("proxy_user", "ProxyUser");
            Copy("proxy_password", "ProxyPassword");
            Copy("proxy_authscheme", "ProxyAuthScheme");
            Copy("proxy_auto", "ProxyAutoDetect");
            Copy("proxy_ssltype", "ProxySSLType");
            Copy("firewall_server", "FirewallServer");
            Copy("firewall_port", "FirewallPort");
            Copy("firewall_user", "FirewallUser");
            Copy("firewall_password", "FirewallPassword");
            Copy("firewall_type", "FirewallType");
            Copy("sslservercert", "SSLServerCert");
            // Other holds name=value pairs, one a line or separated by ';' (UserAgent=...).
            foreach (string pair in StringUtil2.Split(this.Connection.GetConnectionProperty("Other"), true, "\n"))
            {
                foreach (string option in StringUtil2.Split(pair, true, ";"))
                {
                    int eq = option.IndexOf('=');
                    if (eq > 0 && StringUtil2.IsNullOrEmpty(this.m_cOps.Get(option.Substring(0, eq).Trim())))
                    {
                        this.m_cOps.Push(option.Substring(0, eq).Trim(), option.Substring(eq + 1).Trim());
                    }
                }
            }
            if (StringUtil2.EqualsIgnoreCase(this.Connection.GetConnectionProperty("Format"), "ATOM"))
            {
                ChannelPath = "/feed/";
                ItemPath = "entry";
            }
            else
            {
                ChannelPath = "/rss/channel/";
                ItemPath = "item";
            }
        }

        private void Copy(string input, string property)
        {
            string value = this.Connection.GetConnectionProperty(property);
            if (StringUtil2.IsNullOrEmpty(this.m_cOps.Get(input)) && !StringUtil2.IsNullOrEmpty(value))
            {
                this.m_cOps.Push(input, value);
            }
        }
    }
}
