/*
 * Holds two session operations, a message table, a set of EDM holder classes and a response
 * handler. The login and logout operations POST to a URL built from the "url" input, and login
 * publishes the returned cookies. ResponseStreamHandler registers itself as the listener of an
 * HttpExchange. Its header callbacks set the charset, content type and protocol version on an
 * IResponseReader and check an optional required header; its data callbacks decode bytes into
 * characters for the reader, and its end callback finishes the reader. Errors are stored in its
 * field v instead of being thrown, and once v is set, later data chunks and the finish step are
 * skipped. The Edm classes hold only fields with defaults, and three of them also act as IComparer
 * for case-insensitive ordinal sorting on one string key.
 */
using ceo190K;
using System;
using System.Collections;

namespace ceo190K {
  internal class SessionLoginOperation : SessionOperationBase, IOperation {
    public void Run(OperationContext context) {
      string url = context.GetInput("url");
      // A slash is added only when missing, so "base" and "base/" both become "base/Login". A null
      // url stays null, and the concatenation below then yields just "Login".
      if (url != null) {
        if (!url.EndsWith("/")) {
          url += "/";
        }
      }

      url += "Login";

      // The body is a JSON object whose CompanyDB, UserName and Password values come from the
      // companydb, user and password inputs, each passed through AL.EscapeJson before AL.Format
      // places it.
      n(context, "{" + AL.Format("\"CompanyDB\": \"{0}\", \"UserName\": \"{1}\", \"Password\": \"{2}\"", new string[] { AL.EscapeJson(context.GetInput("companydb")), AL.EscapeJson(context.GetInput("user")), AL.EscapeJson(context.GetInput("password")) }) + "}", "POST", url, null, false, true);

      TextBuilder cookies = new TextBuilder();
      OrderedNameMap cookieStore = T.Cookies();

      // Each cookie becomes one name=value line, joined by CRLF with no trailing separator.
      // Entries a→1 and b→2 give "a=1\r\nb=2", and an empty store gives an empty string.
      for (KeyCursor keys = cookieStore.GetKeyCursor(); keys.MoveNext(); ) {
        String key = (String) keys.Key();
        cookies.Append(((cookies.Length() > 0) ? "\r\n" : "")).Append(key + "=" + cookieStore.Get(key));
      }
      context.SetOutput("cookies", cookies.ToString());

      // Publish runs after SetOutput. The logout operation sets no output and never calls Publish.
      context.Publish();
    }

    public String Describe()
    {
      String result = "";

      return result;
    }
  }
}

namespace ceo190K {
  internal class SessionLogoutOperation : SessionOperationBase, IOperation {
    public void Run(OperationContext context) {
      string url = context.GetInput("url");
      if (url != null) {
        if (!url.EndsWith("/")) {
          url += "/";
        }
      }
      url += "Logout";

      // Logout sends an empty body and differs from the login call only in its last boolean
      // argument.
      n(context, "", "POST", url, null, false, false);
    }

    public String Describe()
    {
      String result = "";

      return result;
    }
  }
}

namespace ceo190K {
  internal class Vzd : IMessageTable {
    /// <summary>
    /// The map is created empty in the constructor, and v looks it up using the incoming value as
    /// the key.
    /// </summary>
    private TypedHashtable<string, string> valueMap = null;

    protected internal Vzd() {
      valueMap = new TypedHashtable<string, string>();
    }

    public string v(string name, string value) {
      string result = value;

      // Only the property named MessageLanguage.asi is remapped. For any other property, or when the map has no
      // value, the input value is returned unchanged.
      if (name.Equals(MessageLanguage.asi)) {
        string mapped = valueMap.Get(value);
        if(!AL.IsNullOrEmpty(mapped)) {
          result = mapped;
        }
      }
      
      return result;
    }

    public static OperationException W(string key, string text, params Object[] args) {
      OperationException error = MessageLanguage.B(Q, key, text, args);

      return error;
    }

    /// <summary>
    /// Q is built during static initialization, so it already exists when W first passes it to
    /// MessageLanguage.B.
    /// </summary>
    public static Vzd Q = new Vzd();
  }
}
namespace ceo190K {
  internal class EdmAnnotation {
    public TypedHashtable<String, String> x = new TypedHashtable<String, String>();
    /// <summary>
    /// Unlike x, K starts null, so readers must handle the unset case.
    /// </summary>
    public ODataList<String> K = null;
  }
}

namespace ceo190K {
  internal class EdmAssociation {
    public String n = "";
    public ODataList<EdmAssociationEnd> a= new ODataList<EdmAssociationEnd>(2);
    public EdmReferentialConstraint Q = null;

