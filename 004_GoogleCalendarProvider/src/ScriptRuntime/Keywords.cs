// Stands in for the schema-script runtime that the part's source lacks: the keyword side of
// the script interpreter and its web host, as the restrict keyword (RestrictKeyword) uses it: a
// keyword and its definition, the parsed script node and its attributes, the script's values, the
// request context, the web request and response, the compiler's emitters. The parsed script, the
// request context and the web host are the interpreter's own and are declared here as what the
// keyword reads from them (interfaces: nothing in this build parses a script or hosts requests);
// a script value (ValueExpression) can't be evaluated and refuses; the compiler refuses too.
using System;
using System.Text;

namespace GoogleCalendarProvider
{
	/// <summary>What a keyword of a script does: runs (Process), and compiles into code (Compile, Render).</summary>
	internal interface IKeywordHandler
	{
		void Process(RequestContext context);
		void Compile(CompileContext context);
		string Render(CompileContext context);
		string GetKeywordName();
	}

	/// <summary>A keyword of a script; its subclass implements the handler.</summary>
	internal abstract class KeywordBase
	{
		public void Process(RequestContext context) { Handler().Process(context); }

		public void Compile(CompileContext context) { Handler().Compile(context); }

		private IKeywordHandler Handler()
		{
			IKeywordHandler handler = this as IKeywordHandler;
			if (handler == null) throw new KeywordException(GetType().Name, "The keyword has no handler.");
			return handler;
		}
	}

	/// <summary>The else block of a keyword (runs when the keyword's own block doesn't).</summary>
	internal abstract class ElseKeyword : KeywordBase
	{
	}

	/// <summary>The keyword at the top of a script.</summary>
	internal abstract class TopLevelKeyword : KeywordBase
	{
	}

	/// <summary>A keyword's name and its names under the mirorel, api and arc prefixes.</summary>
	internal sealed class KeywordDefinition
	{
		private readonly string name;
		private readonly string[] names;
		private readonly string[] aliases;

		public KeywordDefinition(string name, string mirorelName, string apiName, string arcName, string[] aliases)
		{
			this.name = name;
			names = new string[] { mirorelName, apiName, arcName };
			this.aliases = aliases;
		}

		/// <summary>The name a node is written with, if it is one of this keyword's names (else the keyword's name).</summary>
		public string p(ParseNode node)
		{
			string written = node == null ? null : node.S();
			if (written != null)
			{
				foreach (string n in names) if (StringHelper2.EqualsIgnoreCase(n, written)) return n;
				foreach (string n in aliases) if (StringHelper2.EqualsIgnoreCase(n, written)) return n;
			}
			return names[0];
		}

		/// <summary>Where an error arose: the keyword and the step ("mirorel:restrict:compile").</summary>
		public static string Y(string keyword, string step) { return keyword + ":" + step; }

		public string GetName() { return name; }
	}

	/// <summary>An error in a script, at a node.</summary>
	internal class ScriptException : KeywordException
	{
		public readonly ParseNode Node;

		public ScriptException(string code, string message, ParseNode node) : base(code, message) { Node = node; }
	}

	/// <summary>The parsed file a node is in (csg: its base path).</summary>
	internal interface ScriptSource
	{
		string csg { get; }
	}

	/// <summary>
	/// A node of a parsed script: its name (S), file (B), parent (J), child nodes (N, x adds one),
	/// attributes (cra, of ParseElement) and the keyword made of it (crg).
	/// </summary>
	internal interface ParseNode
	{
		string S();
		ScriptSource B { get; }
		ParseNode J();
		CallbackList N();
		void x(ParseNode child);
		CallbackList cra { get; }
		object crg { get; }
	}

	/// <summary>An attribute of a node: its name (S) and value (Y).</summary>
	internal interface ParseElement
	{
		string S();
		string Y();
	}

	/// <summary>Checks where a keyword stands in its script (o: the node above it).</summary>
	internal static class ScriptChecker
	{
		public static void o(ParseNode parent)
		{
			if (parent == null) throw new ScriptException("", "The keyword has no enclosing node.", null);
		}
	}

