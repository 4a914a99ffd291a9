/*
 * Turns named command arguments into connection settings for six client types, writes
 * per-connection diagnostics to a log file after a request, and supplies small conversion helpers
 * for dates, list templates, column types and item locations. The six Write methods share one
 * fixed sequence: site URL with optional subsite, timeout and credentials, then optional key=value
 * settings, an authentication code chosen from authscheme, firewall, proxy and client-certificate
 * settings, and, in four of them, raw internalconfig lines last. The matching LogDiagnostics
 * methods query the same client afterwards and write Kerberos, NTLM-user and recorded-traffic
 * lines only when a logfile argument is set. The WithException variants add the error message
 * after those lines. The one field any method assigns is the lazily built list-template table,
 * which the id and name lookups then share.
 */
using System;

namespace ODataProvider
{
  /// <summary>
  /// All members shown are static, so the class carries no per-instance state and each helper works
  /// only from its arguments and the shared template table.
  /// </summary>
  sealed class SharePointConnectionBuilder
  {
    /// <summary>
    /// Maps template names to id strings; it stays null until GetListTemplates first runs, then the
    /// same store is returned to every later lookup and nothing shown clears or replaces it.
    /// </summary>
    static NameValueStore listTemplateIds;
    /// <summary>
    /// Applies the argument set to a DocumentBatch client in a fixed order. A missing optional
    /// argument just skips its step. The order matters in two places: the edition code is sent
    /// after the authscheme code, and raw internalconfig lines come after every computed setting.
    /// An invalid SSLClientCertType throws only after all earlier settings have been sent.
    /// </summary>
    public static void WriteBaseOptions(CommandArguments args, DocumentBatch client)
    {
      // The _subsite argument is joined onto siteurl with exactly one slash between them;
      // AppendSubsite returns siteurl untouched when _subsite is empty.
      client.Js(ODataProvider.SharePointConnectionBuilder.AppendSubsite(args.GetVariable("siteurl"), args.GetVariable("_subsite")));
      // timeout is parsed as a long and narrowed with an int cast; in C#'s default unchecked
      // context a value beyond the int range wraps rather than raising an error.
      client.Jr((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("timeout")));
      // user and password are passed exactly as read, with no emptiness check, unlike most
      // optional settings further down.
      client.JX(args.GetVariable("user"));
      client.W(args.GetVariable("password"));
      string ssoDomain = args.GetVariable("ssodomain");
      int verbosity;
      string recordFile, authScheme, kerberosSpn, edition;
      bool useSso;
      string cookies, firewallServer, firewallType, proxyServer, proxyAuthScheme;
      bool proxyAuto;
      int certType;
      string certStore, certPassword, certSubject;
      int configCount, index;
      // The skip flag is reused by most of the following steps: it is true when a step's input is
      // empty, and the step is then bypassed.
      bool skip = ODataProvider.StringHelper.IsNullOrEmpty(ssoDomain);
      if (!skip)
      {
        client.JP("SSODomain=" + ssoDomain);
      }
      // ToInt gets 0 as its fallback, so a missing verbosity ends up as LogLevel=0 after
      // MapLogLevel.
      verbosity = ODataProvider.StringHelper.ToInt(args.GetVariable("verbosity"), 0);
      // Any exception raised while sending the LogLevel setting is swallowed, so the rest of the
      // configuration still runs even if the client rejects it.
      try
      {
        client.JP("LogLevel=" + ODataProvider.SharePointConnectionBuilder.MapLogLevel(verbosity));
      }
      catch (Exception)
      {
      }
      recordFile = args.GetVariable("recordtofile");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(recordFile);
      if (!skip)
      {
        // The file path is wrapped in double quotes inside the key=value line; KerberosSPN below
        // is quoted the same way, while tokens and cookies are not.
        client.JP("RecordToFile=\"" + recordFile + "\"");
      }
      // These two settings are sent unconditionally, before any authentication setting, regardless
      // of the arguments.
      client.JP("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
      client.JP("SSLIncludeCertChain=True");
      // An empty or missing authscheme becomes "none"; a given value is lower-cased first, so
      // "NTLM" and "ntlm" take the same branch.
      authScheme = !ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
      // The chain passes r basic→0, digest→1, proprietary→2, none→3, ntlm→4 and negotiate→5. forms
      // sends FormBasedAuth=True but no code, and an unrecognised value such as "kerberos" sends
      // nothing at all. With authscheme missing the default "none" yields code 3.
      skip = !authScheme.Equals("basic");
      if (!skip)
      {
        client.r(0);
      }
      else
      {
        skip = !authScheme.Equals("digest");
        if (!skip)
        {
          client.r(1);
        }
        else
        {
          skip = !authScheme.Equals("proprietary");
          if (!skip)
          {
            client.r(2);
          }
          else
          {
            skip = !authScheme.Equals("none");
            if (!skip)
            {
              client.r(3);
            }
            else
            {
              skip = !authScheme.Equals("ntlm");
              if (!skip)
              {
                client.r(4);
              }
              else
              {
                skip = !authScheme.Equals("negotiate");
                if (!skip)
                {
                  // negotiate is the only scheme that adds settings beyond its code: NTLM
                  // fallback, pre-authentication and the listed retry code follow right after code
                  // 5.
                  client.r(5);
                  client.JP("AllowNTLMFallback=True");
                  client.JP("PreAuthenticate=True");
                  client.JP("RetryErrorCodes=415");
                }
                else
                {
                  skip = !authScheme.Equals("forms");
                  if (!skip)
                  {
                    client.JP("FormBasedAuth=True");
                  }
                }
              }
            }
          }
        }
      }
      // A non-empty accesstoken is copied into the Authorization setting verbatim, with no prefix
      // added, so any scheme word has to be part of the argument itself.
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
      if (!skip)
      {
        client.JP("Authorization=" + args.GetVariable("accesstoken"));
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
      if (!skip)
      {
        // The Kerberos token is sent as given; it does not depend on authscheme, so it is sent
        // even when the scheme is not negotiate.
        client.JP("KerberosToken=" + args.GetVariable("kerberostoken"));
      }
      kerberosSpn = args.GetVariable("kerberosspn");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(kerberosSpn);
      if (!skip)
      {
        client.JP("KerberosSPN=\"" + kerberosSpn + "\"");
      }
      edition = args.GetVariable("edition");
      // edition is compared case-sensitively without lower-casing, so only the exact strings
      // "sharepointonline" and "online" enable this block; "Online" skips it.
      skip = ODataProvider.StringHelper.IsNullOrEmpty(edition) || (!edition.Equals("sharepointonline") && !edition.Equals("online"));
      if (!skip)
      {
        // usesso is read only inside this block, so for any other edition it has no effect; its
        // fallback is false.
        useSso = ODataProvider.StringHelper.ToBool(args.GetVariable("usesso"), false);
        skip = !useSso;
        if (!skip)
        {
          client.JP("SPOnlineSSO=true");
          client.JP("FollowRedirects=1");
        }
        // Code 7 is passed to r after the authscheme code whatever that scheme was, so an online
        // edition always produces two calls to r in that order.
        client.r(7);
      }
      cookies = args.GetVariable("cookies");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(cookies);
      if (!skip)
      {
        // The literal "*" asks GetSecurityCookies to compute cookies from the raw siteurl
        // argument, which does not include the subsite; any other non-empty value is passed
        // through unchanged.
        skip = !cookies.Equals("*");
        if (!skip)
        {
          cookies = ODataProvider.SharePointConnectionBuilder.GetSecurityCookies(args.GetVariable("siteurl"));
        }
        client.JP("SPOnlineSecurityCookies=" + cookies);
      }
      firewallServer = args.GetVariable("firewall_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(firewallServer);
      if (!skip)
      {
        // Firewall settings are applied only when firewall_server is non-empty; s() is called
        // first, then host, port, user and password.
        client.s();
        client.b(args.GetVariable("firewall_server"));
        // The port goes through the same long parse and int narrowing as the timeout.
        client.Y((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("firewall_port")));
        client.c(args.GetVariable("firewall_user"));
        client.i(args.GetVariable("firewall_password"));
        // firewall_type is upper-cased, so matching ignores case: TUNNEL→1, SOCKS4→2, SOCKS5→3,
        // and any other value, including NONE, passes no type code to X.
        firewallType = args.GetVariable("firewall_type").ToUpper();
        skip = !firewallType.Equals("TUNNEL");
        if (!skip)
        {
          client.X(1);
        }
        else
        {
          skip = !firewallType.Equals("SOCKS4");
          if (!skip)
          {
            client.X(2);
          }
          else
          {
            skip = !firewallType.Equals("SOCKS5");
            if (!skip)
            {
              client.X(3);
            }
          }
        }
      }
      proxyServer = args.GetVariable("proxy_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(proxyServer);
      if (!skip)
      {
        // Explicit proxy settings are used only when proxy_server is non-empty, and in that case
        // proxy_auto is never read. X() runs before host, port, credentials and SSL type are set.
        client.X();
        client.q(args.GetVariable("proxy_server"));
        client.P((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("proxy_port")));
        client.Z(args.GetVariable("proxy_user"));
        client.u(args.GetVariable("proxy_password"));
        // GetProxySslType reads the first proxy_ssltype value: auto 0, always 1, never 2, tunnel
        // 3, and anything else 0.
        client.a(ODataProvider.SharePointConnectionBuilder.GetProxySslType(args));
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_exceptions"));
        if (!skip)
        {
          // The exception list is passed through untouched; its separator format is whatever the
          // caller supplied.
          client.JP("ProxyExceptionsList=" + args.GetVariable("proxy_exceptions"));
        }
        // Unlike the main authscheme, an empty proxy_authscheme stays "" and matches none of the
        // branches below, so no proxy scheme code is passed; "none" must be given explicitly to
        // get code 3.
        proxyAuthScheme = "";
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_authscheme"));
        if (!skip)
        {
          proxyAuthScheme = args.GetVariable("proxy_authscheme").ToLower();
        }
        // The proxy codes use the same numbering as the main scheme, basic 0 through negotiate 5,
        // but negotiate adds no extra settings here and there is no forms branch.
        skip = !proxyAuthScheme.Equals("basic");
        if (!skip)
        {
          client.T(0);
        }
        else
        {
          skip = !proxyAuthScheme.Equals("digest");
          if (!skip)
          {
            client.T(1);
          }
          else
          {
            skip = !proxyAuthScheme.Equals("proprietary");
            if (!skip)
            {
              client.T(2);
            }
            else
            {
              skip = !proxyAuthScheme.Equals("none");
              if (!skip)
              {
                client.T(3);
              }
              else
              {
                skip = !proxyAuthScheme.Equals("ntlm");
                if (!skip)
                {
                  client.T(4);
                }
                else
                {
                  skip = !proxyAuthScheme.Equals("negotiate");
                  if (!skip)
                  {
                    client.T(5);
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        // proxy_auto is consulted only when no proxy_server was given; a present value is read
        // with ToBool and a false fallback, so an unreadable value passes false to m.
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_auto"));
        if (!skip)
        {
          proxyAuto = ODataProvider.StringHelper.ToBool(args.GetVariable("proxy_auto"), false);
          client.m(proxyAuto);
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCert"));
      if (!skip)
      {
        // WY resolves SSLClientCertType to an int; a result of -1 is rejected with a
        // ClientException that quotes the raw argument value.
        certType = ODataProvider.StringHelper.WY(args.GetVariable("SSLClientCertType"));
        certStore = args.GetVariable("SSLClientCert");
        // A missing password becomes the empty string, and on the next line a missing subject
        // becomes "*".
        certPassword = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertPassword")) ? "" : args.GetVariable("SSLClientCertPassword");
        certSubject = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertSubject")) ? "*" : args.GetVariable("SSLClientCertSubject");
        // The throw happens after authentication, firewall and proxy settings were already sent,
        // so a failing call leaves the client partly configured.
        skip = !(certType == -1);
        if (!skip)
        {
          throw new ODataProvider.ClientException("The SSLClientCertType value '" + args.GetVariable("SSLClientCertType") + "' is invalid.");
        }
        client.u(certType, certStore, certPassword, certSubject);
      }
      // GetVariableIndex's result is used as the number of internalconfig entries; zero or less
      // skips the loop. Each entry is sent as written, after every computed setting, so with a
      // count of 2 entries 0 and 1 are the last two lines sent, in that order.
      skip = args.GetVariableIndex("internalconfig") <= 0;
      if (!skip)
      {
        configCount = args.GetVariableIndex("internalconfig");
        for (index = 0; index < configCount; index++)
        {
          client.JP(args.GetVariableAt("internalconfig", index));
        }
      }
    }
    /// <summary>
    /// Runs the same sequence as WriteBaseOptions against a DirectoryBatch, using that type's own
    /// setter names; settings, defaults, codes, order and the closing internalconfig loop are all
    /// identical.
    /// </summary>
    public static void WriteOptionsPrefixed(CommandArguments args, DirectoryBatch client)
    {
      // pq receives the subsite-joined URL; pu, pl and X then take timeout, user and password in
      // the same order as the base writer.
      client.pq(ODataProvider.SharePointConnectionBuilder.AppendSubsite(args.GetVariable("siteurl"), args.GetVariable("_subsite")));
      client.pu((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("timeout")));
      client.pl(args.GetVariable("user"));
      client.X(args.GetVariable("password"));
      string ssoDomain = args.GetVariable("ssodomain");
      int verbosity;
      string recordFile, authScheme, kerberosSpn, edition;
      bool useSso;
      string cookies, firewallServer, firewallType, proxyServer, proxyAuthScheme;
      bool proxyAuto;
      int certType;
      string certStore, certPassword, certSubject;
      int configCount, index;
      bool skip = ODataProvider.StringHelper.IsNullOrEmpty(ssoDomain);
      if (!skip)
      {
        client.pv("SSODomain=" + ssoDomain);
      }
      // A non-integer or missing verbosity falls back to 0 here as well, giving LogLevel=0.
      verbosity = ODataProvider.StringHelper.ToInt(args.GetVariable("verbosity"), 0);
      try
      {
        client.pv("LogLevel=" + ODataProvider.SharePointConnectionBuilder.MapLogLevel(verbosity));
      }
      catch (Exception)
      {
      }
      recordFile = args.GetVariable("recordtofile");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(recordFile);
      if (!skip)
      {
        client.pv("RecordToFile=\"" + recordFile + "\"");
      }
      client.pv("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
      client.pv("SSLIncludeCertChain=True");
      authScheme = !ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
      // The scheme codes go to O in this writer, with the same string-to-number table: basic 0
      // through negotiate 5.
      skip = !authScheme.Equals("basic");
      if (!skip)
      {
        client.O(0);
      }
      else
      {
        skip = !authScheme.Equals("digest");
        if (!skip)
        {
          client.O(1);
        }
        else
        {
          skip = !authScheme.Equals("proprietary");
          if (!skip)
          {
            client.O(2);
          }
          else
          {
            skip = !authScheme.Equals("none");
            if (!skip)
            {
              client.O(3);
            }
            else
            {
              skip = !authScheme.Equals("ntlm");
              if (!skip)
              {
                client.O(4);
              }
              else
              {
                skip = !authScheme.Equals("negotiate");
                if (!skip)
                {
                  client.O(5);
                  client.pv("AllowNTLMFallback=True");
                  client.pv("PreAuthenticate=True");
                  client.pv("RetryErrorCodes=415");
                }
                else
                {
                  skip = !authScheme.Equals("forms");
                  if (!skip)
                  {
                    client.pv("FormBasedAuth=True");
                  }
                }
              }
            }
          }
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
      if (!skip)
      {
        client.pv("Authorization=" + args.GetVariable("accesstoken"));
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
      if (!skip)
      {
        client.pv("KerberosToken=" + args.GetVariable("kerberostoken"));
      }
      kerberosSpn = args.GetVariable("kerberosspn");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(kerberosSpn);
      if (!skip)
      {
        client.pv("KerberosSPN=\"" + kerberosSpn + "\"");
      }
      edition = args.GetVariable("edition");
      // Only the exact lower-case edition strings qualify; anything else, including a missing
      // value, leaves O without code 7.
      skip = ODataProvider.StringHelper.IsNullOrEmpty(edition) || (!edition.Equals("sharepointonline") && !edition.Equals("online"));
      if (!skip)
      {
        useSso = ODataProvider.StringHelper.ToBool(args.GetVariable("usesso"), false);
        skip = !useSso;
        if (!skip)
        {
          client.pv("SPOnlineSSO=true");
          client.pv("FollowRedirects=1");
        }
        // O receives 7 after whatever scheme code was sent above, matching the base writer's
        // order.
        client.O(7);
      }
      cookies = args.GetVariable("cookies");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(cookies);
      if (!skip)
      {
        skip = !cookies.Equals("*");
        if (!skip)
        {
          // Cookies for "*" are derived from the raw siteurl, not the URL joined with _subsite.
          cookies = ODataProvider.SharePointConnectionBuilder.GetSecurityCookies(args.GetVariable("siteurl"));
        }
        client.pv("SPOnlineSecurityCookies=" + cookies);
      }
      firewallServer = args.GetVariable("firewall_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(firewallServer);
      if (!skip)
      {
        // s() precedes the firewall host Y, port u, user q and password a; W then takes the type
        // code.
        client.s();
        client.Y(args.GetVariable("firewall_server"));
        client.u((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("firewall_port")));
        client.q(args.GetVariable("firewall_user"));
        client.a(args.GetVariable("firewall_password"));
        firewallType = args.GetVariable("firewall_type").ToUpper();
        skip = !firewallType.Equals("TUNNEL");
        if (!skip)
        {
          client.W(1);
        }
        else
        {
          skip = !firewallType.Equals("SOCKS4");
          if (!skip)
          {
            client.W(2);
          }
          else
          {
            skip = !firewallType.Equals("SOCKS5");
            if (!skip)
            {
              client.W(3);
            }
          }
        }
      }
      proxyServer = args.GetVariable("proxy_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(proxyServer);
      if (!skip)
      {
        // c() precedes the proxy host, port, credentials and SSL type, mirroring X() in the base
        // writer.
        client.c();
        client.pn(args.GetVariable("proxy_server"));
        client.pW((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("proxy_port")));
        client.pY(args.GetVariable("proxy_user"));
        client.pS(args.GetVariable("proxy_password"));
        client.pB(ODataProvider.SharePointConnectionBuilder.GetProxySslType(args));
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_exceptions"));
        if (!skip)
        {
          client.pv("ProxyExceptionsList=" + args.GetVariable("proxy_exceptions"));
        }
        // As in the base writer, a missing proxy_authscheme leaves pO uncalled rather than
        // defaulting to "none".
        proxyAuthScheme = "";
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_authscheme"));
        if (!skip)
        {
          proxyAuthScheme = args.GetVariable("proxy_authscheme").ToLower();
        }
        skip = !proxyAuthScheme.Equals("basic");
        if (!skip)
        {
          client.pO(0);
        }
        else
        {
          skip = !proxyAuthScheme.Equals("digest");
          if (!skip)
          {
            client.pO(1);
          }
          else
          {
            skip = !proxyAuthScheme.Equals("proprietary");
            if (!skip)
            {
              client.pO(2);
            }
            else
            {
              skip = !proxyAuthScheme.Equals("none");
              if (!skip)
              {
                client.pO(3);
              }
              else
              {
                skip = !proxyAuthScheme.Equals("ntlm");
                if (!skip)
                {
                  client.pO(4);
                }
                else
                {
                  skip = !proxyAuthScheme.Equals("negotiate");
                  if (!skip)
                  {
                    client.pO(5);
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_auto"));
        if (!skip)
        {
          proxyAuto = ODataProvider.StringHelper.ToBool(args.GetVariable("proxy_auto"), false);
          client.pp(proxyAuto);
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCert"));
      if (!skip)
      {
        certType = ODataProvider.StringHelper.WY(args.GetVariable("SSLClientCertType"));
        certStore = args.GetVariable("SSLClientCert");
        certPassword = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertPassword")) ? "" : args.GetVariable("SSLClientCertPassword");
        certSubject = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertSubject")) ? "*" : args.GetVariable("SSLClientCertSubject");
        // A cert type of -1 throws before O is called with the certificate values, so none of them
        // reach the client.
        skip = !(certType == -1);
        if (!skip)
        {
          throw new ODataProvider.ClientException("The SSLClientCertType value '" + args.GetVariable("SSLClientCertType") + "' is invalid.");
        }
        client.O(certType, certStore, certPassword, certSubject);
      }
      // The raw internalconfig lines are again sent last, after all computed settings.
      skip = args.GetVariableIndex("internalconfig") <= 0;
      if (!skip)
      {
        configCount = args.GetVariableIndex("internalconfig");
        for (index = 0; index < configCount; index++)
        {
          client.pv(args.GetVariableAt("internalconfig", index));
        }
      }
    }
    /// <summary>
    /// Same sequence for IOptionWriterPublic clients, with one addition: DateInUtc=TRUE is sent
    /// after the client-certificate step and before the internalconfig lines, so a raw line naming
    /// DateInUtc is sent after it.
    /// </summary>
    public static void WriteOptionsPublic(CommandArguments args, IOptionWriterPublic client)
    {
      // Pg, Pi, PR and Pt take the URL, timeout, user and password in the same order as the other
      // writers.
      client.Pg(ODataProvider.SharePointConnectionBuilder.AppendSubsite(args.GetVariable("siteurl"), args.GetVariable("_subsite")));
      client.Pi((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("timeout")));
      client.PR(args.GetVariable("user"));
      client.Pt(args.GetVariable("password"));
      string ssoDomain = args.GetVariable("ssodomain");
      int verbosity;
      string recordFile, authScheme, kerberosSpn, edition;
      bool useSso;
      string cookies, firewallServer, firewallType, proxyServer, proxyAuthScheme;
      bool proxyAuto;
      int certType;
      string certStore, certPassword, certSubject;
      int configCount, index;
      bool skip = ODataProvider.StringHelper.IsNullOrEmpty(ssoDomain);
      if (!skip)
      {
        client.Pe("SSODomain=" + ssoDomain);
      }
      verbosity = ODataProvider.StringHelper.ToInt(args.GetVariable("verbosity"), 0);
      try
      {
        client.Pe("LogLevel=" + ODataProvider.SharePointConnectionBuilder.MapLogLevel(verbosity));
      }
      catch (Exception)
      {
      }
      recordFile = args.GetVariable("recordtofile");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(recordFile);
      if (!skip)
      {
        client.Pe("RecordToFile=\"" + recordFile + "\"");
      }
      client.Pe("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
      client.Pe("SSLIncludeCertChain=True");
      // Missing authscheme defaults to "none", so P receives 3 unless another scheme is named.
      authScheme = !ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
      skip = !authScheme.Equals("basic");
      if (!skip)
      {
        client.P(0);
      }
      else
      {
        skip = !authScheme.Equals("digest");
        if (!skip)
        {
          client.P(1);
        }
        else
        {
          skip = !authScheme.Equals("proprietary");
          if (!skip)
          {
            client.P(2);
          }
          else
          {
            skip = !authScheme.Equals("none");
            if (!skip)
            {
              client.P(3);
            }
            else
            {
              skip = !authScheme.Equals("ntlm");
              if (!skip)
              {
                client.P(4);
              }
              else
              {
                skip = !authScheme.Equals("negotiate");
                if (!skip)
                {
                  client.P(5);
                  client.Pe("AllowNTLMFallback=True");
                  client.Pe("PreAuthenticate=True");
                  client.Pe("RetryErrorCodes=415");
                }
                else
                {
                  skip = !authScheme.Equals("forms");
                  if (!skip)
                  {
                    client.Pe("FormBasedAuth=True");
                  }
                }
              }
            }
          }
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
      if (!skip)
      {
        client.Pe("Authorization=" + args.GetVariable("accesstoken"));
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
      if (!skip)
      {
        client.Pe("KerberosToken=" + args.GetVariable("kerberostoken"));
      }
      kerberosSpn = args.GetVariable("kerberosspn");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(kerberosSpn);
      if (!skip)
      {
        client.Pe("KerberosSPN=\"" + kerberosSpn + "\"");
      }
      edition = args.GetVariable("edition");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(edition) || (!edition.Equals("sharepointonline") && !edition.Equals("online"));
      if (!skip)
      {
        useSso = ODataProvider.StringHelper.ToBool(args.GetVariable("usesso"), false);
        skip = !useSso;
        if (!skip)
        {
          client.Pe("SPOnlineSSO=true");
          client.Pe("FollowRedirects=1");
        }
        // P receives 7 for an online edition, after any scheme code.
        client.P(7);
      }
      cookies = args.GetVariable("cookies");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(cookies);
      if (!skip)
      {
        skip = !cookies.Equals("*");
        if (!skip)
        {
          cookies = ODataProvider.SharePointConnectionBuilder.GetSecurityCookies(args.GetVariable("siteurl"));
        }
        client.Pe("SPOnlineSecurityCookies=" + cookies);
      }
      firewallServer = args.GetVariable("firewall_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(firewallServer);
      if (!skip)
      {
        // Y() is called before the firewall host, port and credentials; m then receives the type
        // code 1, 2 or 3.
        client.Y();
        client.F(args.GetVariable("firewall_server"));
        client.O((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("firewall_port")));
        client.s(args.GetVariable("firewall_user"));
        client.W(args.GetVariable("firewall_password"));
        firewallType = args.GetVariable("firewall_type").ToUpper();
        skip = !firewallType.Equals("TUNNEL");
        if (!skip)
        {
          client.m(1);
        }
        else
        {
          skip = !firewallType.Equals("SOCKS4");
          if (!skip)
          {
            client.m(2);
          }
          else
          {
            skip = !firewallType.Equals("SOCKS5");
            if (!skip)
            {
              client.m(3);
            }
          }
        }
      }
      proxyServer = args.GetVariable("proxy_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(proxyServer);
      if (!skip)
      {
        // h() precedes the proxy host PA and the rest of the proxy settings.
        client.h();
        client.PA(args.GetVariable("proxy_server"));
        client.PW((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("proxy_port")));
        client.Ps(args.GetVariable("proxy_user"));
        client.PF(args.GetVariable("proxy_password"));
        client.PO(ODataProvider.SharePointConnectionBuilder.GetProxySslType(args));
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_exceptions"));
        if (!skip)
        {
          client.Pe("ProxyExceptionsList=" + args.GetVariable("proxy_exceptions"));
        }
        proxyAuthScheme = "";
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_authscheme"));
        if (!skip)
        {
          proxyAuthScheme = args.GetVariable("proxy_authscheme").ToLower();
        }
        skip = !proxyAuthScheme.Equals("basic");
        if (!skip)
        {
          client.PP(0);
        }
        else
        {
          skip = !proxyAuthScheme.Equals("digest");
          if (!skip)
          {
            client.PP(1);
          }
          else
          {
            skip = !proxyAuthScheme.Equals("proprietary");
            if (!skip)
            {
              client.PP(2);
            }
            else
            {
              skip = !proxyAuthScheme.Equals("none");
              if (!skip)
              {
                client.PP(3);
              }
              else
              {
                skip = !proxyAuthScheme.Equals("ntlm");
                if (!skip)
                {
                  client.PP(4);
                }
                else
                {
                  skip = !proxyAuthScheme.Equals("negotiate");
                  if (!skip)
                  {
                    client.PP(5);
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_auto"));
        if (!skip)
        {
          proxyAuto = ODataProvider.StringHelper.ToBool(args.GetVariable("proxy_auto"), false);
          // Pm receives the parsed proxy_auto flag only when no proxy_server was given.
          client.Pm(proxyAuto);
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCert"));
      if (!skip)
      {
        certType = ODataProvider.StringHelper.WY(args.GetVariable("SSLClientCertType"));
        certStore = args.GetVariable("SSLClientCert");
        certPassword = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertPassword")) ? "" : args.GetVariable("SSLClientCertPassword");
        certSubject = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertSubject")) ? "*" : args.GetVariable("SSLClientCertSubject");
        skip = !(certType == -1);
        if (!skip)
        {
          throw new ODataProvider.ClientException("The SSLClientCertType value '" + args.GetVariable("SSLClientCertType") + "' is invalid.");
        }
        // c gets the resolved type, store, password and subject in that order.
        client.c(certType, certStore, certPassword, certSubject);
      }
      // This setting is not tied to any argument; of the six writers only this one sends it.
      client.Pe("DateInUtc=TRUE");
      skip = args.GetVariableIndex("internalconfig") <= 0;
      if (!skip)
      {
        configCount = args.GetVariableIndex("internalconfig");
        for (index = 0; index < configCount; index++)
        {
          client.Pe(args.GetVariableAt("internalconfig", index));
        }
      }
    }
    /// <summary>
    /// Same sequence for IOptionWriterGc clients, except at the end: SSLIncludeCertChain is sent
    /// after the certificate step instead of right after UserAgent, followed by
    /// SynchronizeEvents=false and an optional UseManagedSecurityAPI flag, all before the
    /// internalconfig lines.
    /// </summary>
    public static void WriteOptionsGc(CommandArguments args, IOptionWriterGc client)
    {
      client.Gy(ODataProvider.SharePointConnectionBuilder.AppendSubsite(args.GetVariable("siteurl"), args.GetVariable("_subsite")));
      client.GQ((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("timeout")));
      client.Gt(args.GetVariable("user"));
      client.GG(args.GetVariable("password"));
      string ssoDomain = args.GetVariable("ssodomain");
      int verbosity;
      string recordFile, authScheme, kerberosSpn, edition;
      bool useSso;
      string cookies, firewallServer, firewallType, proxyServer, proxyAuthScheme;
      bool proxyAuto;
      int certType;
      // useManagedApi exists only in this writer, for the UseManagedSecurityAPI argument read near
      // the end.
      string certStore, certPassword, certSubject, useManagedApi;
      int configCount, index;
      bool skip = ODataProvider.StringHelper.IsNullOrEmpty(ssoDomain);
      if (!skip)
      {
        client.Gc("SSODomain=" + ssoDomain);
      }
      verbosity = ODataProvider.StringHelper.ToInt(args.GetVariable("verbosity"), 0);
      try
      {
        client.Gc("LogLevel=" + ODataProvider.SharePointConnectionBuilder.MapLogLevel(verbosity));
      }
      catch (Exception)
      {
      }
      recordFile = args.GetVariable("recordtofile");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(recordFile);
      if (!skip)
      {
        client.Gc("RecordToFile=\"" + recordFile + "\"");
      }
      // Only UserAgent is sent at this point; the certificate-chain setting is deferred to after
      // the certificate step.
      client.Gc("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
      authScheme = !ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
      skip = !authScheme.Equals("basic");
      if (!skip)
      {
        client.G(0);
      }
      else
      {
        skip = !authScheme.Equals("digest");
        if (!skip)
        {
          client.G(1);
        }
        else
        {
          skip = !authScheme.Equals("proprietary");
          if (!skip)
          {
            client.G(2);
          }
          else
          {
            skip = !authScheme.Equals("none");
            if (!skip)
            {
              client.G(3);
            }
            else
            {
              skip = !authScheme.Equals("ntlm");
              if (!skip)
              {
                client.G(4);
              }
              else
              {
                skip = !authScheme.Equals("negotiate");
                if (!skip)
                {
                  client.G(5);
                  client.Gc("AllowNTLMFallback=True");
                  client.Gc("PreAuthenticate=True");
                  client.Gc("RetryErrorCodes=415");
                }
                else
                {
                  skip = !authScheme.Equals("forms");
                  if (!skip)
                  {
                    client.Gc("FormBasedAuth=True");
                  }
                }
              }
            }
          }
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
      if (!skip)
      {
        client.Gc("Authorization=" + args.GetVariable("accesstoken"));
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
      if (!skip)
      {
        client.Gc("KerberosToken=" + args.GetVariable("kerberostoken"));
      }
      kerberosSpn = args.GetVariable("kerberosspn");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(kerberosSpn);
      if (!skip)
      {
        client.Gc("KerberosSPN=\"" + kerberosSpn + "\"");
      }
      edition = args.GetVariable("edition");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(edition) || (!edition.Equals("sharepointonline") && !edition.Equals("online"));
      if (!skip)
      {
        useSso = ODataProvider.StringHelper.ToBool(args.GetVariable("usesso"), false);
        skip = !useSso;
        if (!skip)
        {
          client.Gc("SPOnlineSSO=true");
          client.Gc("FollowRedirects=1");
        }
        // G receives 7 for an online edition after the scheme code.
        client.G(7);
      }
      cookies = args.GetVariable("cookies");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(cookies);
      if (!skip)
      {
        skip = !cookies.Equals("*");
        if (!skip)
        {
          cookies = ODataProvider.SharePointConnectionBuilder.GetSecurityCookies(args.GetVariable("siteurl"));
        }
        client.Gc("SPOnlineSecurityCookies=" + cookies);
      }
      firewallServer = args.GetVariable("firewall_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(firewallServer);
      if (!skip)
      {
        // q() precedes the firewall host j, port Z, user GH and password N; K then takes the type
        // code.
        client.q();
        client.j(args.GetVariable("firewall_server"));
        client.Z((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("firewall_port")));
        client.GH(args.GetVariable("firewall_user"));
        client.N(args.GetVariable("firewall_password"));
        firewallType = args.GetVariable("firewall_type").ToUpper();
        skip = !firewallType.Equals("TUNNEL");
        if (!skip)
        {
          client.K(1);
        }
        else
        {
          skip = !firewallType.Equals("SOCKS4");
          if (!skip)
          {
            client.K(2);
          }
          else
          {
            skip = !firewallType.Equals("SOCKS5");
            if (!skip)
            {
              client.K(3);
            }
          }
        }
      }
      proxyServer = args.GetVariable("proxy_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(proxyServer);
      if (!skip)
      {
        // h() precedes the proxy host Ge and the remaining proxy settings.
        client.h();
        client.Ge(args.GetVariable("proxy_server"));
        client.Gf((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("proxy_port")));
        client.Gw(args.GetVariable("proxy_user"));
        client.GR(args.GetVariable("proxy_password"));
        client.Gl(ODataProvider.SharePointConnectionBuilder.GetProxySslType(args));
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_exceptions"));
        if (!skip)
        {
          client.Gc("ProxyExceptionsList=" + args.GetVariable("proxy_exceptions"));
        }
        proxyAuthScheme = "";
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_authscheme"));
        if (!skip)
        {
          proxyAuthScheme = args.GetVariable("proxy_authscheme").ToLower();
        }
        skip = !proxyAuthScheme.Equals("basic");
        if (!skip)
        {
          client.Gb(0);
        }
        else
        {
          skip = !proxyAuthScheme.Equals("digest");
          if (!skip)
          {
            client.Gb(1);
          }
          else
          {
            skip = !proxyAuthScheme.Equals("proprietary");
            if (!skip)
            {
              client.Gb(2);
            }
            else
            {
              skip = !proxyAuthScheme.Equals("none");
              if (!skip)
              {
                client.Gb(3);
              }
              else
              {
                skip = !proxyAuthScheme.Equals("ntlm");
                if (!skip)
                {
                  client.Gb(4);
                }
                else
                {
                  skip = !proxyAuthScheme.Equals("negotiate");
                  if (!skip)
                  {
                    client.Gb(5);
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_auto"));
        if (!skip)
        {
          proxyAuto = ODataProvider.StringHelper.ToBool(args.GetVariable("proxy_auto"), false);
          client.Ga(proxyAuto);
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCert"));
      if (!skip)
      {
        certType = ODataProvider.StringHelper.WY(args.GetVariable("SSLClientCertType"));
        certStore = args.GetVariable("SSLClientCert");
        certPassword = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertPassword")) ? "" : args.GetVariable("SSLClientCertPassword");
        certSubject = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertSubject")) ? "*" : args.GetVariable("SSLClientCertSubject");
        skip = !(certType == -1);
        if (!skip)
        {
          throw new ODataProvider.ClientException("The SSLClientCertType value '" + args.GetVariable("SSLClientCertType") + "' is invalid.");
        }
        // q is called here with four certificate arguments, a different overload from the
        // no-argument q() used before the firewall settings.
        client.q(certType, certStore, certPassword, certSubject);
      }
      // These two settings are sent unconditionally, after the certificate step and before any
      // internalconfig line.
      client.Gc("SynchronizeEvents=false");
      client.Gc("SSLIncludeCertChain=True");
      useManagedApi = args.GetVariable("UseManagedSecurityAPI");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(useManagedApi);
      if (!skip)
      {
        // The argument is normalised through ToBool with a false fallback and concatenated as a C#
        // bool, which prints as "True" or "False".
        client.Gc("UseManagedSecurityAPI=" + ODataProvider.StringHelper.ToBool(useManagedApi, false));
      }
      // Raw lines come last, after the Gc-only settings above.
      skip = args.GetVariableIndex("internalconfig") <= 0;
      if (!skip)
      {
        configCount = args.GetVariableIndex("internalconfig");
        for (index = 0; index < configCount; index++)
        {
          client.Gc(args.GetVariableAt("internalconfig", index));
        }
      }
    }
    /// <summary>
    /// Same sequence for IOptionWriterBy clients, ending after the client-certificate step: this
    /// writer sends no internalconfig lines, so raw settings given in that argument are not applied
    /// here.
    /// </summary>
    public static void WriteOptionsBy(CommandArguments args, IOptionWriterBy client)
    {
      // BJ, Bv, BS and BE take URL, timeout, user and password.
      client.BJ(ODataProvider.SharePointConnectionBuilder.AppendSubsite(args.GetVariable("siteurl"), args.GetVariable("_subsite")));
      client.Bv((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("timeout")));
      client.BS(args.GetVariable("user"));
      client.BE(args.GetVariable("password"));
      string ssoDomain = args.GetVariable("ssodomain");
      int verbosity;
      string recordFile, authScheme, kerberosSpn, edition;
      bool useSso;
      string cookies, firewallServer, firewallType, proxyServer, proxyAuthScheme;
      bool proxyAuto;
      int certType;
      string certStore, certPassword, certSubject;
      bool skip = ODataProvider.StringHelper.IsNullOrEmpty(ssoDomain);
      if (!skip)
      {
        client.By("SSODomain=" + ssoDomain);
      }
      verbosity = ODataProvider.StringHelper.ToInt(args.GetVariable("verbosity"), 0);
      try
      {
        client.By("LogLevel=" + ODataProvider.SharePointConnectionBuilder.MapLogLevel(verbosity));
      }
      catch (Exception)
      {
      }
      recordFile = args.GetVariable("recordtofile");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(recordFile);
      if (!skip)
      {
        client.By("RecordToFile=\"" + recordFile + "\"");
      }
      client.By("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
      client.By("SSLIncludeCertChain=True");
      authScheme = !ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
      skip = !authScheme.Equals("basic");
      if (!skip)
      {
        // Scheme codes go to RB in this writer, numbered as in the others.
        client.RB(0);
      }
      else
      {
        skip = !authScheme.Equals("digest");
        if (!skip)
        {
          client.RB(1);
        }
        else
        {
          skip = !authScheme.Equals("proprietary");
          if (!skip)
          {
            client.RB(2);
          }
          else
          {
            skip = !authScheme.Equals("none");
            if (!skip)
            {
              client.RB(3);
            }
            else
            {
              skip = !authScheme.Equals("ntlm");
              if (!skip)
              {
                client.RB(4);
              }
              else
              {
                skip = !authScheme.Equals("negotiate");
                if (!skip)
                {
                  client.RB(5);
                  client.By("AllowNTLMFallback=True");
                  client.By("PreAuthenticate=True");
                  client.By("RetryErrorCodes=415");
                }
                else
                {
                  skip = !authScheme.Equals("forms");
                  if (!skip)
                  {
                    client.By("FormBasedAuth=True");
                  }
                }
              }
            }
          }
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
      if (!skip)
      {
        client.By("Authorization=" + args.GetVariable("accesstoken"));
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
      if (!skip)
      {
        client.By("KerberosToken=" + args.GetVariable("kerberostoken"));
      }
      kerberosSpn = args.GetVariable("kerberosspn");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(kerberosSpn);
      if (!skip)
      {
        client.By("KerberosSPN=\"" + kerberosSpn + "\"");
      }
      edition = args.GetVariable("edition");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(edition) || (!edition.Equals("sharepointonline") && !edition.Equals("online"));
      if (!skip)
      {
        useSso = ODataProvider.StringHelper.ToBool(args.GetVariable("usesso"), false);
        skip = !useSso;
        if (!skip)
        {
          client.By("SPOnlineSSO=true");
          client.By("FollowRedirects=1");
        }
        // RB receives 7 for an online edition after the scheme code.
        client.RB(7);
      }
      cookies = args.GetVariable("cookies");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(cookies);
      if (!skip)
      {
        skip = !cookies.Equals("*");
        if (!skip)
        {
          cookies = ODataProvider.SharePointConnectionBuilder.GetSecurityCookies(args.GetVariable("siteurl"));
        }
        client.By("SPOnlineSecurityCookies=" + cookies);
      }
      firewallServer = args.GetVariable("firewall_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(firewallServer);
      if (!skip)
      {
        // a() precedes the firewall host Rz, port Bx, user BU and password Bw; Rp then takes the
        // type code.
        client.a();
        client.Rz(args.GetVariable("firewall_server"));
        client.Bx((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("firewall_port")));
        client.BU(args.GetVariable("firewall_user"));
        client.Bw(args.GetVariable("firewall_password"));
        firewallType = args.GetVariable("firewall_type").ToUpper();
        skip = !firewallType.Equals("TUNNEL");
        if (!skip)
        {
          client.Rp(1);
        }
        else
        {
          skip = !firewallType.Equals("SOCKS4");
          if (!skip)
          {
            client.Rp(2);
          }
          else
          {
            skip = !firewallType.Equals("SOCKS5");
            if (!skip)
            {
              client.Rp(3);
            }
          }
        }
      }
      proxyServer = args.GetVariable("proxy_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(proxyServer);
      if (!skip)
      {
        // c() precedes the proxy host BH and the remaining proxy settings.
        client.c();
        client.BH(args.GetVariable("proxy_server"));
        client.BI((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("proxy_port")));
        client.BD(args.GetVariable("proxy_user"));
        client.BC(args.GetVariable("proxy_password"));
        client.BQ(ODataProvider.SharePointConnectionBuilder.GetProxySslType(args));
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_exceptions"));
        if (!skip)
        {
          client.By("ProxyExceptionsList=" + args.GetVariable("proxy_exceptions"));
        }
        proxyAuthScheme = "";
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_authscheme"));
        if (!skip)
        {
          proxyAuthScheme = args.GetVariable("proxy_authscheme").ToLower();
        }
        skip = !proxyAuthScheme.Equals("basic");
        if (!skip)
        {
          client.BL(0);
        }
        else
        {
          skip = !proxyAuthScheme.Equals("digest");
          if (!skip)
          {
            client.BL(1);
          }
          else
          {
            skip = !proxyAuthScheme.Equals("proprietary");
            if (!skip)
            {
              client.BL(2);
            }
            else
            {
              skip = !proxyAuthScheme.Equals("none");
              if (!skip)
              {
                client.BL(3);
              }
              else
              {
                skip = !proxyAuthScheme.Equals("ntlm");
                if (!skip)
                {
                  client.BL(4);
                }
                else
                {
                  skip = !proxyAuthScheme.Equals("negotiate");
                  if (!skip)
                  {
                    client.BL(5);
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_auto"));
        if (!skip)
        {
          proxyAuto = ODataProvider.StringHelper.ToBool(args.GetVariable("proxy_auto"), false);
          client.BA(proxyAuto);
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCert"));
      if (!skip)
      {
        certType = ODataProvider.StringHelper.WY(args.GetVariable("SSLClientCertType"));
        certStore = args.GetVariable("SSLClientCert");
        certPassword = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertPassword")) ? "" : args.GetVariable("SSLClientCertPassword");
        certSubject = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertSubject")) ? "*" : args.GetVariable("SSLClientCertSubject");
        skip = !(certType == -1);
        if (!skip)
        {
          throw new ODataProvider.ClientException("The SSLClientCertType value '" + args.GetVariable("SSLClientCertType") + "' is invalid.");
        }
        // The certificate step is the last thing this writer does.
        client.r(certType, certStore, certPassword, certSubject);
      }
    }
    /// <summary>
    /// Same ordered sequence for IOptionWriterJs clients; like WriteOptionsBy it stops after the
    /// certificate step and sends no internalconfig lines.
    /// </summary>
    public static void WriteOptionsJs(CommandArguments args, IOptionWriterJs client)
    {
      // Z, a, Jr and c take URL, timeout, user and password here.
      client.Z(ODataProvider.SharePointConnectionBuilder.AppendSubsite(args.GetVariable("siteurl"), args.GetVariable("_subsite")));
      client.a((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("timeout")));
      client.Jr(args.GetVariable("user"));
      client.c(args.GetVariable("password"));
      string ssoDomain = args.GetVariable("ssodomain");
      int verbosity;
      string recordFile, authScheme, kerberosSpn, edition;
      bool useSso;
      string cookies, firewallServer, firewallType, proxyServer, proxyAuthScheme;
      bool proxyAuto;
      int certType;
      string certStore, certPassword, certSubject;
      bool skip = ODataProvider.StringHelper.IsNullOrEmpty(ssoDomain);
      if (!skip)
      {
        client.Js("SSODomain=" + ssoDomain);
      }
      verbosity = ODataProvider.StringHelper.ToInt(args.GetVariable("verbosity"), 0);
      try
      {
        client.Js("LogLevel=" + ODataProvider.SharePointConnectionBuilder.MapLogLevel(verbosity));
      }
      catch (Exception)
      {
      }
      recordFile = args.GetVariable("recordtofile");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(recordFile);
      if (!skip)
      {
        client.Js("RecordToFile=\"" + recordFile + "\"");
      }
      client.Js("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");
      client.Js("SSLIncludeCertChain=True");
      authScheme = !ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
      skip = !authScheme.Equals("basic");
      if (!skip)
      {
        // Scheme codes go to r, numbered basic 0 through negotiate 5 as elsewhere.
        client.r(0);
      }
      else
      {
        skip = !authScheme.Equals("digest");
        if (!skip)
        {
          client.r(1);
        }
        else
        {
          skip = !authScheme.Equals("proprietary");
          if (!skip)
          {
            client.r(2);
          }
          else
          {
            skip = !authScheme.Equals("none");
            if (!skip)
            {
              client.r(3);
            }
            else
            {
              skip = !authScheme.Equals("ntlm");
              if (!skip)
              {
                client.r(4);
              }
              else
              {
                skip = !authScheme.Equals("negotiate");
                if (!skip)
                {
                  client.r(5);
                  client.Js("AllowNTLMFallback=True");
                  client.Js("PreAuthenticate=True");
                  client.Js("RetryErrorCodes=415");
                }
                else
                {
                  skip = !authScheme.Equals("forms");
                  if (!skip)
                  {
                    client.Js("FormBasedAuth=True");
                  }
                }
              }
            }
          }
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
      if (!skip)
      {
        client.Js("Authorization=" + args.GetVariable("accesstoken"));
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
      if (!skip)
      {
        client.Js("KerberosToken=" + args.GetVariable("kerberostoken"));
      }
      kerberosSpn = args.GetVariable("kerberosspn");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(kerberosSpn);
      if (!skip)
      {
        client.Js("KerberosSPN=\"" + kerberosSpn + "\"");
      }
      edition = args.GetVariable("edition");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(edition) || (!edition.Equals("sharepointonline") && !edition.Equals("online"));
      if (!skip)
      {
        useSso = ODataProvider.StringHelper.ToBool(args.GetVariable("usesso"), false);
        skip = !useSso;
        if (!skip)
        {
          client.Js("SPOnlineSSO=true");
          client.Js("FollowRedirects=1");
        }
        // r receives 7 for an online edition, after the scheme code.
        client.r(7);
      }
      cookies = args.GetVariable("cookies");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(cookies);
      if (!skip)
      {
        skip = !cookies.Equals("*");
        if (!skip)
        {
          cookies = ODataProvider.SharePointConnectionBuilder.GetSecurityCookies(args.GetVariable("siteurl"));
        }
        client.Js("SPOnlineSecurityCookies=" + cookies);
      }
      firewallServer = args.GetVariable("firewall_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(firewallServer);
      if (!skip)
      {
        // m is used in three overloads in this writer: with no arguments before the firewall host,
        // with the proxy port, and with the four certificate values.
        client.m();
        client.X(args.GetVariable("firewall_server"));
        client.i((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("firewall_port")));
        client.Y(args.GetVariable("firewall_user"));
        client.b(args.GetVariable("firewall_password"));
        firewallType = args.GetVariable("firewall_type").ToUpper();
        skip = !firewallType.Equals("TUNNEL");
        if (!skip)
        {
          client.s(1);
        }
        else
        {
          skip = !firewallType.Equals("SOCKS4");
          if (!skip)
          {
            client.s(2);
          }
          else
          {
            skip = !firewallType.Equals("SOCKS5");
            if (!skip)
            {
              client.s(3);
            }
          }
        }
      }
      proxyServer = args.GetVariable("proxy_server");
      skip = ODataProvider.StringHelper.IsNullOrEmpty(proxyServer);
      if (!skip)
      {
        // c() precedes the proxy host u; the one-argument c earlier took the password.
        client.c();
        client.u(args.GetVariable("proxy_server"));
        client.m((int)ODataProvider.BooleanParser.ParseLong(args.GetVariable("proxy_port")));
        client.q(args.GetVariable("proxy_user"));
        client.T(args.GetVariable("proxy_password"));
        client.P(ODataProvider.SharePointConnectionBuilder.GetProxySslType(args));
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_exceptions"));
        if (!skip)
        {
          client.Js("ProxyExceptionsList=" + args.GetVariable("proxy_exceptions"));
        }
        proxyAuthScheme = "";
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_authscheme"));
        if (!skip)
        {
          proxyAuthScheme = args.GetVariable("proxy_authscheme").ToLower();
        }
        skip = !proxyAuthScheme.Equals("basic");
        if (!skip)
        {
          client.N(0);
        }
        else
        {
          skip = !proxyAuthScheme.Equals("digest");
          if (!skip)
          {
            client.N(1);
          }
          else
          {
            skip = !proxyAuthScheme.Equals("proprietary");
            if (!skip)
            {
              client.N(2);
            }
            else
            {
              skip = !proxyAuthScheme.Equals("none");
              if (!skip)
              {
                client.N(3);
              }
              else
              {
                skip = !proxyAuthScheme.Equals("ntlm");
                if (!skip)
                {
                  client.N(4);
                }
                else
                {
                  skip = !proxyAuthScheme.Equals("negotiate");
                  if (!skip)
                  {
                    client.N(5);
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("proxy_auto"));
        if (!skip)
        {
          proxyAuto = ODataProvider.StringHelper.ToBool(args.GetVariable("proxy_auto"), false);
          client.W(proxyAuto);
        }
      }
      skip = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCert"));
      if (!skip)
      {
        certType = ODataProvider.StringHelper.WY(args.GetVariable("SSLClientCertType"));
        certStore = args.GetVariable("SSLClientCert");
        certPassword = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertPassword")) ? "" : args.GetVariable("SSLClientCertPassword");
        certSubject = ODataProvider.StringHelper.IsNullOrEmpty(args.GetVariable("SSLClientCertSubject")) ? "*" : args.GetVariable("SSLClientCertSubject");
        skip = !(certType == -1);
        if (!skip)
        {
          throw new ODataProvider.ClientException("The SSLClientCertType value '" + args.GetVariable("SSLClientCertType") + "' is invalid.");
        }
        // The certificate step ends this writer; nothing follows it.
        client.m(certType, certStore, certPassword, certSubject);
      }
    }
    /// <summary>
    /// Writes post-request diagnostics for an IOptionWriterPublic client to the file named by
    /// logfile; without logfile nothing happens. Every exception inside, including logger failures,
    /// is swallowed by the outer catch, so the method does not throw.
    /// </summary>
    public static void LogDiagnostics(CommandArguments args, IOptionWriterPublic client)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId, record;
        bool skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          // a() returning 5, the same number the writers pass for negotiate, triggers a level-3
          // line with what Pe returns for "KerberosLog", prefixed by the connection id.
          skip = !(client.a() == 5);
          string[] logArgs;
          if (!skip)
          {
            Logger kerberosLogger = Logger.V(logFile);
            int kerberosLevel = 3;
            string kerberosFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "\r\nKerberosLog:" + client.Pe("KerberosLog");
            kerberosLogger.a(kerberosLevel, kerberosFormat, logArgs);
          }
          // Parsed as (not 4 and not 5) or empty user: the NTLM line is written only when a() is 4
          // or 5 and CurrentNTLMUser is non-empty. Code 4 with a user set writes it; code 3 never
          // does.
          skip = client.a() != 4 && client.a() != 5 || ODataProvider.StringHelper.IsNullOrEmpty(client.Pe("CurrentNTLMUser"));
          if (!skip)
          {
            // In this variant the NTLM line is logged without the [Connection: …] prefix used by
            // the other lines.
            Logger.V(logFile).a(3, "NTLM Current User:" + client.Pe("CurrentNTLMUser"));
          }
          // Recorded traffic, when present, is logged at level 2 rather than 3; CRLF is appended
          // before the text passes through WV.
          record = client.Pe("RecordToString");
          skip = ODataProvider.StringHelper.IsNullOrEmpty(record);
          if (!skip)
          {
            Logger recordLogger = Logger.V(logFile);
            int recordLevel = 2;
            string recordFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = ODataProvider.StringHelper.WV(record + "\r\n");
            recordLogger.a(recordLevel, recordFormat, logArgs);
          }
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Same three checks as LogDiagnostics for a DirectoryBatch, reading the code from W() and
    /// values from pv; here the NTLM line also carries the connection prefix.
    /// </summary>
    public static void LogDiagnosticsPrefixed(CommandArguments args, DirectoryBatch client)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId, record;
        bool skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          skip = !(client.W() == 5);
          string[] logArgs;
          if (!skip)
          {
            Logger kerberosLogger = Logger.V(logFile);
            int kerberosLevel = 3;
            string kerberosFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "\r\nKerberosLog:" + client.pv("KerberosLog");
            kerberosLogger.a(kerberosLevel, kerberosFormat, logArgs);
          }
          // The NTLM line needs W() to be 4 or 5 and a non-empty current user; either missing
          // skips it.
          skip = client.W() != 4 && client.W() != 5 || ODataProvider.StringHelper.IsNullOrEmpty(client.pv("CurrentNTLMUser"));
          if (!skip)
          {
            Logger ntlmLogger = Logger.V(logFile);
            int ntlmLevel = 3;
            string ntlmFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "NTLM Current User:" + client.pv("CurrentNTLMUser");
            ntlmLogger.a(ntlmLevel, ntlmFormat, logArgs);
          }
          // An empty RecordToString result writes no record line.
          record = client.pv("RecordToString");
          skip = ODataProvider.StringHelper.IsNullOrEmpty(record);
          if (!skip)
          {
            Logger recordLogger = Logger.V(logFile);
            int recordLevel = 2;
            string recordFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = ODataProvider.StringHelper.WV(record + "\r\n");
            recordLogger.a(recordLevel, recordFormat, logArgs);
          }
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Same diagnostics for a DocumentBatch, reading the code from r() and values from JP, with the
    /// connection prefix on all three lines.
    /// </summary>
    public static void LogDiagnosticsBase(CommandArguments args, DocumentBatch client)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId, record;
        bool skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          skip = !(client.r() == 5);
          string[] logArgs;
          if (!skip)
          {
            Logger kerberosLogger = Logger.V(logFile);
            int kerberosLevel = 3;
            string kerberosFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "\r\nKerberosLog:" + client.JP("KerberosLog");
            kerberosLogger.a(kerberosLevel, kerberosFormat, logArgs);
          }
          // With r() at 5, both the Kerberos line and, if a user is reported, the NTLM line are
          // written.
          skip = client.r() != 4 && client.r() != 5 || ODataProvider.StringHelper.IsNullOrEmpty(client.JP("CurrentNTLMUser"));
          if (!skip)
          {
            Logger ntlmLogger = Logger.V(logFile);
            int ntlmLevel = 3;
            string ntlmFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "NTLM Current User:" + client.JP("CurrentNTLMUser");
            ntlmLogger.a(ntlmLevel, ntlmFormat, logArgs);
          }
          record = client.JP("RecordToString");
          skip = ODataProvider.StringHelper.IsNullOrEmpty(record);
          if (!skip)
          {
            Logger recordLogger = Logger.V(logFile);
            int recordLevel = 2;
            string recordFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = ODataProvider.StringHelper.WV(record + "\r\n");
            recordLogger.a(recordLevel, recordFormat, logArgs);
          }
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Same diagnostics for an IOptionWriterGc client, with the code from a() and values from Gc.
    /// </summary>
    public static void LogDiagnosticsGc(CommandArguments args, IOptionWriterGc client)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId, record;
        bool skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          skip = !(client.a() == 5);
          string[] logArgs;
          if (!skip)
          {
            Logger kerberosLogger = Logger.V(logFile);
            int kerberosLevel = 3;
            string kerberosFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "\r\nKerberosLog:" + client.Gc("KerberosLog");
            kerberosLogger.a(kerberosLevel, kerberosFormat, logArgs);
          }
          skip = client.a() != 4 && client.a() != 5 || ODataProvider.StringHelper.IsNullOrEmpty(client.Gc("CurrentNTLMUser"));
          if (!skip)
          {
            Logger ntlmLogger = Logger.V(logFile);
            int ntlmLevel = 3;
            string ntlmFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "NTLM Current User:" + client.Gc("CurrentNTLMUser");
            ntlmLogger.a(ntlmLevel, ntlmFormat, logArgs);
          }
          // The record line goes out at level 2 and the other two at level 3.
          record = client.Gc("RecordToString");
          skip = ODataProvider.StringHelper.IsNullOrEmpty(record);
          if (!skip)
          {
            Logger recordLogger = Logger.V(logFile);
            int recordLevel = 2;
            string recordFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = ODataProvider.StringHelper.WV(record + "\r\n");
            recordLogger.a(recordLevel, recordFormat, logArgs);
          }
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Same diagnostics for an IOptionWriterJs client, with the code from q() and values from Js.
    /// </summary>
    public static void LogDiagnosticsJs(CommandArguments args, IOptionWriterJs client)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId, record;
        bool skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          skip = !(client.q() == 5);
          string[] logArgs;
          if (!skip)
          {
            Logger kerberosLogger = Logger.V(logFile);
            int kerberosLevel = 3;
            string kerberosFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "\r\nKerberosLog:" + client.Js("KerberosLog");
            kerberosLogger.a(kerberosLevel, kerberosFormat, logArgs);
          }
          skip = client.q() != 4 && client.q() != 5 || ODataProvider.StringHelper.IsNullOrEmpty(client.Js("CurrentNTLMUser"));
          if (!skip)
          {
            Logger ntlmLogger = Logger.V(logFile);
            int ntlmLevel = 3;
            string ntlmFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "NTLM Current User:" + client.Js("CurrentNTLMUser");
            ntlmLogger.a(ntlmLevel, ntlmFormat, logArgs);
          }
          record = client.Js("RecordToString");
          skip = ODataProvider.StringHelper.IsNullOrEmpty(record);
          if (!skip)
          {
            Logger recordLogger = Logger.V(logFile);
            int recordLevel = 2;
            string recordFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = ODataProvider.StringHelper.WV(record + "\r\n");
            recordLogger.a(recordLevel, recordFormat, logArgs);
          }
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Logs one level-3 line holding the error's message, prefixed by the connection id, when
    /// logfile is set. A null error throws inside the try and is swallowed, so nothing is logged
    /// then.
    /// </summary>
    public static void LogException(CommandArguments args, Exception error)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId;
        bool skip;
        string[] logArgs;
        skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          Logger logger = Logger.V(logFile);
          int level = 3;
          string format = "[Connection: {0}]\t{1}";
          logArgs = new string[2];
          logArgs[0] = connectionId;
          // The leading CRLF puts the message on its own line after the prefix.
          logArgs[1] = "\r\nError returned:" + error.Message;
          logger.a(level, format, logArgs);
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Same diagnostics for an IOptionWriterBy client, with the code from K() and values from By.
    /// </summary>
    public static void LogDiagnosticsBy(CommandArguments args, IOptionWriterBy client)
    {
      try
      {
        string logFile = args.GetVariable("logfile");
        string connectionId, record;
        bool skip = ODataProvider.StringHelper.IsNullOrEmpty(logFile);
        if (!skip)
        {
          connectionId = args.GetVariable("ConnectionId");
          skip = !(client.K() == 5);
          string[] logArgs;
          if (!skip)
          {
            Logger kerberosLogger = Logger.V(logFile);
            int kerberosLevel = 3;
            string kerberosFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "\r\nKerberosLog:" + client.By("KerberosLog");
            kerberosLogger.a(kerberosLevel, kerberosFormat, logArgs);
          }
          skip = client.K() != 4 && client.K() != 5 || ODataProvider.StringHelper.IsNullOrEmpty(client.By("CurrentNTLMUser"));
          if (!skip)
          {
            Logger ntlmLogger = Logger.V(logFile);
            int ntlmLevel = 3;
            string ntlmFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = "NTLM Current User:" + client.By("CurrentNTLMUser");
            ntlmLogger.a(ntlmLevel, ntlmFormat, logArgs);
          }
          record = client.By("RecordToString");
          skip = ODataProvider.StringHelper.IsNullOrEmpty(record);
          if (!skip)
          {
            Logger recordLogger = Logger.V(logFile);
            int recordLevel = 2;
            string recordFormat = "[Connection: {0}]\t{1}";
            logArgs = new string[2];
            logArgs[0] = connectionId;
            logArgs[1] = ODataProvider.StringHelper.WV(record + "\r\n");
            recordLogger.a(recordLevel, recordFormat, logArgs);
          }
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Writes the client diagnostics first and the error line second, so the error follows the
    /// Kerberos, NTLM and record lines; each half swallows its own failures.
    /// </summary>
    public static void LogDiagnosticsWithException(CommandArguments args, IOptionWriterPublic client, Exception error)
    {
      LogDiagnostics(args, client);
      LogException(args, error);
    }
    /// <summary>
    /// DirectoryBatch counterpart: prefixed diagnostics, then the error line.
    /// </summary>
    public static void LogDiagnosticsPrefixedWithException(CommandArguments args, DirectoryBatch client, Exception error)
    {
      LogDiagnosticsPrefixed(args, client);
      LogException(args, error);
    }
    /// <summary>
    /// DocumentBatch counterpart: base diagnostics, then the error line.
    /// </summary>
    public static void LogDiagnosticsBaseWithException(CommandArguments args, DocumentBatch client, Exception error)
    {
      LogDiagnosticsBase(args, client);
      LogException(args, error);
    }
    /// <summary>
    /// IOptionWriterGc counterpart, in the same order.
    /// </summary>
    public static void LogDiagnosticsGcWithException(CommandArguments args, IOptionWriterGc client, Exception error)
    {
      LogDiagnosticsGc(args, client);
      LogException(args, error);
    }
    /// <summary>
    /// IOptionWriterBy counterpart, in the same order.
    /// </summary>
    public static void LogDiagnosticsByWithException(CommandArguments args, IOptionWriterBy client, Exception error)
    {
      LogDiagnosticsBy(args, client);
      LogException(args, error);
    }
    /// <summary>
    /// IOptionWriterJs counterpart, in the same order.
    /// </summary>
    public static void LogDiagnosticsJsWithException(CommandArguments args, IOptionWriterJs client, Exception error)
    {
      LogDiagnosticsJs(args, client);
      LogException(args, error);
    }
    /// <summary>
    /// Reformats a date string from DateTimeFormat to UsDateTimeFormat, first adding dashes to a
    /// compact form. A null or empty value is returned as is, and any failure in the
    /// parse-and-format step returns the (possibly dashed) input instead of throwing.
    /// </summary>
    public static string NormalizeDateString(string value)
    {
      string result;
      bool check = !ODataProvider.StringHelper.IsNullOrEmpty(value);
      if (!check)
      {
        result = value;
      }
      else
      {
        // Dashes are inserted only when the value has no "-" and is longer than 8 characters; an
        // 8-character value is left alone.
        check = value.IndexOf("-") >= 0 || !(value.Length > 8);
        if (!check)
        {
          // The value is cut at offsets 4, 6 and 8 with dashes after the first two cuts; a
          // 10-character value becomes 4 chars, dash, 2 chars, dash, 2 chars, then the last 2
          // unchanged.
          string[] parts = new string[6];
          parts[0] = ODataProvider.TextHelper.Substring(value, 0, 4);
          parts[1] = "-";
          parts[2] = ODataProvider.TextHelper.Substring(value, 4, 6);
          parts[3] = "-";
          parts[4] = ODataProvider.TextHelper.Substring(value, 6, 8);
          parts[5] = ODataProvider.TextHelper.Substring(value, 8);
          value = string.Concat(parts);
        }
        try
        {
          // DateTimeParser.xv reads the value with DateTimeFormat and Z renders it with
          // UsDateTimeFormat.
          result = ODataProvider.DateTimeParser.xv(value, DateTimeFormat).Z(UsDateTimeFormat);
        }
        catch (Exception)
        {
          result = value;
        }
      }
      return result;
    }
    /// <summary>
    /// Runs value through DateTimeParser.N, F and Z and renders it with IsoDateTimeFormat. Nothing
    /// here catches errors, so unlike NormalizeDateString a bad value propagates to the caller,
    /// including FormatValue.
    /// </summary>
    public static string ToIsoDateTime(string value)
    {
      return ODataProvider.DateTimeParser.N(value, false, true).F().Z(ODataProvider.SharePointConnectionBuilder.IsoDateTimeFormat);
    }
    public static string BuildXPathAttribute(string name)
    {
      return "./@" + name;
    }
    /// <summary>
    /// Builds the template table on first call and returns the same store afterwards. The
    /// initialisation check and the filling are not guarded against concurrent first calls.
    /// </summary>
    static NameValueStore GetListTemplates()
    {
      NameValueStore result;
      // A non-null field means the table was already filled, so the block below runs at most once
      // per successful fill.
      bool initialized = !(ODataProvider.SharePointConnectionBuilder.listTemplateIds == null);
      if (!initialized)
      {
        // s receives each template name with its id string; GetListTemplateId reads by name and
        // GetListTemplateName scans by id.
        ODataProvider.SharePointConnectionBuilder.listTemplateIds = new NameValueStore();
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("GenericList", "100");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("DocumentLibrary", "101");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Survey", "102");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Links", "103");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Announcements", "104");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Contacts", "105");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Events", "106");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Tasks", "107");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("DiscussionBoard", "108");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("PictureLibrary", "109");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("DataSources", "110");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("WebTemplateCatalog", "111");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("UserInformation", "112");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("WebPartCatalog", "113");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("ListTemplateCatalog", "114");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("XMLForm", "115");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("MasterPageCatalog", "116");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("NoCodeWorkflows", "117");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("WorkflowProcess", "118");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("WebPageLibrary", "119");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("CustomGrid", "120");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("DataConnectionLibrary", "130");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("WorkflowHistory", "140");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("GanttTasks", "150");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Meetings", "200");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Agenda", "201");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("MeetingUser", "202");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Decision", "204");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("MeetingObjective", "207");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("TextBox", "210");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("ThingsToBring", "211");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("HomePageLibrary", "212");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Posts", "301");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Comments", "302");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("Categories", "303");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("ExternalList", "600");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("IssueTracking", "1100");
        ODataProvider.SharePointConnectionBuilder.listTemplateIds.s("AdminTasks", "1200");
      }
      result = ODataProvider.SharePointConnectionBuilder.listTemplateIds;
      return result;
    }
    /// <summary>
    /// Returns the id string for a template name, or null when the store has no such key; matching
    /// follows the store's own key comparison, so no case folding is added here.
    /// </summary>
    public static string GetListTemplateId(string templateName)
    {
      NameValueStore templates = ODataProvider.SharePointConnectionBuilder.GetListTemplates();
      string result;
      // Checking the key first keeps a missing name as a null result rather than relying on r's
      // behaviour for unknown keys.
      bool missing = !templates.ContainsKey(templateName);
      if (!missing)
      {
        result = (string)templates.r(templateName);
      }
      else
      {
        result = null;
      }
      return result;
    }
    /// <summary>
    /// Reverse lookup from id to template name: an empty id is returned unchanged, a known id
    /// returns its name, for example "101" gives "DocumentLibrary", and an unknown id returns null.
    /// </summary>
    public static string GetListTemplateName(string templateId)
    {
      NameValueStore templates;
      KeyEnumerator keys;
      string key, result;
      bool check = !ODataProvider.StringHelper.IsNullOrEmpty(templateId);
      if (!check)
      {
        result = templateId;
      }
      else
      {
        templates = ODataProvider.SharePointConnectionBuilder.GetListTemplates();
        keys = templates.i();
        result = null;
        // Walks the keys in the store's enumeration order and stops at the first whose id matches,
        // so it is a linear scan over the table.
        while (keys.Dn())
        {
          key = (string)keys.DS();
          // Both sides are lower-cased before comparing; ids in the table are digits, so this only
          // matters for unusual input.
          check = !((string)templates.r(key)).ToLower().Equals(templateId.ToLower());
          if (!check)
          {
            result = key;
            break;
          }
        }
      }
      return result;
    }
    /// <summary>
    /// Runs one request through a fresh QueryRunner and returns what q() yields. When b() reports
    /// an exception it is logged through LogException, but the result of q() is still returned
    /// rather than thrown.
    /// </summary>
    public static BuilderState RunRequest(CommandArguments args, string request)
    {
      QueryRunner runner = new QueryRunner();
      runner.r(request);
      BuilderState result;
      bool noError = runner.b() == null;
      if (!noError)
      {
        ODataProvider.SharePointConnectionBuilder.LogException(args, runner.b());
      }
      result = runner.q();
      return result;
    }
    /// <summary>
    /// Splits an item reference into site, list and item parts held in a DocumentLocation. Three
    /// cases: an empty itemUrl keeps the constructor result; an absolute http or https itemUrl is
    /// split around the list name; a relative itemUrl with a slash in listName moves the leading
    /// segments onto the site URL.
    /// </summary>
    public static DocumentLocation CreateItemLocation(string siteUrl, string listName, string itemUrl)
    {
      DocumentLocation location = new DocumentLocation(siteUrl, listName, itemUrl);
      string path, upperPath;
      string[] segments;
      int count, index;
      DocumentLocation result;
      bool check = !ODataProvider.StringHelper.IsNullOrEmpty(itemUrl);
      if (!check)
      {
        result = location;
      }
      else
      {
        check = !itemUrl.ToLower().StartsWith("http://") && !itemUrl.ToLower().StartsWith("https://");
        if (!check)
        {
          // The URL is decoded first so encoded characters in the list name can be found;
          // upperPath is used only for the case-insensitive search while slices come from the
          // decoded text.
          path = ODataProvider.StringHelper.UrlDecode(itemUrl);
          upperPath = path.ToUpper();
          location = new DocumentLocation();
          location.a = ODataProvider.TextHelper.Substring(path, upperPath.IndexOf(listName.ToUpper()) + listName.Length + 1);
          location.q = ODataProvider.TextHelper.Substring(path, 0, upperPath.IndexOf(listName.ToUpper()));
          location.I = listName;
        }
        else
        {
          // A relative itemUrl is reshaped only when listName contains "/"; otherwise the
          // constructor result stands.
          check = !listName.Contains("/");
          if (!check)
          {
            // sZ splits the list name on "/"; a null or empty result keeps the constructor result.
            segments = ODataProvider.StringHelper.sZ(listName, "/");
            check = segments == null || !(segments.Length > 0);
            if (!check)
            {
              count = segments.Length;
              location = new DocumentLocation();
              location.q = siteUrl;
              // A trailing slash is ensured once so segments can be appended without doubling it.
              check = location.q.EndsWith("/");
              if (!check)
              {
                location.q += "/";
              }
              for (index = 0; index < count - 1; index++)
              {
                location.q = location.q + segments[index] + "/";
              }
              location.I = segments[count - 1];
              location.a = itemUrl;
            }
          }
        }
        result = location;
      }
      return result;
    }
    /// <summary>
    /// Maps verbosity to a log level clamped to 0..3: 1 or less (including negatives) gives 0, 2
    /// gives 1, 3 gives 2, and 4 or more gives 3, so verbosity 7 still yields 3.
    /// </summary>
    public static int MapLogLevel(int verbosity)
    {
      int level;
      bool check = verbosity > 1;
      if (!check)
      {
        level = 0;
      }
      else
      {
        check = !(verbosity == 2);
        if (!check)
        {
          level = 1;
        }
        else
        {
          check = !(verbosity == 3);
          if (!check)
          {
            level = 2;
          }
          else
          {
            level = 3;
          }
        }
      }
      return level;
    }
    /// <summary>
    /// Prepares a cell value for output: the text is XML-escaped first, then converted by type
    /// code. Code 6 with non-empty text is rewritten by ToIsoDateTime, code 3 becomes "1" or "0",
    /// and any other code returns the escaped text. A null or empty value becomes "".
    /// </summary>
    public static string FormatValue(string value, string dataType)
    {
      string text = value;
      text = !ODataProvider.StringHelper.IsNullOrEmpty(text) ? ODataProvider.StringHelper.EscapeXml(text) : "";
      // A missing or non-numeric dataType uses 16 as the fallback code, which matches neither
      // conversion, so the escaped text is returned.
      int typeCode = ODataProvider.StringHelper.ToInt(dataType, 16);
      string result;
      // The date conversion runs on the already-escaped text, and any exception it raises
      // propagates.
      bool check = typeCode != 6 || ODataProvider.StringHelper.IsNullOrEmpty(text);
      if (!check)
      {
        text = ODataProvider.SharePointConnectionBuilder.ToIsoDateTime(text);
      }
      else
      {
        check = !(typeCode == 3);
        if (!check)
        {
          // ToBool with a false fallback decides the digit, so an empty value of type 3 becomes
          // "0".
          text = ODataProvider.StringHelper.ToBool(text, false) ? "1" : "0";
        }
      }
      result = text;
      return result;
    }
    /// <summary>
    /// Re-throws error wrapped in a ClientException unless its message is empty or contains one of
    /// three listed codes; in those cases it returns quietly and the caller carries on.
    /// </summary>
    public static void ThrowUnlessIgnorable(Exception error)
    {
      string message = ODataProvider.StringHelper.GetMessage(error);
      // The codes are matched as substrings anywhere in the message, not as whole words.
      bool ignorable = ODataProvider.StringHelper.IsNullOrEmpty(message) || message.Contains("0x82000006") || message.Contains("0x80070002") || message.Contains("0x80131600");
      if (!ignorable)
      {
        throw new ODataProvider.ClientException(error);
      }
    }
    /// <summary>
    /// Computes cookies for the "*" cookies argument from the site URL; an empty URL gives ""
    /// without calling CookieFactory, so the setting is then sent with an empty value.
    /// </summary>
    static string GetSecurityCookies(string siteUrl)
    {
      string result;
      bool check = !ODataProvider.StringHelper.IsNullOrEmpty(siteUrl);
      if (!check)
      {
        result = "";
      }
      else
      {
        result = ODataProvider.CookieFactory.tH(siteUrl);
      }
      return result;
    }
    /// <summary>
    /// Joins a subsite onto the site URL with exactly one slash. "/sites/a" with "b" gives
    /// "/sites/a/b", and "/sites/a/" with "b" gives the same; an empty subsite returns siteUrl
    /// unchanged.
    /// </summary>
    static string AppendSubsite(string siteUrl, string subsite)
    {
      string result;
      bool noSubsite = ODataProvider.StringHelper.IsNullOrEmpty(subsite);
      if (!noSubsite)
      {
        siteUrl += siteUrl.EndsWith("/") ? subsite : "/" + subsite;
      }
      result = siteUrl;
      return result;
    }
    /// <summary>
    /// Only the first proxy_ssltype value is read. Matching ignores case: auto 0, always 1, never
    /// 2, tunnel 3, and any other value, including a missing one, falls back to 0, the same as
    /// auto.
    /// </summary>
    static int GetProxySslType(CommandArguments args)
    {
      string sslType = args.GetVariableAt("proxy_ssltype", 0);
      int result;
      bool check = !ODataProvider.StringHelper.EqualsIgnoreCase(sslType, "auto");
      if (!check)
      {
        result = 0;
      }
      else
      {
        check = !ODataProvider.StringHelper.EqualsIgnoreCase(sslType, "always");
        if (!check)
        {
          result = 1;
        }
        else
        {
          check = !ODataProvider.StringHelper.EqualsIgnoreCase(sslType, "never");
          if (!check)
          {
            result = 2;
          }
          else
          {
            check = !ODataProvider.StringHelper.EqualsIgnoreCase(sslType, "tunnel");
            if (!check)
            {
              result = 3;
            }
            else
            {
              result = 0;
            }
          }
        }
      }
      return result;
    }
    /// <summary>
    /// Maps a column data type to a type name, ignoring case: string or varchar → "Text", decimal,
    /// double or float → "Number", datetime → "DateTime", url → "URL". Anything else is passed to
    /// CapitalizeFirst, so "boolean" becomes "Boolean" and "CHOICE" becomes "Choice".
    /// </summary>
    public static string MapColumnType(string dataType)
    {
      string result;
      bool check = !ODataProvider.StringHelper.EqualsIgnoreCase("string", dataType) && !ODataProvider.StringHelper.EqualsIgnoreCase("varchar", dataType);
      if (!check)
      {
        result = "Text";
      }
      else
      {
        check = !ODataProvider.StringHelper.EqualsIgnoreCase("decimal", dataType) && !ODataProvider.StringHelper.EqualsIgnoreCase("double", dataType) && !ODataProvider.StringHelper.EqualsIgnoreCase("float", dataType);
        if (!check)
        {
          result = "Number";
        }
        else
        {
          check = !ODataProvider.StringHelper.EqualsIgnoreCase("datetime", dataType);
          if (!check)
          {
            result = "DateTime";
          }
          else
          {
            check = !ODataProvider.StringHelper.EqualsIgnoreCase("url", dataType);
            if (!check)
            {
              result = "URL";
            }
            else
            {
              result = ODataProvider.SharePointConnectionBuilder.CapitalizeFirst(dataType);
            }
          }
        }
      }
      return result;
    }
    /// <summary>
    /// Upper-cases the first character and lower-cases the rest: "nOTE" gives "Note", a single
    /// character is only upper-cased, and null or empty is returned as is.
    /// </summary>
    public static string CapitalizeFirst(string value)
    {
      string first, rest, result;
      bool check = !ODataProvider.StringHelper.IsNullOrEmpty(value);
      if (!check)
      {
        result = value;
      }
      else
      {
        first = ODataProvider.StringHelper.ToUpperCase(ODataProvider.TextHelper.Substring(value, 0, 1));
        rest = "";
        // A one-character value has no remainder, so rest stays "" instead of taking a substring
        // from offset 1.
        check = value.Length <= 1;
        if (!check)
        {
          rest = ODataProvider.StringHelper.ToLowerCase(ODataProvider.TextHelper.Substring(value, 1));
        }
        result = first + rest;
      }
      return result;
    }
    public static string ProviderAlias = "sps";
    /// <summary>
    /// Input descriptors for the logging arguments read by the LogDiagnostics and LogException
    /// methods; appended at the end of FullInputsSchema.
    /// </summary>
    public static string LogInputsSchema = "<input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/>";
    /// <summary>
    /// Descriptors for the connection arguments siteurl, ssodomain, user and password, plus stsurl,
    /// which no shown method reads. It must stay declared before FullInputsSchema, because static
    /// fields initialise in text order and an earlier reference would concatenate as empty.
    /// </summary>
    public static string CoreInputsSchema = "<input name=siteurl         desc='The URL to use for connecting to the SharePoint server.' required=true source='sharepoint_url' /><input name=stsurl         desc='The STS URL to use for connecting to the SharePoint server.' source='sharepoint_stsurl' /><input name=ssodomain      desc='Office 365 domain for OneLogin'/><input name=user           desc='The user to use for authenticating to the SharePoint server.' required=false source='sharepoint_user' /><input name=password       desc='The password to use for authenticating to the SharePoint server.' required=false source='sharepoint_password' />";
    /// <summary>
    /// Concatenates the core descriptors, the authentication, firewall and proxy descriptors, and
    /// the logging descriptors, in that order; it relies on the two fields above already being set
    /// when this initialiser runs.
    /// </summary>
    public static string FullInputsSchema = ODataProvider.SharePointConnectionBuilder.CoreInputsSchema + "<input name=edition        desc='The edition of sharepoint being used. Enter either SharePoint Online or SharePoint OnPremise.' /><input name=cookies        desc='The cookies to use for authenticating to the online SharePoint server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the SharePoint server.' values='BASIC,DIGEST,FORMS,NONE,NTLM,NEGOTIATE,PROPRIETARY' default='NTLM' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to SharePoint.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>" + ODataProvider.SharePointConnectionBuilder.LogInputsSchema;
    public static string LibraryInputSchema = "<input name=library      desc='The name of the library on the SharePoint server.' required=true source='sharepoint_library' />";
    public static string ListInputSchema = "<input name=list             desc='The name of the list on the SharePoint server.' required=true source='sharepoint_list' />";
    public static string ListIdInputSchema = "<input name=list      desc='The name or ID of the list on the SharePoint server.' required=true source='sharepoint_list' />";
    public static string OperationsAlias = "spsops";
    /// <summary>
    /// Output pattern for ToIsoDateTime, and through it for type-6 values in FormatValue.
    /// </summary>
    public static string IsoDateTimeFormat = "yyyy-MM-dd'T'HH:mm:ssZ";
    /// <summary>
    /// Input pattern NormalizeDateString parses with, after dashes are inserted.
    /// </summary>
    public static string DateTimeFormat = "yyyy-MM-dd HH:mm:ss";
    /// <summary>
    /// Output pattern NormalizeDateString renders with; the tt part adds an AM/PM marker.
    /// </summary>
    public static string UsDateTimeFormat = "M/d/yyyy h:mm:ss tt";
    public static string ItemTitleField = "_item_title_";
    public static string ItemDescriptionField = "_item_desc_";
    /// <summary>
    /// The same text as the argument name the writers read for the subsite passed to AppendSubsite.
    /// </summary>
    public static string SubsitePathSuffix = "_subsite";
    /// <summary>
    /// Comma-separated template names matching keys in the template table built by
    /// GetListTemplates.
    /// </summary>
    public static string ListTemplateNames = "GenericList,DocumentLibrary,Survey,Links,Announcements,Contacts,Events,Tasks,DiscussionBoard,PictureLibrary,DataSources,WebTemplateCatalog,UserInformation,WebPartCatalog,ListTemplateCatalog,XMLForm,MasterPageCatalog,NoCodeWorkflows,WorkflowProcess,WebPageLibrary,CustomGrid,DataConnectionLibrary,WorkflowHistory,GanttTasks,Meetings,Agenda,MeetingUser,Decision,MeetingObjective,TextBox,ThingsToBring,HomePageLibrary,Posts,Comments,Categories,IssueTracking,AdminTasks";
  }
}
