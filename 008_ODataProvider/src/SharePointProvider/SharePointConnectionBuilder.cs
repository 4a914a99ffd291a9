/*
 * Turns the keyed values of a ListQueryStatement into connection settings for a SharePoint list
 * request and pushes them into one of five connection types, then logs what those connections
 * report back. Each Write method follows the same order: site URL with optional subsite, timeout,
 * user and password, optional key=value strings, an authentication code, online-edition flags,
 * cookies, firewall and proxy blocks, and last the raw internalconfig entries. The Log methods run
 * after a request, read values back from the same connection object and append them to the file
 * named by the logfile key, and the Failure wrappers add the exception text. The file also holds
 * date and URI helpers, a list-template name/id table built on first use, and static markup and
 * format strings.
 */
using System;

namespace SharePointProvider {

    /// <summary>
    /// Every member is static, so nothing is kept per instance; listTemplateMap is the only field
    /// this class assigns after its static initialization.
    /// </summary>
    internal sealed class SharePointConnectionBuilder {
        /// <summary>
        /// Fills a ConfigWriter. The statement's values alone decide which branches run; earlier
        /// writes do not. Order still matters in one place: the online-edition block calls D(7)
        /// after the authscheme chain has already called D with its own code.
        /// </summary>
        public static void WriteConnectionSettings(ListQueryStatement statement, ConfigWriter connection){
            // AppendSubsite joins the siteurl value with the value under the _subsite key, so a
            // subsite moves the whole connection to the deeper URL.
            connection.Do(AppendSubsite(statement.BQ("siteurl"), statement.BQ(SharePointConnectionBuilder.SubsiteColumn)));
            connection.Dm((int)BoolParser.a(statement.BQ("timeout")));
            connection.Dr(statement.BQ("user"));
            connection.h(statement.BQ("password"));
            
            // Each optional key below is written only when the kn check on its value returns
            // false; a key that fails the check adds no setting at all, not even an empty one.
            string ssoDomain = statement.BQ("ssodomain");
            if(!CamlHelpers.kn(ssoDomain)){
                connection.Df("SSODomain=" + ssoDomain);
            }
            
            // The verbosity value goes through CamlHelpers.b with 0 as its second argument and
            // then through MapVerbosityToLogLevel; for example verbosity 3 becomes "LogLevel=2".
            int verbosity = CamlHelpers.b(statement.BQ("verbosity"),0);
            // The empty catch drops any exception from writing LogLevel, so the remaining settings
            // are still written.
            try{
                connection.Df("LogLevel=" + MapVerbosityToLogLevel(verbosity));
            }catch(System.Exception){}
            string recordToFile = statement.BQ("recordtofile");
            if(!CamlHelpers.kn(recordToFile)){
                // The value is placed between double quotes exactly as read, so a path containing
                // spaces stays one setting value.
                connection.Df("RecordToFile=\"" + recordToFile + "\"");
            }
            // These two settings are written on every call, whatever the statement holds.
            connection.Df("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
            connection.Df("SSLIncludeCertChain=True");
            
            // The scheme is lowered before matching, so "NTLM" and "ntlm" both reach D(4). When kn
            // passes on the value the code falls back to "none", which gives D(3). A value that
            // matches none of the seven names, such as "kerberos", calls nothing.
            string authScheme = !CamlHelpers.kn(statement.BQ("authscheme")) ? statement.BQ("authscheme").ToLower() : "none";
            if(authScheme.Equals("basic")){
                connection.D(0);
            }else if(authScheme.Equals("digest")){
                connection.D(1);
            }else if(authScheme.Equals("proprietary")){
                connection.D(2);
            }else if(authScheme.Equals("none")){
                connection.D(3);
            }else if(authScheme.Equals("ntlm")){
                connection.D(4);
            }else if(authScheme.Equals("negotiate")){
                // Only the negotiate branch adds the NTLM fallback string next to its code.
                connection.D(5);
                connection.Df("AllowNTLMFallback=True");
            }else if(authScheme.Equals("forms")){
                connection.Df("FormBasedAuth=True");
            }
            String token = statement.BQ("accesstoken");
            if(!CamlHelpers.kn(token)){
                // The token is appended to "Authorization=" verbatim, with no quoting, unlike
                // RecordToFile and KerberosSPN.
                connection.Df("Authorization=" + token);
            }
            
            String kerberosToken = statement.BQ("kerberostoken");
            if(!CamlHelpers.kn(kerberosToken)){
                connection.Df("KerberosToken=" + kerberosToken);
            }
            
            // Kerberos Service Principal Name
            string kerberosSPN = statement.BQ("kerberosspn");
            if(!CamlHelpers.kn(kerberosSPN)){
                connection.Df("KerberosSPN=\"" + kerberosSPN + "\"");
            }
            
            //SharePoint Online Settings
            string spOnline = statement.BQ("edition");
            // Equals runs without lowering the value first, so only the exact lowercase spellings
            // "sharepointonline" and "online" enter this block.
            if(!CamlHelpers.kn(spOnline) && (spOnline.Equals("sharepointonline") || spOnline.Equals("online"))){
                // CamlHelpers.W gets false as its second argument. When the result is true, both
                // SSO strings are written before the D(7) call below.
                bool useSSO = CamlHelpers.W(statement.BQ("usesso"), false);
                if(useSSO){
                    connection.Df("SPOnlineSSO=true");
                    connection.Df("FollowRedirects=1");
                }
                // Runs for either online spelling, with or without SSO, and always after the
                // authscheme chain has made its own call to D.
                connection.D(7);
            }
            string cookies = statement.BQ("cookies");
            if(!CamlHelpers.kn(cookies)){
                // A cookies value of "*" is replaced by BuildSecurityCookies on the siteurl value
                // alone, without the subsite. If kn passes on siteurl, the setting becomes
                // "SPOnlineSecurityCookies=" with nothing after the equals sign.
                if(cookies.Equals("*")){
                    cookies = SharePointConnectionBuilder.BuildSecurityCookies(statement.BQ("siteurl"));
                }
                connection.Df("SPOnlineSecurityCookies=" + cookies);
            }
            
            //firewall settings
            string firewallserver = statement.BQ("firewall_server");
            // The firewall block runs only when firewall_server passes the check. The
            // argument-free D() call comes first, before the server, port, user and password
            // values.
            if(!CamlHelpers.kn(firewallserver)){
                connection.D();
                connection.a(statement.BQ("firewall_server"));
                connection.s((int)BoolParser.a(statement.BQ("firewall_port")));
                connection.n(statement.BQ("firewall_user"));
                connection.u(statement.BQ("firewall_password"));
                // The type is upper-cased before matching: TUNNEL gives 1, SOCKS4 gives 2 and
                // SOCKS5 gives 3. Any other value, including NONE, makes no call to C.
                string fireWallType = statement.BQ("firewall_type").ToUpper();
                if(fireWallType.Equals("TUNNEL")){
                    connection.C(1);
                }else if(fireWallType.Equals("SOCKS4")){
                    connection.C(2);
                }else if(fireWallType.Equals("SOCKS5")){
                    connection.C(3);
                }
            }
            
            string proxyserver = statement.BQ("proxy_server");
            if(!CamlHelpers.kn(proxyserver)){
                // As with the firewall, the argument-free call comes first, then server, port,
                // user, password and a fixed Di(0), and the scheme comes last.
                connection.n();
                connection.Z(statement.BQ("proxy_server"));
                connection.W((int)BoolParser.a(statement.BQ("proxy_port")));
                connection.DD(statement.BQ("proxy_user"));
                connection.k(statement.BQ("proxy_password"));
                connection.Di(0);
                // Starting from "" rather than "none" means a missing proxy_authscheme matches no
                // branch and L is never called. The main authscheme, by contrast, falls back to
                // D(3).
                string proxyScheme = "";
                if(!CamlHelpers.kn(statement.BQ("proxy_authscheme"))){
                    proxyScheme = statement.BQ("proxy_authscheme").ToLower();
                }
                if(proxyScheme.Equals("basic")){
                    connection.L(0);
                }else if(proxyScheme.Equals("digest")){
                    connection.L(1);
                }else if(proxyScheme.Equals("proprietary")){
                    connection.L(2);
                }else if(proxyScheme.Equals("none")){
                    connection.L(3);
                }else if(proxyScheme.Equals("ntlm")){
                    connection.L(4);
                }else if(proxyScheme.Equals("negotiate")){
                    connection.L(5);
                }
            }
            
            // The entries go in last, so they follow every setting above. Each entry at indexes 0
            // to count-1 is passed unchanged; for example a count of 3 writes indexes 0, 1 and 2,
            // and a count of 0 or less writes nothing.
            if(statement.BS("internalconfig") > 0){
                int count = statement.BS("internalconfig");
                for(int i = 0; i < count; i++){
                    connection.Df(statement.Kl("internalconfig", i));
                }
            }
        }
        
        
        /// <summary>
        /// Writes the same keys in the same order as WriteConnectionSettings, through
        /// ConfigWriterFluent's members; a change to one Write method needs the same change in the
        /// others to keep the connection types in step.
        /// </summary>
        public static void WriteFluentConnectionSettings(ListQueryStatement statement, ConfigWriterFluent connection){
            connection.FJ(AppendSubsite(statement.BQ("siteurl"), statement.BQ(SharePointConnectionBuilder.SubsiteColumn)));
            connection.Fd((int)BoolParser.a(statement.BQ("timeout")));
            connection.FV(statement.BQ("user"));
            connection.s(statement.BQ("password"));
            
            // SSODomain, LogLevel and RecordToFile follow the same guard, try and quoting rules as
            // in WriteConnectionSettings.
            string ssoDomain = statement.BQ("ssodomain");
            if(!CamlHelpers.kn(ssoDomain)){
                connection.FQ("SSODomain=" + ssoDomain);
            }
            
            int verbosity = CamlHelpers.b(statement.BQ("verbosity"),0);
            try{
                connection.FQ("LogLevel=" + MapVerbosityToLogLevel(verbosity));
            }catch(System.Exception){}
            
            string recordToFile = statement.BQ("recordtofile");
            if(!CamlHelpers.kn(recordToFile)){
                connection.FQ("RecordToFile=\"" + recordToFile + "\"");
            }
            connection.FQ("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
            connection.FQ("SSLIncludeCertChain=True");
            // The scheme codes match WriteConnectionSettings (basic 0 to negotiate 5), with "none"
            // as the fallback and no F call for forms.
            string authScheme = !CamlHelpers.kn(statement.BQ("authscheme")) ? statement.BQ("authscheme").ToLower() : "none";
            if(authScheme.Equals("basic")){
                connection.F(0);
            }else if(authScheme.Equals("digest")){
                connection.F(1);
            }else if(authScheme.Equals("proprietary")){
                connection.F(2);
            }else if(authScheme.Equals("none")){
                connection.F(3);
            }else if(authScheme.Equals("ntlm")){
                connection.F(4);
            }else if(authScheme.Equals("negotiate")){
                connection.F(5);
                connection.FQ("AllowNTLMFallback=True");
            }else if(authScheme.Equals("forms")){
                connection.FQ("FormBasedAuth=True");
            }
            
            String token = statement.BQ("accesstoken");
            if(!CamlHelpers.kn(token)){
                connection.FQ("Authorization=" + token);
            }
            
            String kerberosToken = statement.BQ("kerberostoken");
            if(!CamlHelpers.kn(kerberosToken)){
                connection.FQ("KerberosToken=" + kerberosToken);
            }
            
            // Kerberos Service Principal Name
            string kerberosSPN = statement.BQ("kerberosspn");
            if(!CamlHelpers.kn(kerberosSPN)){
                connection.FQ("KerberosSPN=\"" + kerberosSPN + "\"");
            }
            
            //SharePoint Online Settings
            string spOnline = statement.BQ("edition");
            // Same exact-case edition test; F(7) follows the scheme chain's F call.
            if(!CamlHelpers.kn(spOnline) && (spOnline.Equals("sharepointonline") || spOnline.Equals("online"))){
                bool useSSO = CamlHelpers.W(statement.BQ("usesso"), false);
                if(useSSO){
                    connection.FQ("SPOnlineSSO=true");
                    connection.FQ("FollowRedirects=1");
                }
                connection.F(7);
            }
            string cookies = statement.BQ("cookies");
            if(!CamlHelpers.kn(cookies)){
                // "*" becomes the cookie string built from siteurl without the subsite.
                if(cookies.Equals("*")){
                    cookies = SharePointConnectionBuilder.BuildSecurityCookies(statement.BQ("siteurl"));
                }
                connection.FQ("SPOnlineSecurityCookies=" + cookies);
            }
            
            //firewall settings
            string firewallserver = statement.BQ("firewall_server");
            if(!CamlHelpers.kn(firewallserver)){
                // The argument-free n() call comes before the firewall values; the type codes 1 to
                // 3 go through k.
                connection.n();
                connection.R(statement.BQ("firewall_server"));
                connection.G((int)BoolParser.a(statement.BQ("firewall_port")));
                connection.y(statement.BQ("firewall_user"));
                connection.e(statement.BQ("firewall_password"));
                string fireWallType = statement.BQ("firewall_type").ToUpper();
                if(fireWallType.Equals("TUNNEL")){
                    connection.k(1);
                }else if(fireWallType.Equals("SOCKS4")){
                    connection.k(2);
                }else if(fireWallType.Equals("SOCKS5")){
                    connection.k(3);
                }
            }
            
            string proxyserver = statement.BQ("proxy_server");
            if(!CamlHelpers.kn(proxyserver)){
                // I() comes before the proxy values. A missing proxy_authscheme leaves proxyScheme
                // as "" and Z is not called.
                connection.I();
                connection.Fc(statement.BQ("proxy_server"));
                connection.FF((int)BoolParser.a(statement.BQ("proxy_port")));
                connection.FB(statement.BQ("proxy_user"));
                connection.Fi(statement.BQ("proxy_password"));
                connection.Fk(0);
                string proxyScheme = "";
                if(!CamlHelpers.kn(statement.BQ("proxy_authscheme"))){
                    proxyScheme = statement.BQ("proxy_authscheme").ToLower();
                }
                if(proxyScheme.Equals("basic")){
                    connection.Z(0);
                }else if(proxyScheme.Equals("digest")){
                    connection.Z(1);
                }else if(proxyScheme.Equals("proprietary")){
                    connection.Z(2);
                }else if(proxyScheme.Equals("none")){
                    connection.Z(3);
                }else if(proxyScheme.Equals("ntlm")){
                    connection.Z(4);
                }else if(proxyScheme.Equals("negotiate")){
                    connection.Z(5);
                }
            }
            
            // Raw internalconfig entries go last, after all the generated settings.
            if(statement.BS("internalconfig") > 0){
                int count = statement.BS("internalconfig");
                for(int i = 0; i < count; i++){
                    connection.FQ(statement.Kl("internalconfig", i));
                }
            }
        }
        
        
        /// <summary>
        /// Same sequence as the other Write methods, plus one extra step: "DateInUtc=TRUE" is
        /// written after the proxy block, which still leaves any internalconfig entry after it.
        /// </summary>
        public static void WriteUtcConnectionSettings(ListQueryStatement statement, ConfigWriterUtc connection){
            connection.uh(AppendSubsite(statement.BQ("siteurl"), statement.BQ(SharePointConnectionBuilder.SubsiteColumn)));
            connection.uj((int)BoolParser.a(statement.BQ("timeout")));
            connection.uL(statement.BQ("user"));
            connection.R(statement.BQ("password"));
            
            // The optional keys use the same kn guard as the other Write methods, so an unset key
            // writes nothing.
            string ssoDomain = statement.BQ("ssodomain");
            if(!CamlHelpers.kn(ssoDomain)){
                connection.um("SSODomain=" + ssoDomain);
            }
            
            int verbosity = CamlHelpers.b(statement.BQ("verbosity"),0);
            try{
                connection.um("LogLevel=" + MapVerbosityToLogLevel(verbosity));
            }catch(System.Exception){}
            
            string recordToFile = statement.BQ("recordtofile");
            if(!CamlHelpers.kn(recordToFile)){
                connection.um("RecordToFile=\"" + recordToFile + "\"");
            }
            connection.um("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
            connection.um("SSLIncludeCertChain=True");
            // The scheme is lowered and falls back to "none" (D(3)); negotiate also writes
            // AllowNTLMFallback, and forms writes only FormBasedAuth.
            string authScheme = !CamlHelpers.kn(statement.BQ("authscheme")) ? statement.BQ("authscheme").ToLower() : "none";
            if(authScheme.Equals("basic")){
                connection.D(0);
            }else if(authScheme.Equals("digest")){
                connection.D(1);
            }else if(authScheme.Equals("proprietary")){
                connection.D(2);
            }else if(authScheme.Equals("none")){
                connection.D(3);
            }else if(authScheme.Equals("ntlm")){
                connection.D(4);
            }else if(authScheme.Equals("negotiate")){
                connection.D(5);
                connection.um("AllowNTLMFallback=True");
            }else if(authScheme.Equals("forms")){
                connection.um("FormBasedAuth=True");
            }
            
            String token = statement.BQ("accesstoken");
            if(!CamlHelpers.kn(token)){
                connection.um("Authorization=" + token);
            }
            
            String kerberosToken = statement.BQ("kerberostoken");
            if(!CamlHelpers.kn(kerberosToken)){
                connection.um("KerberosToken=" + kerberosToken);
            }
            
            // Kerberos Service Principal Name
            string kerberosSPN = statement.BQ("kerberosspn");
            if(!CamlHelpers.kn(kerberosSPN)){
                connection.um("KerberosSPN=\"" + kerberosSPN + "\"");
            }
            
            //SharePoint Online Settings
            string spOnline = statement.BQ("edition");
            // For the online edition, D(7) is called after the scheme chain, with or without SSO.
            if(!CamlHelpers.kn(spOnline) && (spOnline.Equals("sharepointonline") || spOnline.Equals("online"))){
                bool useSSO = CamlHelpers.W(statement.BQ("usesso"), false);
                if(useSSO){
                    connection.um("SPOnlineSSO=true");
                    connection.um("FollowRedirects=1");
                }
                connection.D(7);
            }
            string cookies = statement.BQ("cookies");
            if(!CamlHelpers.kn(cookies)){
                if(cookies.Equals("*")){
                    cookies = SharePointConnectionBuilder.BuildSecurityCookies(statement.BQ("siteurl"));
                }
                connection.um("SPOnlineSecurityCookies=" + cookies);
            }
            
            //firewall settings
            string firewallserver = statement.BQ("firewall_server");
            if(!CamlHelpers.kn(firewallserver)){
                // R() comes before the firewall values, and the TUNNEL, SOCKS4 and SOCKS5 codes 1
                // to 3 go through u.
                connection.R();
                connection.n(statement.BQ("firewall_server"));
                connection.h((int)BoolParser.a(statement.BQ("firewall_port")));
                connection.L(statement.BQ("firewall_user"));
                connection.j(statement.BQ("firewall_password"));
                string fireWallType = statement.BQ("firewall_type").ToUpper();
                if(fireWallType.Equals("TUNNEL")){
                    connection.u(1);
                }else if(fireWallType.Equals("SOCKS4")){
                    connection.u(2);
                }else if(fireWallType.Equals("SOCKS5")){
                    connection.u(3);
                }
            }
            
            string proxyserver = statement.BQ("proxy_server");
            if(!CamlHelpers.kn(proxyserver)){
                // M() comes before the proxy values. P is called only when proxy_authscheme has
                // one of the six listed names.
                connection.M();
                connection.uD(statement.BQ("proxy_server"));
                connection.I((int)BoolParser.a(statement.BQ("proxy_port")));
                connection.uf(statement.BQ("proxy_user"));
                connection.a(statement.BQ("proxy_password"));
                connection.uu(0);
                string proxyScheme = "";
                if(!CamlHelpers.kn(statement.BQ("proxy_authscheme"))){
                    proxyScheme = statement.BQ("proxy_authscheme").ToLower();
                }
                if(proxyScheme.Equals("basic")){
                    connection.P(0);
                }else if(proxyScheme.Equals("digest")){
                    connection.P(1);
                }else if(proxyScheme.Equals("proprietary")){
                    connection.P(2);
                }else if(proxyScheme.Equals("none")){
                    connection.P(3);
                }else if(proxyScheme.Equals("ntlm")){
                    connection.P(4);
                }else if(proxyScheme.Equals("negotiate")){
                    connection.P(5);
                }
            }
            // Written unconditionally, before the internalconfig loop, so an internalconfig entry
            // comes later in the writes.
            connection.um("DateInUtc=TRUE");
            if(statement.BS("internalconfig") > 0){
                int count = statement.BS("internalconfig");
                for(int i = 0; i < count; i++){
                    connection.um(statement.Kl("internalconfig", i));
                }
            }
        }
        
        /// <summary>
        /// Fills a ListClient. This differs from the others: SSLIncludeCertChain is written near
        /// the end instead of after the user agent, and SynchronizeEvents and UseManagedSecurityAPI
        /// are added before internalconfig.
        /// </summary>
        public static void WriteSyncConnectionSettings(ListQueryStatement statement, ListClient connection){
            connection.Nb(AppendSubsite(statement.BQ("siteurl"), statement.BQ(SharePointConnectionBuilder.SubsiteColumn)));
            connection.NO((int)BoolParser.a(statement.BQ("timeout")));
            connection.NE(statement.BQ("user"));
            connection.NN(statement.BQ("password"));

            // SSODomain, LogLevel and RecordToFile follow the same guard and quoting rules as the
            // other Write methods.
            string ssoDomain = statement.BQ("ssodomain");
            if(!CamlHelpers.kn(ssoDomain)){
                connection.NY("SSODomain=" + ssoDomain);
            }
            
            int verbosity = CamlHelpers.b(statement.BQ("verbosity"),0);
            try{
                connection.NY("LogLevel=" + MapVerbosityToLogLevel(verbosity));
            }catch(System.Exception){}
            string recordToFile = statement.BQ("recordtofile");
            if(!CamlHelpers.kn(recordToFile)){
                connection.NY("RecordToFile=\"" + recordToFile + "\"");
            }
            connection.NY("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
            // The codes 0 to 5 for basic to negotiate go through W, and the fallback "none" gives
            // W(3).
            string authScheme = !CamlHelpers.kn(statement.BQ("authscheme")) ? statement.BQ("authscheme").ToLower() : "none";
            if(authScheme.Equals("basic")){
                connection.W(0);
            }else if(authScheme.Equals("digest")){
                connection.W(1);
            }else if(authScheme.Equals("proprietary")){
                connection.W(2);
            }else if(authScheme.Equals("none")){
                connection.W(3);
            }else if(authScheme.Equals("ntlm")){
                connection.W(4);
            }else if(authScheme.Equals("negotiate")){
                connection.W(5);
                connection.NY("AllowNTLMFallback=True");
            }else if(authScheme.Equals("forms")){
                connection.NY("FormBasedAuth=True");
            }

            String token = statement.BQ("accesstoken");
            if(!CamlHelpers.kn(token)){
                connection.NY("Authorization=" + token);
            }

            String kerberosToken = statement.BQ("kerberostoken");
            if(!CamlHelpers.kn(kerberosToken)){
                connection.NY("KerberosToken=" + kerberosToken);
            }

            // Kerberos Service Principal Name
            string kerberosSPN = statement.BQ("kerberosspn");
            if(!CamlHelpers.kn(kerberosSPN)){
                connection.NY("KerberosSPN=\"" + kerberosSPN + "\"");
            }

            //SharePoint Online Settings
            string spOnline = statement.BQ("edition");
            // W(7) for the online edition is called after the scheme chain's W call.
            if(!CamlHelpers.kn(spOnline) && (spOnline.Equals("sharepointonline") || spOnline.Equals("online"))){
                bool useSSO = CamlHelpers.W(statement.BQ("usesso"), false);
                if(useSSO){
                    connection.NY("SPOnlineSSO=true");
                    connection.NY("FollowRedirects=1");
                }
                connection.W(7);
            }
            string cookies = statement.BQ("cookies");
            if(!CamlHelpers.kn(cookies)){
                if(cookies.Equals("*")){
                    cookies = SharePointConnectionBuilder.BuildSecurityCookies(statement.BQ("siteurl"));
                }
                connection.NY("SPOnlineSecurityCookies=" + cookies);
            }

            //firewall settings
            string firewallserver = statement.BQ("firewall_server");
            if(!CamlHelpers.kn(firewallserver)){
                // T() comes before the firewall values, and the type codes go through L.
                connection.T();
                connection.a(statement.BQ("firewall_server"));
                connection.u((int)BoolParser.a(statement.BQ("firewall_port")));
                connection.NW(statement.BQ("firewall_user"));
                connection.G(statement.BQ("firewall_password"));
                string fireWallType = statement.BQ("firewall_type").ToUpper();
                if(fireWallType.Equals("TUNNEL")){
                    connection.L(1);
                }else if(fireWallType.Equals("SOCKS4")){
                    connection.L(2);
                }else if(fireWallType.Equals("SOCKS5")){
                    connection.L(3);
                }
            }

            string proxyserver = statement.BQ("proxy_server");
            if(!CamlHelpers.kn(proxyserver)){
                // q() comes before the proxy values, and the scheme codes go through NS only when
                // proxy_authscheme names one of the six schemes.
                connection.q();
                connection.NK(statement.BQ("proxy_server"));
                connection.Nq((int)BoolParser.a(statement.BQ("proxy_port")));
                connection.Nm(statement.BQ("proxy_user"));
                connection.Np(statement.BQ("proxy_password"));
                connection.ND(0);
                string proxyScheme = "";
                if(!CamlHelpers.kn(statement.BQ("proxy_authscheme"))){
                    proxyScheme = statement.BQ("proxy_authscheme").ToLower();
                }
                if(proxyScheme.Equals("basic")){
                    connection.NS(0);
                }else if(proxyScheme.Equals("digest")){
                    connection.NS(1);
                }else if(proxyScheme.Equals("proprietary")){
                    connection.NS(2);
                }else if(proxyScheme.Equals("none")){
                    connection.NS(3);
                }else if(proxyScheme.Equals("ntlm")){
                    connection.NS(4);
                }else if(proxyScheme.Equals("negotiate")){
                    connection.NS(5);
                }
            }
            // These two strings are written after the proxy block on every call.
            connection.NY("SynchronizeEvents=false");
            connection.NY("SSLIncludeCertChain=True");
            string omURL = statement.BQ("UseManagedSecurityAPI");
            if(!CamlHelpers.kn(omURL)){
                // The key is read with its mixed-case name "UseManagedSecurityAPI". The value is
                // turned into a bool by CamlHelpers.W with false as its second argument, and a C#
                // bool concatenates as "True" or "False".
                connection.NY("UseManagedSecurityAPI=" + CamlHelpers.W(omURL, false));
            }
            // internalconfig entries still come last here, after the fixed ListClient strings.
            if(statement.BS("internalconfig") > 0){
                int count = statement.BS("internalconfig");
                for(int i = 0; i < count; i++){
                    connection.NY(statement.Kl("internalconfig", i));
                }
            }
        }
        
        /// <summary>
        /// Fills a ConnectionAdapter with the same keys in the same order. It has no internalconfig
        /// loop. Each setter receives the value of the key named in its argument whatever the
        /// setter is called, so SetLocale gets the URL and SetServerUrl gets the password value.
        /// </summary>
        public static void WriteBaseConnectionSettings(ListQueryStatement statement, ConnectionAdapter connection){
            connection.SetLocale(AppendSubsite(statement.BQ("siteurl"), statement.BQ(SharePointConnectionBuilder.SubsiteColumn)));
            connection.SetConnectTimeout((int)BoolParser.a(statement.BQ("timeout")));
            connection.SetRemoteAddress(statement.BQ("user"));
            connection.SetServerUrl(statement.BQ("password"));

            // Optional strings go through Translate under the same guards as in the other Write
            // methods.
            string ssoDomain = statement.BQ("ssodomain");
            if(!CamlHelpers.kn(ssoDomain)){
                connection.Translate("SSODomain=" + ssoDomain);
            }
            
            int verbosity = CamlHelpers.b(statement.BQ("verbosity"),0);
            try{
                connection.Translate("LogLevel=" + MapVerbosityToLogLevel(verbosity));
            }catch(System.Exception){}
            string recordToFile = statement.BQ("recordtofile");
            if(!CamlHelpers.kn(recordToFile)){
                connection.Translate("RecordToFile=\"" + recordToFile + "\"");
            }
            connection.Translate("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
            connection.Translate("SSLIncludeCertChain=True");

            // The scheme codes go through SetOptionValue, with "none" (3) when authscheme is
            // unset; forms writes only its string.
            string authScheme = !CamlHelpers.kn(statement.BQ("authscheme")) ? statement.BQ("authscheme").ToLower() : "none";
            if(authScheme.Equals("basic")){
                connection.SetOptionValue(0);
            }else if(authScheme.Equals("digest")){
                connection.SetOptionValue(1);
            }else if(authScheme.Equals("proprietary")){
                connection.SetOptionValue(2);
            }else if(authScheme.Equals("none")){
                connection.SetOptionValue(3);
            }else if(authScheme.Equals("ntlm")){
                connection.SetOptionValue(4);
            }else if(authScheme.Equals("negotiate")){
                connection.SetOptionValue(5);
                connection.Translate("AllowNTLMFallback=True");
            }else if(authScheme.Equals("forms")){
                connection.Translate("FormBasedAuth=True");
            }

            String token = statement.BQ("accesstoken");
            if(!CamlHelpers.kn(token)){
                connection.Translate("Authorization=" + token);
            }

            String kerberosToken = statement.BQ("kerberostoken");
            if(!CamlHelpers.kn(kerberosToken)){
                connection.Translate("KerberosToken=" + kerberosToken);
            }

            // Kerberos Service Principal Name
            string kerberosSPN = statement.BQ("kerberosspn");
            if(!CamlHelpers.kn(kerberosSPN)){
                connection.Translate("KerberosSPN=\"" + kerberosSPN + "\"");
            }

            //SharePoint Online Settings
            string spOnline = statement.BQ("edition");
            // SetOptionValue(7) for the online edition comes after the scheme chain's call.
            if(!CamlHelpers.kn(spOnline) && (spOnline.Equals("sharepointonline") || spOnline.Equals("online"))){
                bool useSSO = CamlHelpers.W(statement.BQ("usesso"), false);
                if(useSSO){
                    connection.Translate("SPOnlineSSO=true");
                    connection.Translate("FollowRedirects=1");
                }
                connection.SetOptionValue(7);
            }
            string cookies = statement.BQ("cookies");
            if(!CamlHelpers.kn(cookies)){
                if(cookies.Equals("*")){
                    cookies = SharePointConnectionBuilder.BuildSecurityCookies(statement.BQ("siteurl"));
                }
                connection.Translate("SPOnlineSecurityCookies=" + cookies);
            }

            //firewall settings
            string firewallserver = statement.BQ("firewall_server");
            if(!CamlHelpers.kn(firewallserver)){
                // ExecuteBatch comes before the firewall values, and the TUNNEL, SOCKS4 and SOCKS5
                // codes 1 to 3 go through SetRowLimit.
                connection.ExecuteBatch();
                connection.SetCatalog(statement.BQ("firewall_server"));
                connection.SetPageSize((int)BoolParser.a(statement.BQ("firewall_port")));
                connection.SetQuery(statement.BQ("firewall_user"));
                connection.SetFilter(statement.BQ("firewall_password"));
                string fireWallType = statement.BQ("firewall_type").ToUpper();
                if(fireWallType.Equals("TUNNEL")){
                    connection.SetRowLimit(1);
                }else if(fireWallType.Equals("SOCKS4")){
                    connection.SetRowLimit(2);
                }else if(fireWallType.Equals("SOCKS5")){
                    connection.SetRowLimit(3);
                }
            }

            string proxyserver = statement.BQ("proxy_server");
            if(!CamlHelpers.kn(proxyserver)){
                // ResetState comes before the proxy values. SetRetryCount(0) sits where the other
                // methods make their fixed zero call, and the scheme codes go through SetLimit.
                connection.ResetState();
                connection.SetPassword(statement.BQ("proxy_server"));
                connection.SetPort((int)BoolParser.a(statement.BQ("proxy_port")));
                connection.SetCertificate(statement.BQ("proxy_user"));
                connection.SetDomain(statement.BQ("proxy_password"));
                connection.SetRetryCount(0);
                string proxyScheme = "";
                if(!CamlHelpers.kn(statement.BQ("proxy_authscheme"))){
                    proxyScheme = statement.BQ("proxy_authscheme").ToLower();
                }
                if(proxyScheme.Equals("basic")){
                    connection.SetLimit(0);
                }else if(proxyScheme.Equals("digest")){
                    connection.SetLimit(1);
                }else if(proxyScheme.Equals("proprietary")){
                    connection.SetLimit(2);
                }else if(proxyScheme.Equals("none")){
                    connection.SetLimit(3);
                }else if(proxyScheme.Equals("ntlm")){
                    connection.SetLimit(4);
                }else if(proxyScheme.Equals("negotiate")){
                    connection.SetLimit(5);
                }
            }
        }
        
        
        /// <summary>
        /// Runs after a request on a ConfigWriterUtc and writes only when logfile passes the kn
        /// check. D() is compared with 5 and 4, the codes the Write methods pass for negotiate and
        /// ntlm. Code 5 adds the KerberosLog value at level 3, code 4 or 5 adds a non-empty
        /// CurrentNTLMUser, and any RecordToString value is written at level 2 after going through
        /// CamlHelpers.YP. The outer catch keeps any logging exception from reaching the caller.
        /// </summary>
        public static void LogAuthenticationDetails(ListQueryStatement statement, ConfigWriterUtc connection){
            try{
                string logFile = statement.BQ("logfile");
                if(!CamlHelpers.kn(logFile)){
                    if(connection.D() == 5){
                        LogFile.I(logFile).F(3, "\r\nKerberosLog:" + connection.um("KerberosLog"));
                    }
                    // D() is called up to twice here. Under negotiate, both the Kerberos line and
                    // the NTLM user line can be written.
                    if((connection.D() == 4 || connection.D() == 5) && !CamlHelpers.kn(connection.um("CurrentNTLMUser"))){
                        LogFile.I(logFile).F(3, "NTLM Current User:" + connection.um("CurrentNTLMUser"));
                    }
                    // The record text is read even under other schemes, and "\r\n" is appended
                    // before it goes through YP.
                    string recordToString = connection.um("RecordToString");
                    if(!CamlHelpers.kn(recordToString)){
                        LogFile.I(logFile).F(2, CamlHelpers.YP(recordToString + "\r\n"));
                    }
                }
            }catch(System.Exception){}
        }
        /// <summary>
        /// Same logging steps for ConfigWriterFluent; e() is compared with 5 and 4, and values are
        /// read back through FQ.
        /// </summary>
        public static void LogFluentAuthenticationDetails(ListQueryStatement statement, ConfigWriterFluent connection){
            try{
                string logFile = statement.BQ("logfile");
                if(!CamlHelpers.kn(logFile)){
                    if(connection.e() == 5){
                        LogFile.I(logFile).F(3, "\r\nKerberosLog:" + connection.FQ("KerberosLog"));
                    }
                    if((connection.e() == 4 || connection.e() == 5) && !CamlHelpers.kn(connection.FQ("CurrentNTLMUser"))){
                        LogFile.I(logFile).F(3, "NTLM Current User:" + connection.FQ("CurrentNTLMUser"));
                    }
                    string recordToString = connection.FQ("RecordToString");
                    if(!CamlHelpers.kn(recordToString)){
                        LogFile.I(logFile).F(2, CamlHelpers.YP(recordToString + "\r\n"));
                    }
                }
            }catch(System.Exception){}
        }
        /// <summary>
        /// Same logging steps for ConfigWriter; X() is compared with 5 and 4, and values are read
        /// back through Df.
        /// </summary>
        public static void LogBasicAuthenticationDetails(ListQueryStatement statement, ConfigWriter connection){
            try{
                string logFile = statement.BQ("logfile");
                if(!CamlHelpers.kn(logFile)){
                    if(connection.X() == 5){
                        LogFile.I(logFile).F(3, "\r\nKerberosLog:" + connection.Df("KerberosLog"));
                    }
                    if((connection.X() == 4 || connection.X() == 5) && !CamlHelpers.kn(connection.Df("CurrentNTLMUser"))){
                        LogFile.I(logFile).F(3, "NTLM Current User:" + connection.Df("CurrentNTLMUser"));
                    }
                    string recordToString = connection.Df("RecordToString");
                    if(!CamlHelpers.kn(recordToString)){
                        LogFile.I(logFile).F(2, CamlHelpers.YP(recordToString + "\r\n"));
                    }
                }
            }catch(System.Exception){}
        }
        /// <summary>
        /// Same logging steps for ListClient; L() is compared with 5 and 4, and values are read
        /// back through NY.
        /// </summary>
        public static void LogSyncAuthenticationDetails(ListQueryStatement statement, ListClient connection){
            try{
                string logFile = statement.BQ("logfile");
                if(!CamlHelpers.kn(logFile)){
                    if(connection.L() == 5){
                        LogFile.I(logFile).F(3, "\r\nKerberosLog:" + connection.NY("KerberosLog"));
                    }
                    if((connection.L() == 4 || connection.L() == 5) && !CamlHelpers.kn(connection.NY("CurrentNTLMUser"))){
                        LogFile.I(logFile).F(3, "NTLM Current User:" + connection.NY("CurrentNTLMUser"));
                    }
                    string recordToString = connection.NY("RecordToString");
                    if(!CamlHelpers.kn(recordToString)){
                        LogFile.I(logFile).F(2, CamlHelpers.YP(recordToString + "\r\n"));
                    }
                }
            }catch(System.Exception){}
        }
        /// <summary>
        /// Appends "Error returned:" and the exception message at level 3, preceded by a line
        /// break, only when logfile passes the check. A null error throws NullReferenceException on
        /// Message, and the catch absorbs it along with any file error.
        /// </summary>
        public static void LogErrorMessage(ListQueryStatement statement, System.Exception error){
            try{
                string logFile = statement.BQ("logfile");
                if(!CamlHelpers.kn(logFile)){
                    LogFile.I(logFile).F(3, "\r\nError returned:" + error.Message);
                }
            }catch(System.Exception){}
        }
        /// <summary>
        /// Same logging steps for ConnectionAdapter; GetOptionValue() is compared with 5 and 4, and
        /// values are read back through Translate.
        /// </summary>
        public static void LogBaseAuthenticationDetails(ListQueryStatement statement, ConnectionAdapter connection){
            try{
                string logFile = statement.BQ("logfile");
                if(!CamlHelpers.kn(logFile)){
                    if(connection.GetOptionValue() == 5){
                        LogFile.I(logFile).F(3, "\r\nKerberosLog:" + connection.Translate("KerberosLog"));
                    }
                    if((connection.GetOptionValue() == 4 || connection.GetOptionValue() == 5) && !CamlHelpers.kn(connection.Translate("CurrentNTLMUser"))){
                        LogFile.I(logFile).F(3, "NTLM Current User:" + connection.Translate("CurrentNTLMUser"));
                    }
                    string recordToString = connection.Translate("RecordToString");
                    if(!CamlHelpers.kn(recordToString)){
                        LogFile.I(logFile).F(2, CamlHelpers.YP(recordToString + "\r\n"));
                    }
                }
            }catch(System.Exception){}
        }
        /// <summary>
        /// Logs the connection details first and the exception second, so the file shows read-back
        /// values above the error text. Each call has its own try, so a failure in the first does
        /// not skip the second.
        /// </summary>
        public static void LogAuthenticationFailure(ListQueryStatement statement, ConfigWriterUtc connection, System.Exception ex){
            SharePointConnectionBuilder.LogAuthenticationDetails(statement, connection);
            SharePointConnectionBuilder.LogErrorMessage(statement, ex);
        }
        /// <summary>
        /// Fluent variant: details first, then the error message.
        /// </summary>
        public static void LogFluentAuthenticationFailure(ListQueryStatement statement, ConfigWriterFluent connection, System.Exception ex){
            SharePointConnectionBuilder.LogFluentAuthenticationDetails(statement, connection);
            SharePointConnectionBuilder.LogErrorMessage(statement, ex);
        }
        /// <summary>
        /// ConfigWriter variant: details first, then the error message.
        /// </summary>
        public static void LogBasicAuthenticationFailure(ListQueryStatement statement, ConfigWriter connection, System.Exception ex){
            SharePointConnectionBuilder.LogBasicAuthenticationDetails(statement, connection);
            SharePointConnectionBuilder.LogErrorMessage(statement, ex);
        }
        /// <summary>
        /// ListClient variant: details first, then the error message.
        /// </summary>
        public static void LogSyncAuthenticationFailure(ListQueryStatement statement, ListClient connection, System.Exception ex){
            SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, connection);
            SharePointConnectionBuilder.LogErrorMessage(statement, ex);
        }
        /// <summary>
        /// ConnectionAdapter variant: details first, then the error message.
        /// </summary>
        public static void LogBaseAuthenticationFailure(ListQueryStatement statement, ConnectionAdapter connection, System.Exception ex){
            SharePointConnectionBuilder.LogBaseAuthenticationDetails(statement, connection);
            SharePointConnectionBuilder.LogErrorMessage(statement, ex);
        }
        /// <summary>
        /// Rewrites a date string into the UsDateTimeFormat pattern. A value that passes the kn
        /// check comes back unchanged. A value with no dash and more than eight characters is cut
        /// with SplitHelper at offsets 0 to 4, 4 to 6 and 6 to 8, with dashes after the first two
        /// pieces, and the text from offset 8 is appended with no dash. It is then parsed with
        /// SqlDateFormat.
        /// </summary>
        public static string NormalizeDateString(string value) {
            if(CamlHelpers.kn(value)) return value;
            // Exactly eight characters fail the length test, so an eight-character value without
            // dashes is passed to the parser as it is.
            if(value.IndexOf("-") < 0 && value.Length > 8) {
                //no dashes, but still has datetime
                value = SplitHelper.k(value, 0, 4) + "-" + SplitHelper.k(value, 4, 6) + "-"
                    + SplitHelper.k(value, 6, 8) + SplitHelper.O(value, 8);
            }
            try {
                return DateTimeParser.a(value, SharePointConnectionBuilder.SqlDateFormat).nn(SharePointConnectionBuilder.UsDateTimeFormat);
            } catch (System.Exception) {
                // On a parse failure the method returns the string as it stands at that point,
                // which for a value without dashes is the dashed form, not the caller's input.
                return value;
            }
        }
        
        /// <summary>
        /// Parses through DateTimeParser.S and formats with IsoDateFormat. There is no try here,
        /// unlike NormalizeDateString, so a parse exception reaches the caller.
        /// </summary>
        public static string ToIsoDateString(string value) {
            return DateTimeParser.S(value, false, true).P().nn(SharePointConnectionBuilder.IsoDateFormat);
        }
        
        public static string XmlAttributePath(string value) {
            return "./@" + value;
        }
        
        
        /// <summary>
        /// Builds the template table on the first call and returns the same instance afterwards.
        /// Each of the 38 W calls pairs a template name with its numeric id, held as a string.
        /// </summary>
        private static RequestParameters GetListTemplateMap() {
            if(listTemplateMap == null) {
                listTemplateMap = new RequestParameters();
                listTemplateMap.W("GenericList", "100");
                listTemplateMap.W("DocumentLibrary", "101");
                listTemplateMap.W("Survey", "102");    
                listTemplateMap.W("Links", "103");    
                listTemplateMap.W("Announcements", "104");    
                listTemplateMap.W("Contacts", "105");    
                listTemplateMap.W("Events", "106");
                listTemplateMap.W("Tasks", "107");
                listTemplateMap.W("DiscussionBoard", "108");    
                listTemplateMap.W("PictureLibrary", "109");
                listTemplateMap.W("DataSources", "110");    
                listTemplateMap.W("WebTemplateCatalog", "111");
                listTemplateMap.W("UserInformation", "112");    
                listTemplateMap.W("WebPartCatalog", "113");    
                listTemplateMap.W("ListTemplateCatalog", "114");    
                listTemplateMap.W("XMLForm", "115");    
                listTemplateMap.W("MasterPageCatalog", "116");    
                listTemplateMap.W("NoCodeWorkflows", "117");    
                listTemplateMap.W("WorkflowProcess", "118");
                listTemplateMap.W("WebPageLibrary", "119");    
                listTemplateMap.W("CustomGrid", "120");
                listTemplateMap.W("DataConnectionLibrary", "130");    
                listTemplateMap.W("WorkflowHistory", "140");    
                listTemplateMap.W("GanttTasks", "150");    
                listTemplateMap.W("Meetings", "200");    
                listTemplateMap.W("Agenda", "201");    
                listTemplateMap.W("MeetingUser", "202");    
                listTemplateMap.W("Decision", "204");    
                listTemplateMap.W("MeetingObjective", "207");    
                listTemplateMap.W("TextBox", "210");    
                listTemplateMap.W("ThingsToBring", "211");
                listTemplateMap.W("HomePageLibrary", "212");    
                listTemplateMap.W("Posts", "301");    
                listTemplateMap.W("Comments", "302");
                listTemplateMap.W("Categories", "303");    
                listTemplateMap.W("ExternalList", "600");    
                listTemplateMap.W("IssueTracking", "1100");    
                listTemplateMap.W("AdminTasks", "1200");
            }
            return listTemplateMap;
        }
        
        /// <summary>
        /// Looks a template up by name through ContainsKey and q; for example "DocumentLibrary"
        /// returns "101". A name that is not in the table returns null.
        /// </summary>
        public static string GetListTemplateId(string value){
            RequestParameters map = SharePointConnectionBuilder.GetListTemplateMap();
            if(map.ContainsKey(value)){
                return (string)map.q(value);
            }
            return null;
        }
        
        /// <summary>
        /// Reverse lookup from id to name: a linear scan over the keys from map.q(), advanced with
        /// fo and read with fQ, comparing each stored id with the input after lowering both. For
        /// example "101" returns "DocumentLibrary". A value that passes the kn check comes back
        /// unchanged, and an id with no match returns null.
        /// </summary>
        public static string GetListTemplateName(string value){
            if(CamlHelpers.kn(value)){
                return value;
            }
            RequestParameters map = SharePointConnectionBuilder.GetListTemplateMap();
            KeyEnumerator keys = map.q();
            while(keys.fo()){
                string key = (string)keys.fQ();
                if((((string)map.q(key))).ToLower().Equals(value.ToLower())){
                    return key;
                }
            }
            return null;
        }
        /// <summary>
        /// Creates a new SharePointRequest for each call and passes it the content through a. If
        /// W() is non-null it is handed to LogErrorMessage, so it is an Exception. The result of
        /// v() is returned either way, so the caller gets that result even after an error.
        /// </summary>
        public static IDataNode2 SendRequest(ListQueryStatement statement, string content){
            SharePointRequest request = new SharePointRequest();
            request.a(content);
            if(request.W() != null) SharePointConnectionBuilder.LogErrorMessage(statement, request.W());
            return request.v();
        }
        
        
        
        /// <summary>
        /// Splits a request location into site part N, list v and remainder U. A url that passes
        /// the kn check returns the three-argument ResourceUri unchanged. An absolute http or https
        /// url, with the prefix matched case-insensitively, is split around the list name.
        /// Otherwise a list name containing "/" moves its leading segments into the site URL. A
        /// slashed list name with an empty url never reaches the split, because of the early
        /// return.
        /// </summary>
        public static ResourceUri CreateSharePointUri(string siteUrl, string listName, string url) {
            ResourceUri uri = new ResourceUri(siteUrl, listName, url);
            if(CamlHelpers.kn(url)) return uri;
            if (url.ToLower().StartsWith("http://")
                || url.ToLower().StartsWith("https://")) {
                string fullUrl = CamlHelpers.kr(url);
                string upperUrl = fullUrl.ToUpper();
                uri = new ResourceUri();
                // The list name is found with both strings upper-cased, so matching ignores case,
                // and IndexOf takes the first occurrence, even inside the host. N takes offsets 0
                // up to that index. U starts at index plus listName.Length plus 1, which skips the
                // name and the one character after it.
                uri.U = SplitHelper.O(fullUrl, upperUrl.IndexOf(listName.ToUpper()) + listName.Length + 1);
                uri.N = SplitHelper.k(fullUrl, 0, upperUrl.IndexOf(listName.ToUpper()));
                uri.v = listName;
            } else if(listName.Contains("/")) {
                string[] parts = CamlHelpers.mJ(listName, "/");
                if(parts != null && parts.Length > 0) {
                    int count = parts.Length;
                    uri = new ResourceUri();
                    uri.N = siteUrl;
                    // Adds a slash only when siteUrl lacks one, so each joined segment ends up
                    // with exactly one separator.
                    uri.N += uri.N.EndsWith("/") ? "" : "/";
                    for(int i = 0; i < count - 1; i++) {
                        uri.N += parts[i] + "/";
                    }
                    uri.v = parts[count - 1];
                    uri.U = url;
                }
            }
            return uri;
        }
        /// <summary>
        /// Clamps verbosity into four levels: 1 or less (including negatives) gives 0, 2 gives 1, 3
        /// gives 2, and anything above 3, such as 5, gives 3.
        /// </summary>
        public static int MapVerbosityToLogLevel(int verbosity) {
            if (verbosity <= 1) {
                return 0;
            } else if (verbosity == 2) {
                return 1;
            } else if (verbosity == 3) {
                return 2;
            }
            return 3;
        }
        /// <summary>
        /// Returns "" when the kn check passes on siteUrl, so CookieBuilder.b is only called with a
        /// value that failed it.
        /// </summary>
        private static string BuildSecurityCookies(string siteUrl){
            if(CamlHelpers.kn(siteUrl)) return "";
            return CookieBuilder.b(siteUrl);
        }

        private static string AppendSubsite(string siteUrl, string subsite){
            if(!CamlHelpers.kn(subsite)){
                siteUrl += siteUrl.EndsWith("/") ? subsite : "/" + subsite;
            }
            return siteUrl;
        }
        /// <summary>
        /// Short provider identifier, held as a public static field.
        /// </summary>
        public static string ProviderShortName = 
        "sps";
        /// <summary>
        /// Markup for the logfile and verbosity inputs; AllInputDefinitions appends it at the end.
        /// </summary>
        public static string LoggingInputDefinitions = "<input name=logfile      desc='Specifies a file where the request and response XML is logged.'/>"
        + "<input name=verbosity    desc='An integer describing the level of logging detail to use.'/>";
        /// <summary>
        /// Markup for the site URL, STS URL, SSO domain, user and password inputs;
        /// AllInputDefinitions begins with it.
        /// </summary>
        public static string CoreInputDefinitions = 
        "<input name=siteurl         desc='The URL to use for connecting to the SharePoint server.' required=true source='sharepoint_url' />"
            + "<input name=stsurl         desc='The STS URL to use for connecting to the SharePoint server.' source='sharepoint_stsurl' />"
            + "<input name=ssodomain      desc='Office 365 domain for OneLogin'/>"
            + "<input name=user           desc='The user to use for authenticating to the SharePoint server.' required=false source='sharepoint_user' />"
            + "<input name=password       desc='The password to use for authenticating to the SharePoint server.' required=false source='sharepoint_password' />";

        /// <summary>
        /// C# runs static field initializers in textual order, so CoreInputDefinitions and
        /// LoggingInputDefinitions must stay declared above this field. If they moved below, they
        /// would still be null here and would be concatenated as empty text.
        /// </summary>
        public static string AllInputDefinitions = CoreInputDefinitions
            + "<input name=edition        desc='The edition of sharepoint being used. Enter either SharePoint Online or SharePoint OnPremise.' />"
            + "<input name=cookies        desc='The cookies to use for authenticating to the online SharePoint server.' />"
            + "<input name=authscheme\t\t  desc='The scheme to use when authenticating to the SharePoint server.' values='BASIC,DIGEST,FORMS,NONE,NTLM,NEGOTIATE,PROPRIETARY' default='NTLM' />"
            + "<input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' />"
            + "<input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to SharePoint.' />"
            + "<input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/>"
            + "<input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/>" 
            + "<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' />"
            + "<input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' />"
            + "<input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' />"
            + "<input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' />"
            + "<input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>"
            + "<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' />"
            + "<input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' />"
            + "<input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' />"
            + "<input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' />"
            + "<input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' />"
            + "<input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC, DIGEST, PROPRIETARY, NONE, NTLM' def='BASIC' />"    
            + "<input name='proxy_authtoken'   desc='The proxy authentication token.' />"            
            + "<input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>"
            + SharePointConnectionBuilder.LoggingInputDefinitions;
        /// <summary>
        /// Single-input markup for a required library name.
        /// </summary>
        public static string LibraryInputDefinition =
            "<input name=library      desc='The name of the library on the SharePoint server.' required=true source='sharepoint_library' />";
        /// <summary>
        /// Single-input markup for a required list name.
        /// </summary>
        public static string ListInputDefinition =
            "<input name=list             desc='The name of the list on the SharePoint server.' required=true source='sharepoint_list' />";
        /// <summary>
        /// Single-input markup for a list given by name or ID.
        /// </summary>
        public static string ListNameOrIdInputDefinition =
            "<input name=list      desc='The name or ID of the list on the SharePoint server.' required=true source='sharepoint_list' />";
        /// <summary>
        /// Prefix string for operation names, held as a public static field.
        /// </summary>
        public static string OperationPrefix = "spsops";
        /// <summary>
        /// Output pattern for ToIsoDateString; the quoted 'T' is a literal separator between date
        /// and time.
        /// </summary>
        public static string IsoDateFormat = "yyyy-MM-dd'T'HH:mm:ssZ";
        /// <summary>
        /// Pattern NormalizeDateString parses with, which is why that method inserts dashes into
        /// values that have none.
        /// </summary>
        public static string SqlDateFormat = "yyyy-MM-dd HH:mm:ss";
        /// <summary>
        /// Output pattern NormalizeDateString formats with after a successful parse.
        /// </summary>
        public static string UsDateTimeFormat = "M/d/yyyy h:mm:ss tt";
        public static string ItemTitleColumn = "_item_title_";
        public static string ItemDescriptionColumn = "_item_desc_";
        /// <summary>
        /// Key whose value every Write method passes to AppendSubsite as the subsite.
        /// </summary>
        public static string SubsiteColumn = "_subsite";
        /// <summary>
        /// Comma-separated template names held as a single string; the lookup methods use
        /// listTemplateMap, not this string.
        /// </summary>
        public static string ListTemplateNames = "GenericList,DocumentLibrary,Survey,Links,Announcements,Contacts,Events,Tasks,DiscussionBoard,PictureLibrary,DataSources,WebTemplateCatalog,UserInformation,WebPartCatalog,ListTemplateCatalog,XMLForm,MasterPageCatalog,NoCodeWorkflows,WorkflowProcess,WebPageLibrary,CustomGrid,DataConnectionLibrary,WorkflowHistory,GanttTasks,Meetings,Agenda,MeetingUser,Decision,MeetingObjective,TextBox,ThingsToBring,HomePageLibrary,Posts,Comments,Categories,IssueTracking,AdminTasks";
        /// <summary>
        /// Stays null until the first GetListTemplateMap call builds the table.
        /// </summary>
        private static RequestParameters listTemplateMap = null;
    }
}