    /// <summary>
    /// The constructor gives Q a back reference to this association, so every EdmAssociation starts
    /// with a constraint object rather than null.
    /// </summary>
    public EdmAssociation() {
      Q = new EdmReferentialConstraint(this);
    }
  }
}

namespace ceo190K {
  internal class EdmAssociationEnd {
    public String E = "";
    public String b = "";
    public String y = "";
  }
}

namespace ceo190K {
  internal class EdmComplexType {
    public String k = "";
    public String i = "";
    public String b = "";
    public ODataList<EdmProperty> R = new ODataList<EdmProperty>();
  }
}

namespace ceo190K {
  internal class EdmEntityType {
    public bool T = false;
    public String M = "";
    public String G = "";
    public String k = "";
    /// <summary>
    /// l starts null while every other collection here is created up front, so code reading it must
    /// check for null.
    /// </summary>
    public ODataList<EdmAnnotation> l = null;
    public ODataList<String> h = new ODataList<String>();
    public ODataList<EdmProperty> K = new ODataList<EdmProperty>();
    public TypedHashtable<String, EdmProperty> E = new TypedHashtable<String, EdmProperty>();
    public TypedHashtable<string, string> dfs = new TypedHashtable<string, string>();
    public ODataList<EdmNavigationProperty> U = new ODataList<EdmNavigationProperty>();
  }
}

namespace ceo190K {
  internal class EdmEntitySet : IComparer {
    public string H = "";
    public EdmEntityType b = null;
    public string K = "";
    public bool Q = false;
    public TypedHashtable<string, string> d = new TypedHashtable<string, string>();

    public int Compare(Object first, Object second) {
      // Sorts case-insensitively by K using ordinal rules, independent of culture. The comparers
      // in EdmFunction and EdmNavigationProperty work the same way on their own keys.
      int result = String.Compare(((EdmEntitySet) first).K, ((EdmEntitySet) second).K, StringComparison.OrdinalIgnoreCase);

      return result;
    }
  }
}

namespace ceo190K {
  internal class EdmEnumType : EdmComplexType {
    /// <summary>
    /// This R hides the inherited property list R. Code holding the object as EdmComplexType
    /// reaches the list, while code holding it as EdmEnumType reaches this string.
    /// </summary>
    public String R = "Edm.Int32";
    public bool B = false;
  }
}

namespace ceo190K {
  internal class EdmFunction : IComparer {
    public String N = "";
    public String Y = "";
    public String b = "";
    public String p = "";
    public String F = "";
    public bool s = false;
    public bool l = false;
    public bool O = false;
    public bool W = false;
    public bool Q = false;
    public ODataList<EdmFunctionParameter> K = new ODataList<EdmFunctionParameter>();

    public int Compare(Object first, Object second) {
      int result = String.Compare(((EdmFunction) first).N, ((EdmFunction) second).N, StringComparison.OrdinalIgnoreCase);

      return result;
    }
  }
}

namespace ceo190K {
  internal class EdmFunctionParameter {
    public String e = "";
    public String r = "";
    public String K = "";
    public bool dft = false;
    public int y = -1;
    public int T = -1;
    public int B = -1;
    public int dfu = -1;
  }
}

namespace ceo190K {
  internal class ResponseStreamHandler : IResponseEvents, IResponseLevelEnd, ICharSink {
    IResponseReader reader = null;
    HttpExchange parser = null;
    string charset = "utf-8";
    string requiredHeader = null;
    string requiredValue = null;
    /// <summary>
    /// headerMatched starts true so that, with no required header, every response passes. The
    /// constructor clears it when a filter is given, and M sets it back on a match.
    /// </summary>
    bool headerMatched = true;
    public OperationException v = null;
    CharsetDecoder decoder = null;

    internal ResponseStreamHandler(IResponseReader a, HttpExchange e, string f) : base() {
      reader = a;
      parser = e;
      // Registering here routes the exchange's callbacks to the methods below.
      parser.SetListener(this);
      if (!AL.IsNullOrEmpty(f)) {
        // The filter has the form name:value. "X-Mode: full" gives the name "X-Mode" (not trimmed)
        // and the trimmed value "full".
        requiredHeader = StringHelpers.Substring(f, 0, f.IndexOf(':'));
        requiredValue = StringHelpers.Substring(f, f.IndexOf(':') + 1).Trim();
        headerMatched = false;
      }
    }

    public void x(string encoding) {
      // This overrides the charset directly. It matters only if it arrives before the decoder is
      // created on the first data chunk.
      charset = encoding;
    }

