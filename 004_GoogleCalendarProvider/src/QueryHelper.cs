/*
 * Helper routines for a query provider. They map type names and codes to ADO.NET DbType and
 * SqlValueType values, copy connection properties into an HttpHeaderSet before requests, and walk
 * parsed SQL condition trees to pull out column values and bind parameters. Other routines fill
 * URL templates and query strings from QueryParam lists, write the XML API script for a table, and
 * work out replicate check columns. Every member is static; the only shared state is the typeNames
 * map, which the static constructor fills once.
 */
using System;
using System.Collections.Generic;
using System.Data;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  internal partial class QueryHelper {
    /// <summary>
    /// Lookup from textual type names, including "xs:"-prefixed schema spellings, to CLR types. The
    /// dictionary uses the default case-sensitive comparer, so callers must pass the lowercase keys
    /// as they are written here.
    /// </summary>
    private static Dictionary<string, Type> typeNames = new Dictionary<string, Type>();
    /// <summary>
    /// Runs once, before the class is first used, so typeNames is fully populated before any lookup
    /// can read it.
    /// </summary>
    static QueryHelper() {
      typeNames["string"] = typeof(string);
      typeNames["int"] = typeof(int);
      typeNames["int16"] = typeof(int);
      typeNames["xs:int"] = typeof(int);
      typeNames["integer"] = typeof(int);
      typeNames["xs:integer"] = typeof(int);
      typeNames["int32"] = typeof(int);
      typeNames["long"] = typeof(long);
      typeNames["xs:long"] = typeof(long);
      typeNames["int64"] = typeof(long);
      typeNames["bool"] = typeof(bool);
      typeNames["xs:bool"] = typeof(bool);
      typeNames["boolean"] = typeof(bool);
      typeNames["xs:boolean"] = typeof(bool);
      typeNames["datetime"] = typeof(DateTime);
      typeNames["xs:datetime"] = typeof(DateTime);
      typeNames["date"] = typeof(DateTime);
      typeNames["xs:date"] = typeof(DateTime);
      typeNames["decimal"] = typeof(decimal);
      typeNames["xs:decimal"] = typeof(decimal);
      typeNames["numeric"] = typeof(decimal);
      typeNames["xs:numeric"] = typeof(decimal);
      typeNames["time"] = typeof(TimeSpan);
      typeNames["xs:time"] = typeof(TimeSpan);
      typeNames["double"] = typeof(double);
      typeNames["xs:double"] = typeof(double);
      typeNames["object"] = typeof(object);
      typeNames["type"] = typeof(Type);
    }

    /// <summary>
    /// Maps a CLR type to a DbType through Type.GetTypeCode. For example, typeof(long) gives
    /// TypeCode.Int64 and so DbType.Int64, while any class or struct without its own TypeCode lands
    /// on DbType.Object.
    /// </summary>
    public static DbType ToDbType(Type b) {
      DbType h;
      // TimeSpan must be tested before the switch because its TypeCode is Object; without this
      // check it would map to DbType.Object instead of DbType.Time.
      bool k = !(b == typeof(TimeSpan));
      if (!k) {
        h = DbType.Time;
      } else {
        switch (Type.GetTypeCode(b)) {
          case TypeCode.SByte: {
            h = DbType.SByte;
            break;
          }

          case TypeCode.UInt16: {
            h = DbType.UInt16;
            break;
          }

          case TypeCode.UInt32: {
            h = DbType.UInt32;
            break;
          }

          case TypeCode.UInt64: {
            h = DbType.UInt64;
            break;
          }

          case TypeCode.Object: {
            h = DbType.Object;
            break;
          }

          case TypeCode.DBNull: {
            h = DbType.Object;
            break;
          }

          case TypeCode.Boolean: {
            h = DbType.Boolean;
            break;
          }

          case TypeCode.Byte: {
            h = DbType.Byte;
            break;
          }

          case TypeCode.Int16: {
            h = DbType.Int16;
            break;
          }

          case TypeCode.Int32: {
            h = DbType.Int32;
            break;
          }

          case TypeCode.Int64: {
            h = DbType.Int64;
            break;
          }

          case TypeCode.Single: {
            h = DbType.Single;
            break;
          }

          case TypeCode.Double: {
            h = DbType.Double;
            break;
          }

          case TypeCode.Decimal: {
            h = DbType.Decimal;
            break;
          }

          case TypeCode.DateTime: {
            h = DbType.DateTime;
            break;
          }

          case TypeCode.String: {
            h = DbType.String;
            break;
          }

          // TypeCode.Empty (a null reference's code) and codes such as Char have no mapping and
          // throw SystemException rather than picking a default.
          case TypeCode.Empty: default: {
            throw new SystemException(MessageFormatter.Format("Invalid data type"));
          }
        }
      }

      return h;
    }

    /// <summary>
    /// Turns a DbType back into the short type names used elsewhere in this provider. Signed and
    /// unsigned widths collapse onto a few names: SByte, Int16 and Int32 all give "int", and Byte,
    /// UInt16 and UInt32 all give "uint".
    /// </summary>
    public static string DbTypeToName(DbType b) {
      string h;
      DbType k = b;

      switch (k) {
        case DbType.SByte: {
          h = "int";
          break;
        }

        case DbType.UInt16: {
          h = "uint";
          break;
        }

        case DbType.UInt32: {
          h = "uint";
          break;
        }

        case DbType.UInt64: {
          h = "ulong";
          break;
        }

        case DbType.Boolean: {
          h = "boolean";
          break;
        }

        case DbType.Byte: {
          h = "uint";
          break;
        }

        case DbType.Int16: {
          h = "int";
          break;
        }

        case DbType.Int32: {
          h = "int";
          break;
        }

        case DbType.Int64: {
          h = "long";
          break;
        }

        case DbType.Single: {
          h = "float";
          break;
        }

        case DbType.Double: {
          h = "double";
          break;
        }

        case DbType.Decimal: {
          h = "decimal";
          break;
        }

        case DbType.DateTime: {
          h = "datetime";
          break;
        }

        case DbType.Time: {
          h = "time";
          break;
        }

        // Every DbType without its own case, such as String, Guid or Date, is reported as
        // "string".
        default: {
          h = "string";
          break;
        }
      }

      return h;
    }

    /// <summary>
    /// Returns the raw flag bits of the CommandBehavior enum, so combined flags stay combined; for
    /// example, SchemaOnly | KeyInfo is 2 | 4 = 6.
    /// </summary>
    public static int CommandBehaviorToInt(CommandBehavior b) {
      int h = (int)b;
      return h;
    }

    /// <summary>
    /// Reads a loose boolean: null or "" gives false; otherwise the trimmed, lowercased text is
    /// true only for "1", "y", "yes" or "true". Any other text, including "0", "no" and
    /// unrecognised words, gives false.
    /// </summary>
    public static bool ParseBool(string b) {
      bool h;
      bool k = b != null && b.Length > 0;
      if (!k) {
        h = false;
      } else {
        // Trimming and lowercasing first let " Yes " and "TRUE" match the same literals as "yes"
        // and "true".
        b = b.Trim().ToLower();
        k = !b.Equals("1") && !b.Equals("y") && !b.Equals("yes") && !b.Equals("true");
        if (!k) {
          h = true;
        } else {
          k = !b.Equals("0") && !b.Equals("n") && !b.Equals("no") && !b.Equals("false");
          if (!k) {
            h = false;
          } else {
            h = false;
          }
        }
      }

      return h;
    }

    /// <summary>
    /// Collects the NameValueHint entries produced by ConnectionStringParser into an
    /// ObjectDictionary keyed by each entry's Value and holding its Hint. A null Hint is stored as
    /// "".
    /// </summary>
    public static ObjectDictionary ParseConnectionString(string b) {
      ObjectDictionary h = new ObjectDictionary();
      ConnectionStringParser k = new ConnectionStringParser(b);
      ObjectDictionary m;
      for (NameValueHint l = k.B(); l != null; l = k.B()) {
        // Entries with a null Value are dropped, and when a Value repeats, the first occurrence
        // wins because later ones fail the ContainsKey check.
        bool q = l.Value == null || h.ContainsKey(l.Value);
        if (!q) {
          h.H(l.Value, l.Hint == null ? "" : l.Hint);
        }
      }

      m = h;
      return m;
    }

    /// <summary>
    /// Copies the connection's settings into the request's HttpHeaderSet. Most properties are
    /// copied only when non-empty, so an unset property leaves whatever the header set already
    /// holds; a few are renamed or uppercased on the way. Afterwards the method adds IntConfig
    /// entries, custom headers, custom URL parameters and the list of sensitive property names.
    /// </summary>
    public static void ApplyConnectionSettings(HttpHeaderSet b, IDataConnection h) {
      // This value is a default only: when the UseHTTPKeepAlive property is set, it overwrites
      // this value further down, so these two steps must stay in this order.
      b.setValue("usehttpkeepalive", "true");
      b.setValue("connectionid", h.GetConnectionProperty("_userconnection"));
      // Only a NativeConnection2 supplies a pool key (through JY); other IDataConnection
      // implementations leave connectionpoolkey unset.
      bool ag = !(h is NativeConnection2);
      if (!ag) {
        b.setValue("connectionpoolkey", ((NativeConnection2)h).JY());
      }

      // The option is unboxed straight to int, so it must hold a boxed int; any other boxed
      // numeric type would throw InvalidCastException here.
      ag = h.GetDbOption(DbOptions.HttpInBufferSize) == null;
      if (!ag) {
        b.setValue("HttpInBufferSize", "" + (int)h.GetDbOption(DbOptions.HttpInBufferSize));
      }

      // PageSize is copied only when the header set has no PageSize yet and the connection has
      // one, so a value placed by the caller beforehand takes precedence.
      ag = !ConnectionStringUtil.IsNullOrEmpty(b.getValue("PageSize")) || ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("PageSize"));
      if (!ag) {
        b.setValue("PageSize", h.GetConnectionProperty("PageSize"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SSLCert"));
      if (!ag) {
        b.setValue("SSLCert", h.GetConnectionProperty("SSLCert"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SSLServerCert"));
      if (!ag) {
        b.setValue("SSLCert", h.GetConnectionProperty("SSLServerCert"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("Logfile"));
      if (!ag) {
        b.setValue("Logfile", h.GetConnectionProperty("Logfile"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("Verbosity"));
      if (!ag) {
        b.setValue("Verbosity", h.GetConnectionProperty("Verbosity"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("FirewallServer"));
      if (!ag) {
        b.setValue("firewall_server", h.GetConnectionProperty("FirewallServer"));
      }

      // A FirewallType of "none", in any letter case, counts as unset; any other value is sent
      // uppercased, e.g. "socks5" becomes "SOCKS5".
      string k = h.GetConnectionProperty("FirewallType");
      ag = ConnectionStringUtil.IsNullOrEmpty(k) || k.ToUpper().Equals("NONE");
      if (!ag) {
        b.setValue("firewall_type", k.ToUpper());
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("FirewallUser"));
      if (!ag) {
        b.setValue("firewall_user", h.GetConnectionProperty("FirewallUser"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("FirewallPassword"));
      if (!ag) {
        b.setValue("firewall_password", h.GetConnectionProperty("FirewallPassword"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("FirewallPort"));
      if (!ag) {
        b.setValue("firewall_port", h.GetConnectionProperty("FirewallPort"));
      }

      // ProxyAutoDetect and ProxyAuthScheme are sent uppercased, so "true" becomes "TRUE".
      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyAutoDetect"));
      if (!ag) {
        b.setValue("proxy_auto", h.GetConnectionProperty("ProxyAutoDetect").ToUpper());
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyAuthScheme"));
      if (!ag) {
        b.setValue("proxy_authscheme", h.GetConnectionProperty("ProxyAuthScheme").ToUpper());
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxySSLType"));
      if (!ag) {
        b.setValue("proxy_ssltype", h.GetConnectionProperty("ProxySSLType"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyServer"));
      if (!ag) {
        b.setValue("proxy_server", h.GetConnectionProperty("ProxyServer"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyUser"));
      if (!ag) {
        b.setValue("proxy_user", h.GetConnectionProperty("ProxyUser"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyPassword"));
      if (!ag) {
        b.setValue("proxy_password", h.GetConnectionProperty("ProxyPassword"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyPort"));
      if (!ag) {
        b.setValue("proxy_port", h.GetConnectionProperty("ProxyPort"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ProxyExceptions"));
      if (!ag) {
        b.setValue("proxy_exceptions", h.GetConnectionProperty("ProxyExceptions"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("Timeout"));
      if (!ag) {
        b.setValue("timeout", h.GetConnectionProperty("Timeout"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("HTTPTestFile"));
      if (!ag) {
        b.setValue("__httptestfile", h.GetConnectionProperty("HTTPTestFile"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("GenerateHTTPTestFile"));
      if (!ag) {
        b.setValue("__genhttptestfile", h.GetConnectionProperty("GenerateHTTPTestFile"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("GenerateHTTPTestFileParams"));
      if (!ag) {
        b.setValue("__genhttptestfileparams", h.GetConnectionProperty("GenerateHTTPTestFileParams"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("UseHTTPLight"));
      if (!ag) {
        b.setValue("UsePlatformHTTP", h.GetConnectionProperty("UseHTTPLight"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("UseManagedSecurityAPI"));
      if (!ag) {
        b.setValue("usemanagedsecurityapi", h.GetConnectionProperty("UseManagedSecurityAPI"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("UseInternalSecurityAPI"));
      if (!ag) {
        b.setValue("useinternalsecurityapi", h.GetConnectionProperty("UseInternalSecurityAPI"));
      }

      // Overrides the "true" default written at the start of the method.
      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("UseHTTPKeepAlive"));
      if (!ag) {
        b.setValue("usehttpkeepalive", h.GetConnectionProperty("UseHTTPKeepAlive"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("RecordToFile"));
      if (!ag) {
        b.setValue("recordtofile", h.GetConnectionProperty("RecordToFile"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("kerberosspn"));
      if (!ag) {
        b.setValue("kerberosspn", h.GetConnectionProperty("kerberosspn"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("kerberostoken"));
      if (!ag) {
        b.setValue("kerberostoken", h.GetConnectionProperty("kerberostoken"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("kerberoskeytabfile"));
      if (!ag) {
        b.setValue("kerberoskeytabfile", h.GetConnectionProperty("kerberoskeytabfile"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("KerberosKDC"));
      if (!ag) {
        b.setValue("KerberosKDC", h.GetConnectionProperty("KerberosKDC"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("KerberosRealm"));
      if (!ag) {
        b.setValue("KerberosRealm", h.GetConnectionProperty("KerberosRealm"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("OAuthTokenLeaseTime"));
      if (!ag) {
        b.setValue("OAuthTokenLeaseTime", h.GetConnectionProperty("OAuthTokenLeaseTime"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("webservertimeout"));
      if (!ag) {
        b.setValue("webservertimeout", h.GetConnectionProperty("webservertimeout"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SSLClientCertType"));
      if (!ag) {
        b.setValue("SSLClientCertType", h.GetConnectionProperty("SSLClientCertType"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SSLClientCert"));
      if (!ag) {
        b.setValue("SSLClientCert", h.GetConnectionProperty("SSLClientCert"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SSLClientCertPassword"));
      if (!ag) {
        b.setValue("SSLClientCertPassword", h.GetConnectionProperty("SSLClientCertPassword"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SSLClientCertSubject"));
      if (!ag) {
        b.setValue("SSLClientCertSubject", h.GetConnectionProperty("SSLClientCertSubject"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("SupportEnhancedSQL"));
      if (!ag) {
        b.setValue("SupportEnhancedSQL", h.GetConnectionProperty("SupportEnhancedSQL"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ReturnCatalog"));
      if (!ag) {
        b.setValue("ReturnCatalog", h.GetConnectionProperty("ReturnCatalog"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("ReturnSchema"));
      if (!ag) {
        b.setValue("ReturnSchema", h.GetConnectionProperty("ReturnSchema"));
      }

      // Cookies are not copied as a single value; ApplyCookieHeader splits them into indexed
      // cookiename/cookievalue entries.
      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("cookies"));
      if (!ag) {
        ApplyCookieHeader(h.GetConnectionProperty("cookies"), b);
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("OEMOAuthSuccess"));
      if (!ag) {
        b.setValue("OEMOAuthSuccess", h.GetConnectionProperty("OEMOAuthSuccess"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("OEMOAuthFailure"));
      if (!ag) {
        b.setValue("OEMOAuthFailure", h.GetConnectionProperty("OEMOAuthFailure"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("UserAgent"));
      if (!ag) {
        b.setValue("UserAgent", h.GetConnectionProperty("UserAgent"));
      }

      // Every connection property whose name begins with lowercase "intconfig" is forwarded as a
      // "name=value" pair under "internalconfig#".
      SimpleList<string> l = h.ListConnectionPropertyNames();
      using (ItemEnumerator<string> m = l.L()) {
        for (; m.MoveNext();) {
          string q = m.Current;
          ag = !q.StartsWith("intconfig");
          if (!ag) {
            // The first "IntConfig".Length (9) characters are dropped, so a property
            // "intconfigMaxRows" with value "50" is sent as "MaxRows=50".
            string s = StringHelper2.Substring(q, "IntConfig".Length);
            string y = h.GetConnectionProperty(q);
            ag = ConnectionStringUtil.IsNullOrEmpty(s) || ConnectionStringUtil.IsNullOrEmpty(y);
            if (!ag) {
              b.setValue("internalconfig#", s + "=" + y);
            } else {
              // An IntConfig property with nothing after the prefix, or with an empty value,
              // aborts the whole method with a KeywordException instead of being skipped.
              throw new KeywordException("Connection Exception", "Internal config name and value cannot be empty.");
            }
          }
        }
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("RetryStatusCodes"));
      if (!ag) {
        b.setValue("RetryStatusCodes", h.GetConnectionProperty("RetryStatusCodes"));
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("PlatformErrors"));
      if (!ag) {
        b.setValue("PlatformErrors", h.GetConnectionProperty("PlatformErrors"));
      }

      // The customheaders value is passed through xs with the two-character sequences \r\n and a
      // newline, split by IW on newlines, and then each line becomes a header name/value pair.
      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("customheaders"));
      if (!ag) {
        string[] z = ConnectionStringUtil.IW(ConnectionStringUtil.xs(h.GetConnectionProperty("customheaders"), "\\r\\n", "\n"), '\n');
        for (int aa = 0; aa < z.Length; aa++) {
          z[aa] = z[aa].Replace("\r", "");
          // The colon must exist, must not be the first character, and must have at least one
          // character after it; for example, "X:" and ":abc" are both skipped.
          int ac = z[aa].IndexOf(':');
          ag = ac <= 0 || !(z[aa].Length > ac + 1);
          if (!ag) {
            b.setValue("header:name#", z[aa].Substring(0, ac));
            // A single space after the colon is skipped. "X-Trace: abc" has its colon at 7 and a
            // space at 8, so the value starts at 9 and is "abc".
            ag = !(z[aa][ac + 1] == ' ');
            if (!ag) {
              ac++;
            }

            b.setValue("header:value#", z[aa].Substring(ac + 1));
          }
        }
      }

      ag = ConnectionStringUtil.IsNullOrEmpty(h.GetConnectionProperty("customurlparams"));
      if (!ag) {
        b.setValue("customurlparams", h.GetConnectionProperty("customurlparams"));
      }

      // Joins the provider's password property names with commas into sensitiveurlparams, so the
      // receiving side knows which names hold secrets.
      TextBuffer ak = new TextBuffer();
      foreach (string af in ProviderSettings.GetPasswordProperties()) {
        ag = ak.J() <= 0;
        if (!ag) {
          ak.Append(",");
        }

        ak.Append(af);
      }

      b.setValue("sensitiveurlparams", ak.ToString());
    }

    /// <summary>
    /// Splits a "name=value; name=value" cookie string on ';' and sends each trimmed entry through
    /// SetCookie. Entries without '=' are skipped, but they still use up an index, so in "x; a=1"
    /// the cookie a gets index 1.
    /// </summary>
    public static void ApplyCookieHeader(string b, HttpHeaderSet h) {
      string[] k = ConnectionStringUtil.IW(b, ';');
      for (int l = 0; l < k.Length; l++) {
        string m = k[l].Trim();
        bool q = m.IndexOf('=') <= -1;
        if (!q) {
          string s = StringHelper2.Substring(m, 0, m.IndexOf('='));
          string y = "";
          // When '=' is the entry's last character, the value stays "", so "b=" becomes cookie b
          // with an empty value.
          q = m.IndexOf('=') >= m.Length - 1;
          if (!q) {
            y = StringHelper2.Substring(m, m.IndexOf('=') + 1);
          }

          // The loop index is passed as the cookie index and is never negative, so this call
          // always takes SetCookie's indexed branch.
          SetCookie(h, s, y, l);
        }
      }
    }

    /// <summary>
    /// Writes one cookie name/value pair. An index of zero or more sets the indexed entries; a
    /// negative index falls back to the "cookiename#" and "cookievalue#" keys.
    /// </summary>
    private static void SetCookie(HttpHeaderSet b, string h, string k, int l) {
      bool m = l <= -1;
      if (!m) {
        b.setValue("cookiename", h, l);
        b.setValue("cookievalue", k, l);
      } else {
        b.setValue("cookiename#", h);
        b.setValue("cookievalue#", k);
      }
    }

    /// <summary>
    /// Returns the right-hand side of every SqlCriteria in the tree whose left side is a
    /// SqlGeneralColumn equal to h. A null tree gives null rather than an empty array.
    /// </summary>
    internal static SqlExpression[] CollectMatchingValues(SqlConditionNode b, string h) {
      RecordList<SqlExpression> k;
      SimpleList<SqlExpression> l;
      SqlExpression m;
      SqlCriteria q;
      SqlCondition s;
      SqlExpression[] y;
      bool z = !(b == null);
      if (!z) {
        y = null;
      } else {
        k = new RecordList<SqlExpression>();
        k.Add(b);
        l = new SimpleList<SqlExpression>();
        // k serves as a work list: each pass takes o(0), and a SqlCondition node adds both of its
        // children, so nested AND/OR groups are visited without recursion.
        for (; k.c() > 0; ) {
          m = k.o(0);
          z = !(m is SqlCriteria);
          if (!z) {
            q = (SqlCriteria)m;
            // Criteria written with the value on the left, such as "5 = col", do not match here;
            // only column-on-the-left criteria contribute.
            z = !(q.GetLeft() is SqlGeneralColumn) || !((SqlColumn)q.GetLeft()).Equals(h);
            if (!z) {
              l.Add(q.GetRight());
            }
          } else {
            z = !(m is SqlCondition);
            if (!z) {
              s = (SqlCondition)m;
              k.Add(s.GetLeft());
              k.Add(s.GetRight());
            }
          }
        }

        y = l.ToArray();
      }

      return y;
    }

    /// <summary>
    /// Walks the condition tree the same way as CollectMatchingValues but stops at the first match.
    /// When k is true, only LIKE criteria on the column count; when k is false, any operator
    /// counts. It returns null when nothing matches or the tree is null.
    /// </summary>
    public static SqlExpression FindMatchingValue(SqlConditionNode b, string h, bool k) {
      RecordList<SqlExpression> l;
      SqlExpression m;
      SqlCriteria q;
      SqlCondition s;
      SqlExpression y;
      bool z = !(b == null);
      if (!z) {
        y = null;
      } else {
        l = new RecordList<SqlExpression>();
        l.Add(b);
        for (; l.c() > 0; ) {
          m = l.o(0);
          z = !(m is SqlCriteria);
          if (!z) {
            q = (SqlCriteria)m;
            // The second part of this test reduces to k && operator != LIKE, which is what limits
            // matches to LIKE when k is set.
            z = !(q.GetLeft() is SqlGeneralColumn) || !((SqlColumn)q.GetLeft()).Equals(h) || k && (!k || !(q.GetOperator() == ComparisonType.LIKE));
            if (!z) {
              y = q.GetRight();
              return y;
            }
          } else {
            z = !(m is SqlCondition);
            if (!z) {
              s = (SqlCondition)m;
              l.Add(s.GetLeft());
              l.Add(s.GetRight());
            }
          }
        }

        y = null;
      }

      return y;
    }

    /// <summary>
    /// Finds the first parameter whose name matches the expression's parameter name through
    /// ConnectionStringUtil.O. It returns null when none matches.
    /// </summary>
    public static QueryParameter FindParameterByValue(QueryParameterCollection b, SqlValueExpression h) {
      int k = b.Size();
      int l = 0;
      for (; l < k; l++) {
        QueryParameter m = b.Get(l);
        string q = h.GetParameterName();
        // A name such as "@id" is compared from offset 1, skipping the '@'. A bare "@" or a name
        // without '@' is compared from offset 0.
        bool y = q.Length <= 1 || !('@' == q[0]);
        if (!y) {
          y = !ConnectionStringUtil.O(q, 1, m.GetName(), 0);
          if (!y) {
            return m;
          }
        } else {
          y = !ConnectionStringUtil.O(q, 0, m.GetName(), 0);
          if (!y) {
            return m;
          }
        }
      }

      return null;
    }

    /// <summary>
    /// Fills each parameter placeholder in the parsed statement with a SqlValue built from the
    /// matching QueryParameter's data type and original value, plus k. It does nothing when there
    /// is no parser, no statement or no parameter list.
    /// </summary>
    public static void BindParameters(SqlParser b, QueryParameterCollection h, string k) {
      SqlCollection<SqlValueExpression> l;
      int m;
      SqlValueExpression q;
      QueryParameter s;
      bool y = b == null || b.GetStatement() == null;
      if (!y) {
        l = b.GetStatement().GetParameterList();
        y = l == null;
        if (!y) {
          // Statements with a callable or EXEC part bind by position; every other statement binds
          // by name.
          y = b.GetCallable() == null && b.GetExec() == null;
          SqlCollectionEnum<SqlValueExpression> z;
          object[] aa;
          if (!y) {
            m = 0;
            z = l.GetEnumerator();
            try {
              for (; z.MoveNext();) {
                q = z.Current;
                // Positional binding: the m-th placeholder takes the m-th collection entry. If the
                // collection runs short, GetParameterAt returns null and the method throws.
                s = GetParameterAt(h, m);
                y = !(s == null);
                if (!y) {
                  string ag = "EvdeFenStatement";
                  string ak = "Unable to bind the parameter: {0}.";
                  aa = new object[1];
                  aa[0] = q.GetParameterName();
                  throw new KeywordException(ag, MessageFormatter.Format(ak, aa));
                }

                // The placeholder's value is replaced in place, so the parsed statement itself
                // carries the bound values afterwards.
                q.UpdateValue(new SqlValue(s.GetDataType(), s.GetOriginalValue(), k));
                m++;
              }
            } finally {
              y = z == null;
              if (!y) {
                z.Dispose();
              }
            }
          } else {
            z = l.GetEnumerator();
            try {
              for (; z.MoveNext();) {
                q = z.Current;
                // Named binding ignores a leading '@' on either side, so placeholder "@id" binds
                // to a parameter named "id" and the reverse.
                s = FindParameterByName(h, q.GetParameterName());
                y = !(s == null);
                if (!y) {
                  string af = "EvdeFenStatement";
                  string ag = "Unable to bind the parameter: {0}.";
                  aa = new object[1];
                  aa[0] = q.GetParameterName();
                  throw new KeywordException(af, MessageFormatter.Format(ag, aa));
                }

                q.UpdateValue(new SqlValue(s.GetDataType(), s.GetOriginalValue(), k));
              }
            } finally {
              y = z == null;
              if (!y) {
                z.Dispose();
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// A RowCountResultSet reports its count through XP; every other result set reports
    /// GetRowsAffected.
    /// </summary>
    public static long GetResultRowCount(IResultSet b) {
      long h;
      bool k = !(b is RowCountResultSet);
      if (!k) {
        h = ((RowCountResultSet)b).XP();
      } else {
        h = b.GetRowsAffected();
      }

      return h;
    }

    /// <summary>
    /// Logs one fetched page, for example "Page successful: 12 results (40 ms). NextPage: [abc]."
    /// The NextPage part is added only when h is non-null, and the text goes to RC with the
    /// argument 2.
    /// </summary>
    public static void LogPageSuccess(NativeConnection2 b, string h, long k, long l) {
      TextBuffer m = new TextBuffer();
      TextBuffer y = m;
      string z = "Page successful: {0} results ({1} ms).";
      object[] q = new object[2];
      q[0] = k;
      // l is the StopwatchClock reading taken when the request started, so this difference is the
      // elapsed time in milliseconds.
      q[1] = StopwatchClock.ElapsedMilliseconds() - l;
      y.Append(MessageFormatter.Format(z, q));
      bool s = h == null;
      if (!s) {
        TextBuffer aa = m.Append(" ");
        string ac = "NextPage: [{0}].";
        q = new object[1];
        q[0] = h;
        aa.Append(MessageFormatter.Format(ac, q));
      }

      b.RC(m.ToString(), 2);
    }

    /// <summary>
    /// Logs a finished query, with its original SQL text and a schema-only note when the execution
    /// mode says so, and sends the text to RC with the argument 1.
    /// </summary>
    public static void LogQueryExecuted(NativeConnection2 b, SqlParser h, int k, long l, long m) {
      TextBuffer q = new TextBuffer();
      TextBuffer aa = q;
      string ac = "Executed query: [{0}].";
      bool s;
      object[] y = new object[1];
      y[0] = h.GetOriginal();
      aa.Append(MessageFormatter.Format(ac, y));
      bool z = !ExecutionModes.IsSchemaOnly(k);
      if (!z) {
        q.Append(" ").Append(MessageFormatter.Format("Mode: [Schema Only]."));
      }

      s = !(h.GetSelect() == null);
      // The result count appears only for SELECT statements with a non-negative l; other
      // statements, or a negative count, log only the elapsed time, e.g. "Success: (8 ms).".
      z = !s || l < 0;
      if (!z) {
        TextBuffer ag = q.Append(" ");
        string ak = "Success: {0} results ({1} ms).";
        y = new object[2];
        y[0] = l;
        y[1] = StopwatchClock.ElapsedMilliseconds() - m;
        ag.Append(MessageFormatter.Format(ak, y));
      } else {
        TextBuffer am = q.Append(" ");
        string an = "Success: ({0} ms).";
        y = new object[1];
        y[0] = StopwatchClock.ElapsedMilliseconds() - m;
        am.Append(MessageFormatter.Format(an, y));
      }

      b.RC(q.ToString(), 1);
    }

    public static QueryParameter FindParameterByName(QueryParameterCollection b, string h) {
      for (int k = 0; k < b.Size(); k++) {
        QueryParameter l = b.Get(k);
        bool z = !(l != null);
        if (!z) {
          int m = h.StartsWith("@") ? 1 : 0;
          string q = l.GetName();
          int s = q.StartsWith("@") ? 1 : 0;
          z = !ConnectionStringUtil.O(h, m, q, s);
          if (!z) {
            return l;
          }
        }
      }

      return null;
    }

    /// <summary>
    /// Returns the parameter at index h, or null when the collection is null or h is not below
    /// Size().
    /// </summary>
    public static QueryParameter GetParameterAt(QueryParameterCollection b, int h) {
      QueryParameter k;
      bool l = b == null || !(h < b.Size());
      if (!l) {
        k = b.Get(h);
      } else {
        k = null;
      }

      return k;
    }

    /// <summary>
    /// Adds the character codes of b and returns the sum as decimal text; for example, "ab" gives
    /// 97 + 98 = "195".
    /// </summary>
    public static string ComputeNameHash(string b) {
      long h = 0;
      for (int k = 0; k < b.Length; k++) {
        char l = b[k];
        h += (int)l;
      }

      return "" + h;
    }

    /// <summary>
    /// Builds a column alias for a formula from its name and arguments. Results longer than 15
    /// characters are replaced by "rsbexpr" plus ComputeNameHash of the full text, which keeps
    /// aliases short and the same for the same formula.
    /// </summary>
    public static string GetFormulaAlias(SqlFormulaColumn b) {
      TextBuffer h = new TextBuffer();
      AppendFormulaParts(b, h);
      string k = h.ToString();
      bool l = k.Length <= 15;
      if (!l) {
        k = "rsbexpr" + ComputeNameHash(k);
      }

      return k;
    }

    /// <summary>
    /// Recursively appends the formula's column name and, with a "_" before each, every argument:
    /// nested formulas through recursion, columns by name, and other expressions by their evaluated
    /// value.
    /// </summary>
    private static void AppendFormulaParts(SqlFormulaColumn b, TextBuffer h) {
      bool s = h.J() <= 0;
      if (!s) {
        h.Append("_");
      }

      h.Append(b.GetColumnName());
      using (SqlCollectionEnum<SqlExpression> k = b.GetParameters().GetEnumerator()) {
        for (; k.MoveNext();) {
          SqlExpression l = k.Current;
          s = !(l is SqlFormulaColumn);
          if (!s) {
            AppendFormulaParts((SqlFormulaColumn)l, h);
          } else {
            // Wildcard arguments, as in COUNT(*), add nothing to the alias.
            bool m = l is SqlWildcardColumn;
            s = m;
            if (!s) {
              string q = "";
              s = !(l is SqlColumn);
              if (!s) {
                q = ((SqlColumn)l).GetColumnName();
              } else {
                // An argument that cannot be evaluated leaves q as "", so "_" followed by
                // EscapeName("") is still appended for it.
                try {
                  q = l.Evaluate().GetValueAsString("");
                } catch (Exception) {
                }
              }

              h.Append("_" + EscapeName(q));
            }
          }
        }
      }
    }

    private static string EscapeName(string b) {
      return ConnectionStringUtil.Qm(b);
    }

    /// <summary>
    /// True only for boxed built-in numeric types. null, char, bool and numeric strings all give
    /// false.
    /// </summary>
    public static bool IsNumericValue(object b) {
      return b is sbyte || b is byte || b is short || b is ushort || b is int || b is uint || b is long || b is ulong || b is float || b is double || b is decimal;
    }

    /// <summary>
    /// Wraps every failure of int.Parse (null, bad format, or overflow such as "2147483648") in a
    /// KeywordException that keeps the original exception as its inner exception.
    /// </summary>
    public static int ParseIntOrThrow(string b) {
      try {
        return int.Parse(b);
      } catch (Exception h) {
        throw new KeywordException("mirorel:parseint", MessageFormatter.Format("The value {0} is not a valid integer.", b), h);
      }
    }

    /// <summary>
    /// Groups numeric type codes into SqlValueType categories. Code 3 is BOOLEAN; 2, 7, 8, 10, 11,
    /// 12 and 15 are NUMBER; 5, 6 and 17 are DATETIME. Every other code, listed or not, is STRING.
    /// </summary>
    public static SqlValueType ToSqlValueType(int b) {
      SqlValueType h;
      int k = b;

      switch (k) {
        case 3: {
          h = SqlValueType.BOOLEAN;
          break;
        }

        case 2:
        case 7:
        case 8:
        case 10:
        case 11:
        case 12:
        case 15: {
          h = SqlValueType.NUMBER;
          break;
        }

        case 5:
        case 6:
        case 17: {
          h = SqlValueType.DATETIME;
          break;
        }

        case 1:
        case 13:
        case 16: {
          h = SqlValueType.STRING;
          break;
        }

        default: {
          h = SqlValueType.STRING;
          break;
        }
      }

      return h;
    }

    /// <summary>
    /// Removes from the SELECT list every column whose name appears in h, compared
    /// case-insensitively. When nothing is removed, or the query has no select list or uses "*",
    /// the original SQLQuery instance is returned unchanged.
    /// </summary>
    public static SQLQuery FilterSelectColumns(SQLQuery b, ColumnInfoCollection h) {
      bool af = h == null;
      if (!af) {
        SqlParser k = b.GetQuery();
        af = k.GetSelect() == null || k.GetSelect().IsAsteriskQuery() || k.GetSelect().GetColumns() == null;
        if (!af) {
          SqlCollection<SqlColumn> l = k.GetSelect().GetColumns();
          SqlCollection<SqlColumn> m = new SqlCollection<SqlColumn>();
          using (SqlCollectionEnum<SqlColumn> ag = l.GetEnumerator()) {
            for (; ag.MoveNext();) {
              SqlColumn q = ag.Current;
              bool s = false;
              for (int y = 0; y < h.g(); y++) {
                af = !ConnectionStringUtil.EqualsIgnoreCase(h.GetColumnAt(y).GetColumnName(), q.GetColumnName());
                if (!af) {
                  s = true;
                  break;
                }
              }

              af = s;
              if (!af) {
                m.Add(q);
              }
            }
          }

          // A new query is built only when some column was dropped; otherwise callers get back the
          // same object they passed in.
          af = l.Size() == m.Size();
          if (!af) {
            // The parser is cloned so that changing its columns leaves the caller's query
            // untouched. The copy keeps the command type, query and batch ids, prepared result and
            // settings.
            SqlParser z = (SqlParser)k.Clone();
            z.GetSelect().SetColumns(m);
            SQLQuery aa = new SQLQuery(z, b.GetCommandType(), b.GetQueryId(), b.GetBatchId());
            aa.SetPrepared(b.GetPreparedResult());
            aa.SetSettings(b.GetSettings());
            return aa;
          }
        }
      }

      return b;
    }

    /// <summary>
    /// Maps the same numeric type codes used by ToSqlValueType to DbType values. For example, 5
    /// gives Date, 6 gives DateTime and 17 gives Time, while unlisted codes fall back to
    /// DbType.String.
    /// </summary>
    public static DbType ToDbTypeFromCode(int b) {
      DbType h;
      int k = b;

      switch (k) {
        case 3: {
          h = DbType.Boolean;
          break;
        }

        case 7: {
          h = DbType.Decimal;
          break;
        }

        case 8:
        case 15: {
          h = DbType.Double;
          break;
        }

        case 2:
        case 10: {
          h = DbType.Int16;
          break;
        }

        case 11: {
          h = DbType.Int32;
          break;
        }

        case 12: {
          h = DbType.Int64;
          break;
        }

        case 5: {
          h = DbType.Date;
          break;
        }

        case 6: {
          h = DbType.DateTime;
          break;
        }

        case 17: {
          h = DbType.Time;
          break;
        }

        case 13: {
          h = DbType.Object;
          break;
        }

        default: {
          h = DbType.String;
          break;
        }
      }

      return h;
    }

    /// <summary>
    /// Column lookup by table name only; catalog and schema are passed as null.
    /// </summary>
    public static ColumnInfo[] ListColumns(IDataConnection b, string h) {
      return GetColumnsOrThrow(b, null, null, h);
    }

    /// <summary>
    /// Fetches the columns of table l. A failure inside GetColumns is rethrown as a
    /// KeywordException tagged "ListColumns".
    /// </summary>
    public static ColumnInfo[] GetColumnsOrThrow(IDataConnection b, string h, string k, string l) {
      ColumnInfo[] m = null;
      try {
        m = b.GetColumns(h, k, l);
      } catch (Exception q) {
        throw new KeywordException("ListColumns", ConnectionStringUtil.On(q), q);
      }

      ColumnInfo[] s;
      // A null or empty column array counts as "table not found". This check sits outside the try,
      // so its error is not wrapped a second time.
      bool y = m != null && m.Length != 0;
      if (!y) {
        throw MessageFormatter.CreateError("ListColumns", "A table could not be found that matches {0}.", new object[] {l});
      }

      s = m;
      return s;
    }

    public static ColumnInfoCollection GetTableMetadata(IDataConnection b, string h) {
      return GetTableMetadataFiltered(b, null, null, h);
    }

    public static ColumnInfoCollection GetTableMetadataFiltered(IDataConnection b, string h, string k, string l) {
      return new ColumnInfoCollection(GetColumnsOrThrow(b, h, k, l));
    }

    /// <summary>
    /// Reads the connection stored under "connection" in the HttpClientHelper and looks up table h,
    /// with views included only when k is true.
    /// </summary>
    public static TableInfo GetTableInfo(HttpClientHelper b, string h, bool k) {
      return FindTableInfo((IDataConnection)b.GetObject("connection"), null, null, h, k, false);
    }

    /// <summary>
    /// Finds the single table, or view when m is true, named l. It throws when the name is not
    /// found or when it appears among both tables and views.
    /// </summary>
    public static TableInfo FindTableInfo(IDataConnection b, string h, string k, string l, bool m, bool q) {
      TableCollection s = new TableCollection();
      TableCollection y = new TableCollection();
      NativeConnection2 z;
      TableInfo ac;
      // On a NativeConnection2, views come back in the same collection (through r with true) as
      // tables, so y stays empty. RemoveMatching(1001, "") is applied unless q is true.
      bool af = !(b is NativeConnection2);
      if (!af) {
        z = (NativeConnection2)b;
        af = !m;
        if (!af) {
          s = z.r(h, k, l, true);
          af = q;
          if (!af) {
            s.RemoveMatching(1001, "");
          }
        } else {
          s = z.e(h, k, l);
          af = q;
          if (!af) {
            s.RemoveMatching(1001, "");
          }
        }
      } else {
        try {
          s = new TableCollection(b.GetTables(h, k, l));
          y = m ? new TableCollection(b.GetViews(h, k, l)) : new TableCollection();
        } catch (Exception aa) {
          throw new KeywordException("ListTables", ConnectionStringUtil.On(aa), aa);
        }
      }

      // A view counts as found only when views were requested (m).
      af = s.ContainsName(l) || m && y.ContainsName(l);
      object[] ag;
      if (!af) {
        string ao = "ListTables";
        string ap = "A table could not be found that matches {0}.";
        ag = new object[1];
        ag[0] = l;
        throw MessageFormatter.CreateError(ao, ap, ag);
      }

      // The same name in both the table list and the view list is treated as ambiguous. On the
      // NativeConnection2 path y is empty, so this check cannot fire there.
      af = !s.ContainsName(l) || !y.ContainsName(l);
      if (!af) {
        string @as = "ListTables";
        string av = "Only one table was requested, yet information for multiple tables was returned when searching for {0}";
        ag = new object[1];
        ag[0] = l;
        throw MessageFormatter.CreateError(@as, av, ag);
      }

      af = !s.ContainsName(l);
      if (!af) {
        ac = s.GetByName(l);
      } else {
        ac = y.GetByName(l);
      }

      return ac;
    }

    /// <summary>
    /// Returns the ColumnInfo named b from h, or null when h is null or h.p() is true. A failure
    /// during the lookup is turned into an "Unrecognized column" error naming the first table in h.
    /// </summary>
    public static ColumnInfo FindColumnInfo(string b, ColumnInfoCollection h) {
      ColumnInfo k = null;
      ColumnInfo m;
      try {
        bool q = h == null || h.p();
        if (!q) {
          k = h.ContainsName(b);
        }
      } catch (Exception l) {
        object[] s = new object[3];
        s[0] = b;
        s[1] = h.GetTableNameAt(0);
        s[2] = l;
        throw MessageFormatter.CreateError("SQLParser", "Unrecognized column [{0}] in query for table [{1}].", s);
      }

      m = k;
      return m;
    }

    /// <summary>
    /// Records the column side of a criterion in builder h: it passes OperandKind.COLUMN to AF, and
    /// for a known column passes the ColumnInfo to Au and a name to AG. For an unknown column only
    /// the kind is set.
    /// </summary>
    public static ColumnCriteriaBuilder BuildColumnCriteria(SqlGeneralColumn b, ColumnCriteriaBuilder h, ColumnInfoCollection k, string l) {
      h.AF(QueryHelper.OperandKind.COLUMN);
      ColumnInfo m = FindColumnInfo(b.GetColumnName(), k);
      string q;
      ColumnCriteriaBuilder s;
      bool y = m == null;
      if (!y) {
        h.Au(m);
        // When l names an extra-info key, that extra info gives the name sent to the API. For
        // example, with l = "APIName" and extra info "summary", "summary" is used; otherwise the
        // column's own name is used.
        q = !ConnectionStringUtil.IsNullOrEmpty(l) ? m.GetExtraInfo(l) : "";
        y = !ConnectionStringUtil.IsNullOrEmpty(q);
        if (!y) {
          q = m.GetColumnName();
        }

        h.AG(q);
      }

      s = h;
      return s;
    }

    /// <summary>
    /// Records the value side of a criterion: its kind goes to AF and its text to AG. A NULL value
    /// is handled last and overrides both, with the NULL kind and a null text.
    /// </summary>
    public static ColumnCriteriaBuilder AppendValue(SqlValueExpression b, ColumnCriteriaBuilder h) {
      SqlValue k = b.Evaluate();
      ColumnCriteriaBuilder l;
      bool m = !(k.GetValueType() == SqlValueType.STRING);
      if (!m) {
        h.AF(QueryHelper.OperandKind.STRING);
      }

      m = !(k.GetValueType() == SqlValueType.DATETIME);
      if (!m) {
        h.AF(QueryHelper.OperandKind.DATETIME);
      } else {
        m = !(k.GetValueType() == SqlValueType.NUMBER);
        if (!m) {
          h.AF(QueryHelper.OperandKind.FLOAT);
        } else {
          m = !(k.GetValueType() == SqlValueType.BOOLEAN);
          if (!m) {
            h.AF(QueryHelper.OperandKind.BOOLEAN);
          }
        }
      }

      h.AG(k.GetValueAsString(null));
      // This check must come after the general AG call so that a SQL NULL ends up with a null text
      // instead of whatever GetValueAsString(null) returned.
      m = !(k.GetValueType() == SqlValueType.NULL);
      if (!m) {
        h.AF(QueryHelper.OperandKind.NULL);
        h.AG(null);
      }

      l = h;
      return l;
    }

    /// <summary>
    /// Records an IN-list. Each item is evaluated to text, and items that fail to evaluate are
    /// silently left out, so the list passed to Ak can be shorter than the SQL list.
    /// </summary>
    public static ColumnCriteriaBuilder AppendValueList(SqlExpressionList b, ColumnCriteriaBuilder h) {
      SimpleList<string> k = new SimpleList<string>();
      foreach (SqlExpression l in b.GetExprList()) {
        try {
          k.Add(l.Evaluate().GetValueAsString(""));
        } catch (Exception) {
        }
      }

      h.Ak(k);
      h.AF(QueryHelper.OperandKind.ARRAY);
      return h;
    }

    /// <summary>
    /// Fills the first URL template in h that can be fully resolved, replacing "{name}"
    /// placeholders (matched case-insensitively) with parameter values. On success, b keeps only
    /// the parameters that template did not use.
    /// </summary>
    public static string SubstituteUrlTemplate(SimpleList<QueryParam> b, string[] h, bool k, bool l, bool m) {
      string q = "";
      SimpleList<QueryParam> s = new SimpleList<QueryParam>();
      // Exchange sort that puts the templates with the most '{' first, so the most specific
      // template is tried first. For ["/a/{x}", "/a/{x}/b/{y}"], the second one moves to the
      // front.
      for (int y = 0; y < h.Length; y++) {
        for (int z = y + 1; z < h.Length; z++) {
          int aa = 0;
          for (int ac = 0; ac < h[y].Length; ac++) {
            bool ax = !(h[y][ac] == '{');
            if (!ax) {
              aa++;
            }
          }

          int af = 0;
          for (int ag = 0; ag < h[z].Length; ag++) {
            bool ak = !(h[z][ag] == '{');
            if (!ak) {
              af++;
            }
          }

          bool am = af <= aa;
          if (!am) {
            string an = h[y];
            h[y] = h[z];
            h[z] = an;
          }
        }
      }

      // With only x given, "/a/{x}/b/{y}" still has braces after substitution, so the loop moves
      // on; "/a/{x}" becomes "/a/1", b is left without x, and the loop stops.
      for (int ao = 0; ao < h.Length; ao++) {
        s = new SimpleList<QueryParam>();
        q = h[ao];
        for (int ap = 0; ap < b.K(); ap++) {
          QueryParam @as = b.yO(ap);
          // k chooses which parameter field (w or N) supplies the placeholder name, and m passes
          // the value through mr first. Only the first occurrence of each placeholder is replaced.
          string av = k ? @as.w : @as.N;
          string ax = "{" + av.ToLower() + "}";
          bool ba = !q.ToLower().Contains(ax);
          if (!ba) {
            int bd = q.ToLower().IndexOf(ax);
            string bh = m ? ConnectionStringUtil.mr(@as.Y) : @as.Y;
            q = StringHelper2.Substring(q, 0, bd) + bh + StringHelper2.Substring(q, bd + ax.Length);
          } else {
            s.Add(@as);
          }
        }

        // A template counts as resolved only when no '{' or '}' remains; b is changed only for the
        // template that resolves.
        bool pending = q.IndexOf('{') != -1 || !(q.IndexOf('}') == -1);
        if (!pending) {
          b.Clear();
          b.AddRange(s);
          break;
        }
      }

      // When even the last template tried keeps both braces and l is true, BuildRequiredMessage
      // reports the missing names. Otherwise the partly filled text, or "" for an empty h, is
      // returned.
      bool unresolved = q.IndexOf('{') == -1 || q.IndexOf('}') == -1;
      if (!unresolved) {
        q = l ? BuildRequiredMessage(h) : q;
      }

      string result = q;
      return result;
    }

    /// <summary>
    /// Builds and throws an error listing the placeholder names of each template, uppercased, from
    /// last to first. For ["/a/{x}", "/a/{x}/b/{y}"] it reads "At least X and Y, or X should be
    /// specified in this SQL statement." It returns "" only when no placeholder was found.
    /// </summary>
    public static string BuildRequiredMessage(string[] b) {
      bool h = false;
      TextBuffer k = new TextBuffer();
      k.Append("At least ");
      for (int l = b.Length - 1; l >= 0; l--) {
        SimpleList<string> m = ExtractBetween(b[l], "{", "}");
        for (int q = 0; q < m.K(); q++) {
          h = true;
          k.Append(m.yO(q).ToUpper());
          bool y = q >= m.K() - 1;
          if (!y) {
            k.Append(" and ");
          }
        }

        bool s = l <= 0;
        if (!s) {
          k.Append(", or ");
        }
      }

      k.Append(" should be specified in this SQL statement.");
      bool z = !h;
      if (!z) {
        throw new KeywordException("500", k.ToString());
      }

      return "";
    }

    /// <summary>
    /// Returns every piece of text between an h and the next k. Each search resumes from the
    /// closing marker, so "{x}/{y}" yields x and y. It returns null when any argument is null or
    /// empty.
    /// </summary>
    private static SimpleList<string> ExtractBetween(string b, string h, string k) {
      SimpleList<string> l = null;
      bool y = ConnectionStringUtil.IsNullOrEmpty(b) || ConnectionStringUtil.IsNullOrEmpty(h) || ConnectionStringUtil.IsNullOrEmpty(k);
      if (!y) {
        l = new SimpleList<string>();
        int m = 0;
        int q = 0;
        for (; m > -1 && q > -1; ) {
          m = b.IndexOf(h, q);
          y = m <= -1;
          if (!y) {
            q = b.IndexOf(k, m);
            y = q <= -1;
            if (!y) {
              l.Add(StringHelper2.Substring(b, m + h.Length, q));
            }
          }
        }
      }

      return l;
    }

    /// <summary>
    /// Builds "?name=value&amp;name=value" from field w and value Y, with the value passed through
    /// mr when h is true. For example, [a=1, b=2] gives "?a=1&amp;b=2", and an empty list gives "".
    /// </summary>
    public static string BuildQueryString(SimpleList<QueryParam> b, bool h) {
      string k = "";
      int l = b.K();
      bool y = l <= 0;
      if (!y) {
        k += "?";
      }

      for (int m = 0; m < l; m++) {
        string q = b.yO(m).w + "=" + (h ? ConnectionStringUtil.mr(b.yO(m).Y) : b.yO(m).Y);
        k += m == l - 1 ? q : q + "&";
      }

      return k;
    }

    public static void AddExtraInfoColumn(ColumnInfo b, HttpHeaderSet h, string k, string l, string m) {
      AddExtraInfoValue(b, h, k, l, m, "");
    }

    /// <summary>
    /// When the column has extra info under key k, header l receives that info with the prefix q in
    /// front, and header m receives the column's name; otherwise neither header is touched.
    /// </summary>
    public static void AddExtraInfoValue(ColumnInfo b, HttpHeaderSet h, string k, string l, string m, string q) {
      string s = b.GetExtraInfo(k);
      bool y = ConnectionStringUtil.IsNullOrEmpty(s);
      if (!y) {
        h.setValue(l, q + s);
        h.setValue(m, b.GetColumnName());
      }
    }

    /// <summary>
    /// Splits a criterion into column and value builders for the three shapes handled: column op
    /// value, column IN list, and value op column. It returns true only when both builders got an
    /// operand kind other than NONE.
    /// </summary>
    public static bool AppendCriteria(SqlCriteria b, ColumnCriteriaBuilder h, ColumnCriteriaBuilder k, ColumnInfoCollection l, ref ComparisonType m, string q) {
      bool s;
      bool y = !(b.GetLeft() is SqlGeneralColumn) || !(b.GetRight() is SqlValueExpression);
      if (!y) {
        BuildColumnCriteria((SqlGeneralColumn)b.GetLeft(), h, l, q);
        AppendValue((SqlValueExpression)b.GetRight(), k);
      } else {
        y = !(b.GetLeft() is SqlGeneralColumn) || !(b.GetRight() is SqlExpressionList);
        if (!y) {
          BuildColumnCriteria((SqlGeneralColumn)b.GetLeft(), h, l, q);
          AppendValueList((SqlExpressionList)b.GetRight(), k);
        } else {
          // For "5 < col" the sides are swapped into the column-first form, and the operator is
          // flipped through the ref parameter so it reads col > 5.
          y = !(b.GetRight() is SqlGeneralColumn) || !(b.GetLeft() is SqlValueExpression);
          if (!y) {
            BuildColumnCriteria((SqlGeneralColumn)b.GetRight(), h, l, q);
            AppendValue((SqlValueExpression)b.GetLeft(), k);
            InvertComparison(ref m);
          }
        }
      }

      s = h.XA() != QueryHelper.OperandKind.NONE && !(k.XA() == QueryHelper.OperandKind.NONE);
      return s;
    }

    /// <summary>
    /// Mirrors an ordering operator, so BIGGER becomes SMALLER and BIGGER_EQUAL becomes
    /// SMALLER_EQUAL, and the reverse. Equality, LIKE and other operators stay as they are.
    /// </summary>
    public static void InvertComparison(ref ComparisonType b) {
      // Each test reads the saved original s rather than b; testing b would let BIGGER, once
      // changed to SMALLER, be flipped straight back by the next check.
      ComparisonType s = b;
      bool h = !(s == ComparisonType.BIGGER);
      if (!h) {
        b = ComparisonType.SMALLER;
      }

      h = !(s == ComparisonType.SMALLER);
      if (!h) {
        b = ComparisonType.BIGGER;
      }

      h = !(s == ComparisonType.BIGGER_EQUAL);
      if (!h) {
        b = ComparisonType.SMALLER_EQUAL;
      }

      h = !(s == ComparisonType.SMALLER_EQUAL);
      if (!h) {
        b = ComparisonType.BIGGER_EQUAL;
      }
    }

    /// <summary>
    /// Writes the XML API script for a table: an info element with column attrs, pseudo-column
    /// inputs placed after the regular columns, one api:set per header, and method blocks. z
    /// chooses Qm or xx to render the table and column names.
    /// </summary>
    public static string BuildApiScript(TableInfo b, ColumnInfo[] h, HttpHeaderSet k, string l, string m, string q, string s, string y, bool z) {
      string aa = z ? ConnectionStringUtil.Qm(b.GetTableName()) : ConnectionStringUtil.xx(b.GetTableName(), false, true);
      TextBuffer ac = new TextBuffer();
      AppendTableOtherAttributes(b, ac);
      // The starting capacity of 200 characters per column only sizes the buffer; longer output
      // still grows it.
      TextBuffer af = new TextBuffer(h.Length * 200);
      TextBuffer ag = new TextBuffer();
      af.Append("<api:script xmlns:api=\"http://apiscript.com/ns?v1\" xmlns:xs=\"http://www.vendor.example/ns/rsbscript/2\" xmlns:other=\"http://apiscript.com/ns?v1\">\r\n");
      // ac is turned into text here, before the column loop reuses the same buffer for each
      // column's own "other:" attributes.
      af.Append("  <api:info title=\"" + aa + "\" description=\"" + b.GetRemark() + "\"" + ac + ">\r\n");
      foreach (ColumnInfo ak in h) {
        bool am = false;
        try {
          // An IsPseudoColumn value that cannot be parsed leaves the column treated as a regular
          // one.
          am = ConnectionStringUtil.ParseBool(ak.GetExtraInfo("IsPseudoColumn"), false);
        } catch (Exception) {
        }

        if (!am) {
          af.Append("    " + BuildColumnElement(ak, b.GetTableType(), ac, z, am) + "\r\n");
        } else {
          ag.Append("    " + BuildColumnElement(ak, b.GetTableType(), ac, z, am) + "\r\n");
        }
      }

      af.Append(ag);
      af.Append("  </api:info>\r\n\r\n");
      bool bd = k == null;
      if (!bd) {
        string[] bh = k.getNames();
        for (int ao = 0; ao < bh.Length; ao++) {
          string ap = bh[ao];
          // A header whose getValue throws KeywordException is written with the value "NULL".
          string @as = "NULL";
          try {
            @as = k.getValue(ap);
          } catch (KeywordException) {
          }

          af.Append("  <api:set attr=\"").Append(ConnectionStringUtil.xx(ap, false, true)).Append("\" value=\"").Append(@as).Append("\" />\r\n");
        }
      }

      af.Append(BuildMethodScript("GET", l));
      // Views get only the GET block; tables also get POST, MERGE, DELETE and GETDELETED. Any of
      // these whose operation name is empty produces no text.
      bd = ConnectionStringUtil.EqualsIgnoreCase(b.GetTableType(), "VIEW");
      if (!bd) {
        af.Append(BuildMethodScript("POST", m));
        af.Append(BuildMethodScript("MERGE", q));
        af.Append(BuildMethodScript("DELETE", s));
        af.Append(BuildMethodScript("GETDELETED", y));
      }

      af.Append("</api:script>");
      return af.ToString();
    }

    /// <summary>
    /// Renders one column as an "attr" element, or as an "input" element when m marks a pseudo
    /// column. The type comes from ColumnFilter.a, and key, size, readonly, references and "other:"
    /// attributes are added when they apply.
    /// </summary>
    private static string BuildColumnElement(ColumnInfo b, string h, TextBuffer k, bool l, bool m) {
      string q = ColumnFilter.a(b.GetDataType());
      string s = b.GetIsKey() ? " key=\"true\"" : "";
      // isrequired is always written, with an empty value when the column has no IsRequired info.
      string y = " isrequired=\"" + ConnectionStringUtil.Wu(b.GetExtraInfo("IsRequired"), "") + "\"";
      string z = GetSizeAttributes(b);
      string aa = GetReadonlyAttribute(b, h);
      string ac = ConnectionStringUtil.IsNullOrEmpty(b.GetReference()) ? "" : " references=\"" + b.GetReference() + "\"";
      AppendColumnOtherAttributes(b, k);
      string af = "<" + (m ? "input" : "attr") + " name=\"{0}\" xs:type=\"{1}\"{2}{3}{4}{5}{6} description=\"{7}\"{8}/>";
      return string.Format(af, (l ? ConnectionStringUtil.Qm(b.GetColumnName()) : ConnectionStringUtil.xx(b.GetColumnName(), false, true)), q, s, y, z, aa, ac, ConnectionStringUtil.QO(ConnectionStringUtil.Wu(b.GetDescription(), "")), k.ToString());
    }

    /// <summary>
    /// Size attributes depend on the data type code. Codes 12, 5, 6, 3, 11, 10 and 2 get none; 7, 8
    /// and 15 get columnsize, precision and scale; every other code gets columnsize only.
    /// </summary>
    private static string GetSizeAttributes(ColumnInfo b) {
      string h = "";
      bool l = b.GetDataType() != 12 && b.GetDataType() != 5 && b.GetDataType() != 6 && b.GetDataType() != 3 && b.GetDataType() != 11 && b.GetDataType() != 10 && b.GetDataType() != 2;
      if (l) {
        l = b.GetDataType() != 7 && b.GetDataType() != 8 && b.GetDataType() != 15;
        if (!l) {
          h = " columnsize=\"" + b.GetColumnSize() + "\" precision=\"" + b.GetPrecision() + "\" scale=\"" + b.GetScale() + "\"";
        } else {
          h = " columnsize=\"" + b.GetColumnSize() + "\"";
        }
      }

      return h;
    }

    /// <summary>
    /// Views get no readonly attribute at all; table columns always get readonly="true" or
    /// readonly="false".
    /// </summary>
    private static string GetReadonlyAttribute(ColumnInfo b, string h) {
      string k = "";
      bool m = ConnectionStringUtil.EqualsIgnoreCase(h, "VIEW");
      if (!m) {
        bool l = !b.GetIsReadonly();
        if (!l) {
          k = " readonly=\"true\"";
        } else {
          k = " readonly=\"false\"";
        }
      }

      return k;
    }

    /// <summary>
    /// Calls D(0) on the buffer, then appends each extra-info entry whose name starts with "other:"
    /// in any case, as a lowercase attribute name with its value passed through QO.
    /// </summary>
    private static void AppendColumnOtherAttributes(ColumnInfo b, TextBuffer h) {
      h.D(0);
      string[] k = b.ListExtraInfoNames();
      string[] l = k;
      for (int m = 0; m < l.Length; m++) {
        string q = l[m];
        bool y = !q.ToLower().StartsWith("other:");
        if (!y) {
          string s = b.GetExtraInfo(q);
          h.Append(" " + q.ToLower() + "=\"" + ConnectionStringUtil.QO(s) + "\"");
        }
      }
    }

    /// <summary>
    /// Same "other:" attribute rendering as for columns, applied to the table's own extra info.
    /// </summary>
    private static void AppendTableOtherAttributes(TableInfo b, TextBuffer h) {
      h.D(0);
      string[] k = b.ListExtraInfoNames();
      string[] l = k;
      for (int m = 0; m < l.Length; m++) {
        string q = l[m];
        bool y = !q.ToLower().StartsWith("other:");
        if (!y) {
          string s = b.GetExtraInfo(q);
          h.Append(" " + q.ToLower() + "=\"" + ConnectionStringUtil.QO(s) + "\"");
        }
      }
    }

    /// <summary>
    /// Returns an api:script block for one HTTP method that calls operation h. For example, ("GET",
    /// "list") gives method="GET" op="list". Either argument empty gives "".
    /// </summary>
    private static string BuildMethodScript(string b, string h) {
      string k = "";
      bool l = ConnectionStringUtil.IsNullOrEmpty(b) || ConnectionStringUtil.IsNullOrEmpty(h);
      if (!l) {
        k = "\r\n  <api:script method=\"{0}\">\r\n    <api:call op=\"{1}\">\r\n      <api:push/>\r\n    </api:call>\r\n  </api:script>\r\n";
        k = string.Format(k, b, h);
      }

      return k;
    }

    /// <summary>
    /// Stores the column's extra info under key k, after xs with "/" and "_", in h keyed by the
    /// lowercased column name; both key and value are lowercased, and empty info adds nothing.
    /// </summary>
    public static void CollectLowerExtraInfo(ColumnInfo b, KeyedRows<string, string> h, string k) {
      string l = b.GetExtraInfo(k);
      l = ConnectionStringUtil.xs(l, "/", "_");
      bool m = ConnectionStringUtil.IsNullOrEmpty(l);
      if (!m) {
        h.Put(b.GetColumnName().ToLower(), l.ToLower());
      }
    }

    /// <summary>
    /// When the column's extra-info flag l parses as true and the header set has a non-empty value
    /// under the column's name, that value is stored in k under the lowercased name.
    /// </summary>
    public static void CollectExtraInfoValue(ColumnInfo b, HttpHeaderSet h, ObjectDictionary k, string l) {
      string m = b.GetColumnName();
      string q = h.getValue(m);
      bool s = !ConnectionStringUtil.ParseBool(b.GetExtraInfo(l), false) || ConnectionStringUtil.IsNullOrEmpty(q);
      if (!s) {
        k.H(m.ToLower(), h.getValue(m));
      }
    }

    /// <summary>
    /// Rekeys h from names to consecutive integers starting at b.U() and records each lowercased
    /// name's integer in b. For example, with b.U() = 3 and h = {"Title": "x"}, b gains "title" → 3
    /// and h becomes {3: "x"}.
    /// </summary>
    public static void SwapDictionaryKeys(ObjectDictionary b, ObjectDictionary h) {
      int k = b.U();
      ObjectDictionary m = new ObjectDictionary();
      NodeEnumerator q = h.H();
      for (; q.MoveNext(); ) {
        string s = (string)q.GetCurrent();
        string y = (string)h.M(s);
        m.H(k, y);
        b.H(s.ToLower(), k);
        k++;
      }

      // The values are held in m first because h is cleared before it is refilled with the integer
      // keys.
      h.Clear();
      q = m.H();
      for (; q.MoveNext(); ) {
        k = (int)q.GetCurrent();
        h.H(k, m.M(k));
      }
    }

    public static void CopyDictionaryToList(ObjectDictionary b, CallbackList h, ObjectDictionary k) {
      for (; b.U() > h.v() && k.U() > 0; ) {
        h.Add(null);
      }

      NodeEnumerator l = k.H();
      for (; l.MoveNext(); ) {
        int m = (int)l.GetCurrent();
        bool q = h.v() < m + 1;
        if (!q) {
          h.I(m, k.M(m));
        } else {
          h.Q(m, k.M(m));
        }
      }
    }

    /// <summary>
    /// True when an INSERT, UPDATE, DELETE or UPSERT statement carries a SELECT part; any other
    /// statement, or null, gives false.
    /// </summary>
    public static bool HasSelectClause(SqlStatement b) {
      bool h;
      bool k = !(b is SqlInsertStatement) || ((SqlInsertStatement)b).GetSelect() == null;
      if (!k) {
        h = true;
      } else {
        k = !(b is SqlUpdateStatement) || ((SqlUpdateStatement)b).GetSelect() == null;
        if (!k) {
          h = true;
        } else {
          k = !(b is SqlDeleteStatement) || ((SqlDeleteStatement)b).GetSelect() == null;
          if (!k) {
            h = true;
          } else {
            k = !(b is SqlUpsertStatement) || ((SqlUpsertStatement)b).GetSelect() == null;
            if (!k) {
              h = true;
            } else {
              h = false;
            }
          }
        }
      }

      return h;
    }

    /// <summary>
    /// True for stored-procedure calls, and for queries that have no parsed statement and are not
    /// pass-through.
    /// </summary>
    public static bool IsPlainStatement(SQLQuery b, NativeConnection2 h) {
      bool k = IsPassThroughQuery(h, b);
      bool l = b.GetQuery().IsStoredProcedure();
      bool m;
      bool q = l;
      if (!q) {
        l = !k && b.GetQuery().GetStatement() == null;
      }

      m = l;
      return m;
    }

    /// <summary>
    /// A query is pass-through only with command type 1, and only when either JR() is true on the
    /// connection or the parsed statement is a SqlPassThroughStatement.
    /// </summary>
    public static bool IsPassThroughQuery(NativeConnection2 b, SQLQuery h) {
      return h.GetCommandType() == 1 && (b.JR() || h.GetQuery().GetStatement() is SqlPassThroughStatement);
    }

    /// <summary>
    /// Combines the ReplicateTimeCheckColumns connection property, "" when unset, with the
    /// configured InitiateReplicateKeyFieldName values joined by IK with ",". Both lists are parsed
    /// for table h.
    /// </summary>
    public static string[] GetReplicateCheckColumns(IDataConnection b, SqlTable h, ILogger k) {
      string l = ConnectionStringUtil.Wu(b.GetConnectionProperty("ReplicateTimeCheckColumns"), "");
      string y = ",";
      string m = ConnectionStringUtil.IK(y, ProviderConfig.OptionsBuilder.GetConfigAsStringArray(DbOptions.InitiateReplicateKeyFieldName, new string[] { "" }));
      return GetReplicateColumnList(b, h, k, l, m);
    }

    /// <summary>
    /// Missing catalog and schema on the table fall back to the connection's own. Both
    /// specifications are parsed, and their column lists are concatenated.
    /// </summary>
    public static string[] GetReplicateColumnList(IDataConnection b, SqlTable h, ILogger k, string l, string m) {
      string q = h.GetCatalog();
      bool ak = !(q == null);
      if (!ak) {
        q = b.GetCatalogName();
      }

      string s = h.GetSchema();
      ak = !(s == null);
      if (!ak) {
        s = b.GetSchemaName();
      }

      string y = h.GetName();
      SimpleList<string> z = new SimpleList<string>();
      // Both lists are added only after both parses succeed, so a failure in either is logged as a
      // warning and yields an empty result instead of an exception.
      try {
        SimpleList<string> aa = ParseColumnMappings(l, q, s, y, ',');
        SimpleList<string> ac = ParseColumnMappings(m, q, s, y, ',');
        z.AddRange(aa);
        z.AddRange(ac);
      } catch (Exception af) {
        ak = k == null;
        if (!ak) {
          k.Log(2, "", MessageFormatter.Format("Warning: {0}", ConnectionStringUtil.On(af)));
        }
      }

      return z.p(typeof(string));
    }

    /// <summary>
    /// Parses a comma-separated spec where plain entries are column names and entries with a hint
    /// map a table name to columns. It returns the mapped columns for table l when a mapping
    /// matches, and the plain names otherwise.
    /// </summary>
    private static SimpleList<string> ParseColumnMappings(string b, string h, string k, string l, char m) {
      ConnectionStringParser q = new ConnectionStringParser(b);
      q.Y(true);
      q.w(m);
      NameValueHint s;
      string y, z;
      SimpleList<string> aa = new SimpleList<string>();
      ObjectDictionary ac = new ObjectDictionary();
      SqlBuilder af = SqlBuilder.CreateBuilder();
      for (s = q.B(); s != null; s = q.B()) {
        bool ak = !(s.Hint == null);
        if (!ak) {
          aa.Add(s.Name);
        } else {
          string[] am = TableNameParser.K(new SqlTokenizer(s.Name));
          y = null;
          z = null;
          // A single-part table name fills only the table slot, and a three-part name fills
          // catalog, schema and table, so the key matches what BuildTable produces for the lookups
          // below.
          bool an = !(am.Length == 1);
          string ao, ap;
          if (!an) {
            ap = am[0];
          } else {
            y = am[0];
            z = am[1];
            ap = am[2];
          }

          ao = ConnectionStringUtil.my(af.BuildTable(new SqlTable(y, z, ap)));
          ac.H(ao, s.Hint);
        }
      }

      // The lookup tries the fully qualified name first, then schema.table, then the bare table
      // name. For example, a mapping keyed only by "Events" still matches a table in any catalog
      // and schema.
      string ao1 = ConnectionStringUtil.my(af.BuildTable(new SqlTable(h, k, l)));
      bool ap1 = false;
      bool @as = !(ac.ContainsKey(ao1));
      if (!@as) {
        ap1 = true;
      }

      @as = ap1;
      if (!@as) {
        ao1 = ConnectionStringUtil.my(af.BuildTable(new SqlTable(null, k, l)));
        @as = !(ac.ContainsKey(ao1));
        if (!@as) {
          ap1 = true;
        }
      }

      @as = ap1;
      if (!@as) {
        ao1 = ConnectionStringUtil.my(af.BuildTable(new SqlTable(l)));
        @as = !(ac.ContainsKey(ao1));
        if (!@as) {
          ap1 = true;
        }
      }

      // A matched mapping whose hint holds ';' is split by xT into several column names; without
      // ';' the hint is a single column.
      @as = !ap1;
      SimpleList<string> av;
      if (!@as) {
        SimpleList<string> ax = new SimpleList<string>();
        string ba = (string)ac.M(ao1);
        bool bd = !(ba.Contains(";"));
        if (!bd) {
          string[] bh = ConnectionStringUtil.xT(ba, true, ";");
          bool ak = !(bh == null);
          if (ak) {
            for (int bn = 0; bn < bh.Length; bn++) {
              ax.Add(bh[bn]);
            }
          }
        } else {
          ax.Add(ba);
        }

        av = ax;
      } else {
        av = aa;
      }

      SimpleList<string> z1 = av;
      return z1;
    }
  }
}