	/// <summary>
	/// A value of a script attribute, such as [_input.user]: text with the script's expressions,
	/// evaluated in a request (e). Plain text is its own value; an expression needs the script
	/// interpreter and is refused.
	/// </summary>
	internal sealed class ValueExpression
	{
		private readonly string text;
		private readonly ParseNode node;

		public ValueExpression(string text, ParseNode node)
		{
			this.text = text;
			this.node = node;
		}

		public string e(RequestContext context)
		{
			if (text == null || text.IndexOf('[') < 0) return text;
			throw new ScriptException("", MessageFormatter.Format("The value [{0}] can't be evaluated: the schema-script runtime is not part of this build.", text), node);
		}

		public override string ToString() { return text; }
	}

	/// <summary>The settings of a request context: the caller's auth token (byz), the script root (N), Q.</summary>
	internal interface RequestSettings
	{
		string byz { get; }
		string N { get; }
		object Q { get; set; }
	}

	/// <summary>The values a request keeps between calls (Y: the signed-in user).</summary>
	internal sealed class SessionValue
	{
		public string Y;
	}

	/// <summary>The values of a request's session (M: one by name).</summary>
	internal interface SessionValues
	{
		object M(string name);
	}

	/// <summary>The request's input values (K: one, or a default).</summary>
	internal interface RequestInput
	{
		string K(string defaultValue);
	}

	/// <summary>
	/// The context a script runs in for a request: its settings (cff), the items it writes (S),
	/// its session (cfh), its input (N) and a new context beside it (o, over T, cfm and cfq).
	/// </summary>
	internal interface RequestContext
	{
		RequestSettings cff { get; set; }
		SessionValues cfh { get; }
		object cfm { get; }
		object cfq { get; }
		object T();
		RequestInput N();
		HttpResponseWriter S(string item);
		RequestContext o(object script, object output, object options);
	}

	/// <summary>Copies a context's settings (M).</summary>
	internal static class NodeCloner
	{
		public static RequestSettings M(RequestSettings settings)
		{
			throw new KeywordException("", "A request's settings can't be copied: the schema-script runtime is not part of this build.");
		}
	}

	/// <summary>The operation context of an authentication request, in a request's context.</summary>
	internal sealed class HttpRequestSender : HttpClientHelper
	{
		private readonly RequestContext context;

		public HttpRequestSender(RequestContext context) : base(new HttpHeaderSet())
		{
			this.context = context;
		}
	}

	internal partial class HttpClientHelper
	{
		/// <summary>A new input row.</summary>
		public HttpHeaderSet dF() { return new HttpHeaderSet(); }

		/// <summary>Calls a script with an input row: refused, the script interpreter isn't in this build.</summary>
		public HttpHeaderSet[] ls(string script, HttpHeaderSet input, HttpHeaderSet output)
		{
			throw new KeywordException("", MessageFormatter.Format("The script [{0}] can't be run: the schema-script runtime is not part of this build.", script));
		}
	}

	internal sealed partial class HttpResponseWriter
	{
		private readonly HttpHeaderSet items = new HttpHeaderSet();

		public HttpResponseWriter() { }

		/// <summary>An item (header) by name.</summary>
		public string K(string name) { return items.getValue(name); }

		/// <summary>Adds an item (header) value.</summary>
		public void sR(string name, string value) { items.addValue(name, value); }
	}

	/// <summary>The scripts of the web host that sign a user in (cfs) and check access (cft); none are set.</summary>
	internal static class ConfigFlags
	{
		public static string cfs = null;
		public static string cft = null;
	}

	/// <summary>The names of the authentication values the web host and its scripts exchange.</summary>
	internal static class AuthFields
	{
		public const string m = "authtoken";
		public const string P = "x-authtoken";
		public const string q = "x-cdata-authtoken";
		public const string v = "authtoken";
		public const string x = "user";
		public const string k = "password";
		public const string o = "password";
		public const string e = "url";
		public const string J = "method";
		public const string s = "resource";
		public const string r = "users";
		public const string U = "roles";
		public const string i = "success";
		public const string W = "message";
		public const string A = "detail";
		public const string B = "authscheme";
		public const string c = "tokeninurl";
	}

