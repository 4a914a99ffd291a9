// Stand-in for the script server runtime that isn't in the first commit: its helper functions as
// the context, the info keyword and the writers call them (names, option sets, escaping, splits,
// OData key paths). What needs the script compiler or the web host is refused.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace Twitter.Connector
{
    internal static class Helpers
    {
        /// <summary>Null or empty.</summary>
        public static bool IsNullOrEmpty(string s)
        {
            return string.IsNullOrEmpty(s);
        }

        /// <summary>Equal without regard to case.</summary>
        public static bool EqualsIgnoreCase(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>The key a binding or item name is kept under.</summary>
        public static string BindingKey(string name)
        {
            return (name ?? "").ToLowerInvariant();
        }

        /// <summary>The address of the script being served: the current request's, or "" without a web host.</summary>
        public static string ScriptAddress()
        {
            QueryResult request = SessionFactory.GetCurrent();
            return request == null ? "" : request.ResolvePath("~");
        }

        /// <summary>The name of an item, trimmed; an empty name is refused.</summary>
        public static string CheckItemName(string name)
        {
            string key = (name ?? "").Trim();
            if (key.Length == 0)
                throw new ConnectorException("mirorel:item_name", "An item name can not be empty.");
            return key;
        }

        /// <summary>What a name stands for: the part's operation registered under it (as a schema script's call finds it).</summary>
        public static ItemAction ResolveAction(ExecutionContext context, string prefix, string name)
        {
            return new ServiceAction(BaseDataAccess.Operation(name));
        }

        /// <summary>Text escaped for XML.</summary>
        public static string EscapeXml(string text)
        {
            if (text == null)
                return "";
            return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;").Replace("'", "&apos;");
        }

        /// <summary>The time now, as an XML date.</summary>
        public static string XmlNow()
        {
            return DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture);
        }

        /// <summary>A command's name: its class name.</summary>
        public static string CommandName(ICommand command)
        {
            return command.GetType().Name;
        }

        /// <summary>Reads a posted OData entry into the post data item: that is the web host's request reader.</summary>
        public static void ReadPostedEntry(ExecutionContext context, Item postData, string post, bool isJson)
        {
            throw new NotSupportedException("Reading a posted " + (isJson ? "JSON" : "Atom") + " entry needs the script server's web host, which is not part of this provider.");
        }

        /// <summary>Marks the post data item as read.</summary>
        public static void MarkRead(Item postData)
        {
            postData.SetMarked(true);
        }

        /// <summary>Adds the options of a comma-separated list.</summary>
        public static void AddOptions(string options, RequestOptions target)
        {
            foreach (string option in (options ?? "").Split(','))
                if (option.Trim().Length > 0)
                    target.Set.Add(option.Trim().ToLowerInvariant());
        }

        /// <summary>Whether an option is set.</summary>
        public static bool HasOption(string option, RequestOptions options)
        {
            return options.Set.Contains((option ?? "").ToLowerInvariant());
        }

        /// <summary>The name of a script: its file name without the extension.</summary>
        public static string ScriptName(string path)
        {
            if (IsNullOrEmpty(path))
                return "MIRORELOperation";
            return System.IO.Path.GetFileNameWithoutExtension(path.Replace('\\', '/').Substring(path.Replace('\\', '/').LastIndexOf('/') + 1));
        }

        /// <summary>Whether a name fits a pattern: * takes any run of characters.</summary>
        public static bool MatchesPattern(string name, string pattern)
        {
            if (pattern == null || pattern == "*")
                return true;
            string regex = "^" + Regex.Escape(pattern).Replace("\\*", ".*") + "$";
            return Regex.IsMatch(name ?? "", regex, RegexOptions.IgnoreCase);
        }

        /// <summary>The parts of a list, trimmed.</summary>
        public static ItemList SplitList(string value, string separator)
        {
            ItemList parts = new ItemList();
            foreach (string part in StringHelper.Split(value, separator))
                parts.Add(part);
            return parts;
        }

        /// <summary>Text with its HTML character references and percent escapes undone, in lower case.</summary>
        public static string DecodeLower(string value)
        {
            string text = System.Net.WebUtility.HtmlDecode(value ?? "");
            try
            {
                text = Uri.UnescapeDataString(text);
            }
            catch (UriFormatException)
            {
            }
            return text.ToLowerInvariant();
        }

        /// <summary>
        /// Reads the key of an OData path (Table(1) or Table(a='x',b=2)) into pathInfo: a lone key as
        /// _defaultVALUE, named keys under their names. False when the path has no key.
        /// </summary>
        public static bool ReadODataKey(string path, Item pathInfo)
        {
            if (IsNullOrEmpty(path))
                return false;
            int open = path.IndexOf('(');
            int close = path.LastIndexOf(')');
            if (open < 0 || close < open)
                return false;
            string keys = path.Substring(open + 1, close - open - 1).Trim();
            if (keys.Length == 0)
                return false;
            foreach (string part in SplitKeys(keys))
            {
                int eq = part.IndexOf('=');
                if (eq < 0)
                    pathInfo.SetAttribute("_defaultVALUE", Unquote(part.Trim()));
                else
                    pathInfo.SetAttribute(part.Substring(0, eq).Trim(), Unquote(part.Substring(eq + 1).Trim()));
            }
            return true;
        }

        private static List<string> SplitKeys(string keys)
        {
            List<string> parts = new List<string>();
            StringBuilder part = new StringBuilder();
            bool quoted = false;
            foreach (char c in keys)
            {
                if (c == '\'')
                    quoted = !quoted;
                if (c == ',' && !quoted)
                {
                    parts.Add(part.ToString());
                    part.Length = 0;
                }
                else
                    part.Append(c);
            }
            parts.Add(part.ToString());
            return parts;
        }

        private static string Unquote(string value)
        {
            if (value.Length >= 2 && value[0] == '\'' && value[value.Length - 1] == '\'')
                return value.Substring(1, value.Length - 2).Replace("''", "'");
            return Uri.UnescapeDataString(value);
        }

        /// <summary>An attribute name as a script writes it: name, name# (all values) or a pattern with *; null when it is no name.</summary>
        public static KnownAttribute ParseAttributeName(string name)
        {
            if (IsNullOrEmpty(name) || !Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_:.\\-]*#?$|^[A-Za-z0-9_:.\\-]*\\*[A-Za-z0-9_:.\\-*]*$"))
                return null;
            KnownAttribute attribute = new KnownAttribute();
            attribute.IsPattern = name.IndexOf('*') >= 0;
            attribute.AllValues = !attribute.IsPattern && name.EndsWith("#");
            attribute.Name = attribute.AllValues ? name.Substring(0, name.Length - 1) : name;
            attribute.Text = name;
            return attribute;
        }
    }

    /// <summary>An attribute name read by Helpers.ParseAttributeName: the name without #, the name as written, all values (#), a pattern.</summary>
    internal sealed class KnownAttribute
    {
        internal string Name;
        internal string Text;
        internal bool AllValues;
        internal bool IsPattern;
    }

    /// <summary>A name=value pair read from its text (Parse): Name the name, Value the value; Name stays null without '='.</summary>
    internal sealed class KeyValue
    {
        internal string Name;
        internal string Value;

        public void Parse(string text)
        {
            int eq = (text ?? "").IndexOf('=');
            if (eq <= 0)
                return;
            Name = text.Substring(0, eq).Trim();
            Value = text.Substring(eq + 1).Trim();
        }

        /// <summary>Sets the pair.</summary>
        public void Set(string name, string value)
        {
            Name = name == null ? null : name.Trim();
            Value = value;
        }
    }

    /// <summary>Names the runtime reserves.</summary>
    internal static class Constants
    {
        /// <summary>The request option whose value the context keeps (Options.x).</summary>
        internal static string R = "x";
    }

    /// <summary>Text as UTF-8 bytes.</summary>
    internal static class ByteEncoder
    {
        public static byte[] GetBytes(string text)
        {
            return Encoding.UTF8.GetBytes(text ?? "");
        }

        /// <summary>The parts of a list between the separators, trimmed if asked, empty parts kept if asked.</summary>
        public static string[] G(string text, string separator, bool trim, bool keepEmpty)
        {
            List<string> parts = new List<string>();
            foreach (string part in StringHelper.Split(text, separator))
            {
                string value = trim ? part.Trim() : part;
                if (keepEmpty || value.Length > 0)
                    parts.Add(value);
            }
            return parts.ToArray();
        }
    }

    /// <summary>Text escaped for a JSON string.</summary>
    internal static class JsonEscaper
    {
        public static string Escape(string text)
        {
            if (text == null)
                return "";
            StringBuilder sb = new StringBuilder(text.Length + 2);
            JsonReader.Quote(text, sb);
            return sb.ToString(1, sb.Length - 2);
        }
    }

    /// <summary>The numbered error of a script operation, its message formatted with its arguments.</summary>
    internal static class ExceptionFactory
    {
        public static ConnectorException Create(string code, string format, object[] args)
        {
            return new ConnectorException(code, string.Format(CultureInfo.InvariantCulture, format, args));
        }
    }

    /// <summary>The page around the phone form of an operation (jQuery Mobile markup).</summary>
    internal static class HtmlBuilder
    {
        public static string PageStart(string title)
        {
            return "<!DOCTYPE html>\n<html>\n<head>\n  <title>" + Helpers.EscapeXml(title) + "</title>\n"
                + "  <meta name=\"viewport\" content=\"width=device-width, initial-scale=1\">\n</head>\n<body>\n";
        }

        /// <summary>One input field: a select of the allowed values, else a text box.</summary>
        public static string InputField(string name, string id, string style, string defaultValue, string description, ItemList values)
        {
            StringBuilder field = new StringBuilder();
            field.Append("    <div data-role=\"fieldcontain\">\n");
            field.Append("      <label for=\"").Append(id).Append("\">").Append(Helpers.EscapeXml(name)).Append("</label>\n");
            if (values != null && values.Count() > 0)
            {
                field.Append("      <select name=\"").Append(Helpers.EscapeXml(name)).Append("\" id=\"").Append(id).Append("\">\n");
                for (int n = 0; n < values.Count(); n++)
                {
                    string value = Convert.ToString(values.Get(n));
                    field.Append("        <option value=\"").Append(Helpers.EscapeXml(value)).Append('"')
                        .Append(value == defaultValue ? " selected=\"selected\"" : "").Append('>')
                        .Append(Helpers.EscapeXml(value)).Append("</option>\n");
                }
                field.Append("      </select>\n");
            }
            else
            {
                string type = string.Equals(style, "password", StringComparison.OrdinalIgnoreCase) ? "password" : "text";
                field.Append("      <input type=\"").Append(type).Append("\" name=\"").Append(Helpers.EscapeXml(name)).Append("\" id=\"").Append(id)
                    .Append("\" value=\"").Append(Helpers.EscapeXml(defaultValue)).Append("\" placeholder=\"").Append(Helpers.EscapeXml(description)).Append("\"/>\n");
            }
            field.Append("    </div>\n");
            return field.ToString();
        }

        public static string PageEnd()
        {
            return "</div>\n</body>\n</html>\n";
        }
    }
}
