// Small helpers of the part written from their callers: the pooled-connection record and the error
// result of ConnectionPool.cs, the JSON reader its error parser walks, the message localization of
// OAuthContext.cs, and the exception family these name.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Text;

    /// <summary>A failure with a code and a message.</summary>
    internal class FtpException : CacheException
    {
        private readonly string code;

        public FtpException(string code, string message) : base(code, message) { this.code = code; }

        public FtpException(string code, string message, Exception inner) : base(code, message, inner) { this.code = code; }

        public string GetCode() => code;
    }

    /// <summary>
    /// An expected error response (the path GetPath() whose value GetCode() marks it, compared as GetMode():
    /// EQUALS or CONTAINS), or the error found for one (code and message).
    /// </summary>
    internal class ErrorResult : FtpException
    {
        private string path;
        private string mode = "EQUALS";
        private ErrorResult matched;

        public ErrorResult(string code, string message) : base(code, message) { }

        public ErrorResult(string path, string value, string mode) : base(value, value)
        {
            this.path = path;
            this.mode = mode;
        }

        public string GetPath() => path;
        public string GetMode() => mode;
        /// <summary>The expected response this error was found for.</summary>
        public void SetMatched(ErrorResult response) { matched = response; }
        public ErrorResult GetMatched() => matched;
    }

    /// <summary>A connection of a pool: its pool key, id, the address it last served, its idle deadline.</summary>
    internal class PooledConnection
    {
        private readonly string key;
        private readonly int id;
        private string url;
        private long expiry = -1;
        private bool open = true;
        private bool inUse;

        public PooledConnection(string key, int id) { this.key = key; this.id = id; }

        public string GetKey() => key;
        /// <summary>Whether the connection can still be used.</summary>
        public bool IsOpen() => open;
        /// <summary>Marks the connection as taken.</summary>
        public void MarkInUse() { inUse = true; }
        /// <summary>Closes the connection.</summary>
        public void Close() { open = false; inUse = false; }
        /// <summary>Sets the idle deadline (milliseconds) and marks it free.</summary>
        public void MarkIdle(long deadline) { expiry = deadline; inUse = false; }
        public long GetExpiry() => expiry;
        public string GetUrl() => url;
        public void SetUrl(string value) { url = value; }
        public int GetId() => id;
    }

    /// <summary>
    /// A JSON document read into a tree, with a current position moved by paths: "/json" is the
    /// root, a name steps into an object member, "[n]" to the n-th child (from 1).
    /// </summary>
    internal class JsonNavigator
    {
        private sealed class Node
        {
            public string Name;
            public int Type; // 1 object, 2 array, 3 string, 4 number/bool, 5 null
            public string Value;
            public readonly List<Node> Children = new List<Node>();
        }

        private Node root;
        private Node current;
        private string currentPath = "/json";

        public void D(bool value) { }
        public string k(string setting) => "";

        /// <summary>Reads a document.</summary>
        public void B(string text)
        {
            int i = 0;
            root = Parse(text, ref i, "json");
            current = root;
            currentPath = "/json";
        }

        /// <summary>Whether a path leads to a node.</summary>
        public bool v(string path) => Find(path) != null;

        /// <summary>Moves the current position.</summary>
        public void N(string path)
        {
            Node n = Find(path);
            if (n == null) throw new CacheException("JSON", "Path does not exist: " + path);
            current = n;
            currentPath = path.StartsWith("/") ? path : currentPath + "/" + path;
        }

        /// <summary>The current node's text (nothing for objects, arrays and null).</summary>
        public string p() => current == null || current.Type < 3 || current.Type == 5 ? "" : current.Value;
        public int t() => current == null ? 5 : current.Type;
        public string c() => currentPath;
        /// <summary>The current node's member name.</summary>
        public string GetName() => current == null ? null : current.Name;
        public int R() => current == null ? 0 : current.Children.Count;

        private Node Find(string path)
        {
            if (root == null || path == null) return null;
            Node n = current;
            string[] steps = path.Split('/');
            int start = 0;
            if (path.StartsWith("/"))
            {
                n = root;
                start = steps.Length > 1 && steps[1] == "json" ? 2 : 1;
            }
            for (int s = start; s < steps.Length && n != null; s++)
            {
                string step = steps[s];
                if (step.Length == 0) continue;
                if (step.StartsWith("[") && step.EndsWith("]"))
                {
                    int index;
                    n = int.TryParse(step.Substring(1, step.Length - 2), out index) && index >= 1 && index <= n.Children.Count ? n.Children[index - 1] : null;
                }
                else
                {
                    n = n.Children.Find(c => c.Name == step);
                }
            }
            return n;
        }

        private static Node Parse(string s, ref int i, string name)
        {
            Skip(s, ref i);
            Node n = new Node { Name = name };
            if (i >= s.Length) throw new CacheException("JSON", "Unexpected end of JSON.");
            char c = s[i];
            if (c == '{')
            {
                n.Type = 1;
                i++;
                Skip(s, ref i);
                if (s[i] == '}') { i++; return n; }
                while (true)
                {
                    Skip(s, ref i);
                    string key = ReadString(s, ref i);
                    Skip(s, ref i);
                    if (s[i++] != ':') throw new CacheException("JSON", "':' expected at " + i + ".");
                    n.Children.Add(Parse(s, ref i, key));
                    Skip(s, ref i);
                    if (s[i] == ',') { i++; continue; }
                    if (s[i++] == '}') return n;
                    throw new CacheException("JSON", "',' or '}' expected at " + i + ".");
                }
            }
            if (c == '[')
            {
                n.Type = 2;
                i++;
                Skip(s, ref i);
                if (s[i] == ']') { i++; return n; }
                while (true)
                {
                    n.Children.Add(Parse(s, ref i, name));
                    Skip(s, ref i);
                    if (s[i] == ',') { i++; continue; }
                    if (s[i++] == ']') return n;
                    throw new CacheException("JSON", "',' or ']' expected at " + i + ".");
                }
            }
            if (c == '"')
            {
                n.Type = 3;
                n.Value = ReadString(s, ref i);
                return n;
            }
            int begin = i;
            while (i < s.Length && ",}] \t\r\n".IndexOf(s[i]) < 0) i++;
            string word = s.Substring(begin, i - begin);
            n.Type = word == "null" ? 5 : 4;
            n.Value = word == "null" ? null : word;
            return n;
        }

        private static string ReadString(string s, ref int i)
        {
            if (s[i] != '"') throw new CacheException("JSON", "'\"' expected at " + i + ".");
            StringBuilder sb = new StringBuilder();
            for (i++; i < s.Length; i++)
            {
                char c = s[i];
                if (c == '"') { i++; return sb.ToString(); }
                if (c == '\\')
                {
                    c = s[++i];
                    switch (c)
                    {
                        case 'n': sb.Append('\n'); break;
                        case 'r': sb.Append('\r'); break;
                        case 't': sb.Append('\t'); break;
                        case 'b': sb.Append('\b'); break;
                        case 'f': sb.Append('\f'); break;
                        case 'u': sb.Append((char)int.Parse(s.Substring(i + 1, 4), NumberStyles.HexNumber)); i += 4; break;
                        default: sb.Append(c); break;
                    }
                }
                else
                {
                    sb.Append(c);
                }
            }
            throw new CacheException("JSON", "Unterminated string.");
        }

        private static void Skip(string s, ref int i)
        {
            while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
        }
    }

    /// <summary>The base of the message tables: gives a message in a language.</summary>
    internal abstract class LocalizedBase
    {
    }

    /// <summary>Formats and raises the part's localized messages.</summary>
    internal static class ExceptionFactory
    {
        /// <summary>The language code whose messages the tables translate.</summary>
        public const string arz = "ja";

        /// <summary>The language messages are given in.</summary>
        public static string Language = "en";

        /// <summary>A message in the current language, with its arguments filled in.</summary>
        public static string h(LocalizedBase messages, string message, params object[] args)
        {
            string text = messages is OAuthMessages ? ((OAuthMessages)messages).Localize(Language, message) : message;
            return args == null || args.Length == 0 ? text : string.Format(text, args);
        }

        /// <summary>The error of a query that cannot run (an HTTP-like status code and a message).</summary>
        public static CacheException GetInvalidQuery(int code, string message)
        {
            return new CacheException(code.ToString(CultureInfo.InvariantCulture), message);
        }

        /// <summary>The exception for a code and message.</summary>
        public static CacheException u(LocalizedBase messages, string code, string message, params object[] args)
        {
            return new CacheException(code, h(messages, message, args));
        }
    }
}

namespace RssDataProvider
{
    /// <summary>Fills a message's arguments in.</summary>
    internal static class MessageFormatter
    {
        public static string Format(string message, object[] args) => string.Format(System.Globalization.CultureInfo.CurrentCulture, message, args);
    }
}