	/// <summary>The web request being handled (D: the current one; there is no web host here, so none).</summary>
	internal static class HttpContextAccessor
	{
		public static HttpRequest D() { return null; }
	}

	/// <summary>
	/// A web request: the signed-in user (E), whether the user has a role (I), the request line
	/// (w) and the response (g).
	/// </summary>
	internal interface HttpRequest
	{
		string E();
		bool I(string role);
		HttpRequestLine w();
		HttpResponseStatus g();
	}

	/// <summary>
	/// A web request's line and headers: a header (N(name)), a query value (J), the whole URL (a),
	/// the URL (j), the method (b), the path (N()) and the application root (F).
	/// </summary>
	internal interface HttpRequestLine
	{
		string N(string header);
		string J(string name);
		string a();
		string j();
		string b();
		string N();
		string F();
	}

	/// <summary>Sets the response's status (B).</summary>
	internal interface HttpResponseStatus
	{
		void B(int code, string description);
	}

	/// <summary>The script compiler's context (o: a keyword it can't compile).</summary>
	internal class CompileContext
	{
		public virtual void o(string keyword)
		{
			throw new KeywordException(keyword, "The script can't be compiled: the schema-script runtime is not part of this build.");
		}
	}

	/// <summary>The compiler's code writer: the code of a keyword is written line by line.</summary>
	internal sealed class EmitContext : CompileContext
	{
		private readonly StringBuilder code = new StringBuilder();
		private int indent;

		public StringBuilder Code() { return code; }

		/// <summary>A comment naming the node's place.</summary>
		public EmitContext e(ParseNode node) { return J("// " + (node == null ? "" : node.S())); }
		public EmitContext J(string text) { code.Append(text); return this; }
		/// <summary>Ends the line.</summary>
		public EmitContext f() { code.Append('\n').Append(' ', indent * 2); return this; }
		/// <summary>Indents the next lines.</summary>
		public EmitContext M() { indent++; code.Append("  "); return this; }
		/// <summary>Outdents.</summary>
		public EmitContext w() { if (indent > 0) indent--; if (code.Length >= 2 && code[code.Length - 1] == ' ') code.Length -= 2; return this; }
		/// <summary>The request context's name.</summary>
		public EmitContext T() { return J("context"); }
		/// <summary>A new object of a class with arguments.</summary>
		public EmitContext B(string className, object[] args) { return J(New(className, args)); }
		/// <summary>A field holding a new object of a class; gives its name.</summary>
		public string L(string className, object[] args)
		{
			string field = "_" + className + "_" + (++fields);
			J("static " + className + " " + field + " = " + New(className, args) + ";").f();
			return field;
		}
		private int fields;
		/// <summary>Ends an init block.</summary>
		public void Y() { f(); }

		private static string New(string className, object[] args)
		{
			StringBuilder sb = new StringBuilder("new " + className + "(");
			for (int i = 0; i < args.Length; i++)
			{
				if (i > 0) sb.Append(", ");
				object a = args[i];
				if (a == null) sb.Append("null");
				else if (a is string && (string)a != "getFileBeingParsed()") sb.Append('"').Append(((string)a).Replace("\"", "\\\"")).Append('"');
				else if (a is bool) sb.Append((bool)a ? "true" : "false");
				else if (a is ValueExpression) sb.Append('"').Append(a.ToString().Replace("\"", "\\\"")).Append('"');
				else sb.Append(a);
			}
			return sb.Append(")").ToString();
		}
	}

	/// <summary>The part's text helpers under the names the keyword calls: e empty, en a path's form, ew Basic credentials.</summary>
	internal static class StringHelper
	{
		public static bool e(string s) { return string.IsNullOrEmpty(s); }

		/// <summary>A path with forward slashes, without a trailing one, in lower case.</summary>
		public static string en(string path)
		{
			if (path == null) return "";
			string p = path.Replace('\\', '/');
			if (p.EndsWith("/")) p = p.Substring(0, p.Length - 1);
			return p.ToLowerInvariant();
		}

		/// <summary>The user:password of HTTP Basic credentials (base64).</summary>
		public static string ew(string credentials)
		{
			return Encoding.UTF8.GetString(Convert.FromBase64String(credentials));
		}
	}
}