    public void l(int index, string name) {
    }

    public void h(string value, int lineNumber, string xmlFragment) {
    }

    public void w(int index, string name) {
    }

    public void q(int index) {
      // Only the end of level 1 finishes the reader, and only while no error is stored. A failure
      // in Finish is kept in v.
      if (v == null)
      try {
        if (index == 1) {
          reader.Finish();
        }
      }
      catch (OperationException e) {
        v = e;
      }
    }

    public void d(int index, string name) {
    }

    public void q(int index, string name, string url) {
    }

    public void M(string name, string value) {
      if (StringHelpers.EqualsIgnoreCase(name, "Content-Type")) {
        // Example: "application/json; charset=UTF-8; x=1" is lowercased, the text after "charset="
        // is "utf-8; x=1", and cutting at the space and then the semicolon leaves "utf-8".
        value = value.ToLower();
        if (value.IndexOf("charset=") > 0) {
          charset = StringHelpers.Substring(value, value.IndexOf("charset=") + 8);
          if (charset.IndexOf(' ') > 0) {
            charset = StringHelpers.Substring(charset, 0, charset.IndexOf(' '));
          }
          if (charset.IndexOf(';') > 0) {
            charset = StringHelpers.Substring(charset, 0, charset.IndexOf(';'));
          }
        }
        // These run for every Content-Type header, passing the default utf-8 when the header names
        // no charset, together with the lowercased value.
        reader.SetCharset(charset);
        reader.SetContentType(value);
      }
      else if (StringHelpers.EqualsIgnoreCase(name, "OData-Version") || StringHelpers.EqualsIgnoreCase(name, "DataServiceVersion")) {
        try {
          reader.SetProtocolVersion(value);
        }
        catch (OperationException e) {
          v = e;
        }
      }
      // This check runs for every header and needs an exact, case-sensitive match on both name and
      // value. For Content-Type the value seen here is already lowercased.
      if (!AL.IsNullOrEmpty(requiredHeader)) {
        if (name.Equals(requiredHeader)) {
          if (requiredValue.Equals(value)) {
            headerMatched = true;
          }
        }
      }
    }

    public void g(string tag, bool[] filter) {
    }

    public void c(byte[] chunk, string baseUri, string prefix, string name, bool[] filter) {
    }

    public void n(string name) {
    }

    public void t(string prefix, string name, string ns, string baseUri, string chunk, bool pruned) {
    }

    public void l(int depth) {
    }

    public void n(string prefix, int index, string name) {
    }

    public void c(int type, long position, int length, byte[] buffer) {
      // The check repeats on each data chunk. If no matching header has been seen by the first
      // one, v is set and no body data is decoded.
      if ((!headerMatched) && (v == null)) {
        v = new WrappedOperationException("Could not find the required [" + requiredHeader + ": " + requiredValue + "]");
      }
      if (v == null && (type == 1))
      try {
        // The decoder is created once, with the charset known at that moment, so later charset
        // changes don't reach it.
        if (decoder == null) {
          decoder = new CharsetDecoder(charset, this);
        }
        // The decoder receives this handler as its ICharSink, and s forwards the characters it
        // gets to reader.ReadChars.
        decoder.Decode(buffer, 0, length);
        // Parsing stops once the reader reports it has read enough, but later chunks are still
        // decoded.
        if (!reader.HasReadEnough()) {
          parser.Parse();
        }
      }
      catch (OperationException e) {
        v = e;
      }
      catch (System.Exception e) {
        // Other exceptions are wrapped, so v only ever holds an OperationException.
        v = new WrappedOperationException(e);
      }
    }

    public void s(char[] buf, int start, int len) {
      reader.ReadChars(buf, start, len);
    }
  }
}

namespace ceo190K {
  internal class EdmModel {
    public string K = "";
    public ODataList<EdmSchema> U= new ODataList<EdmSchema>();
    public double I = -1;
  }
}

namespace ceo190K {
  internal class EdmNavigationProperty : IComparer {
    public string P = "";
    public string R = "";
    public string Q = "";
    public string n = "";
    public string v = "";
    public string B = "";
    public string H = "";
    public bool h = true;
    public bool x = false;
    public bool C = false;
    public ODataList<EdmReferentialConstraint> K = null;

    public int Compare(Object first, Object second) {
      int result = String.Compare(((EdmNavigationProperty) first).P, ((EdmNavigationProperty) second).P,StringComparison.OrdinalIgnoreCase);

      return result;
    }
  }
}
