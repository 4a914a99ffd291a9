// Stand-in for the script server runtime that isn't in the first commit: the keyword (directive)
// side the info keyword (InfoElement) and its operation description (ServiceOperation) are built
// on: a keyword's definition as read from a script (its attributes and child elements), the
// keyword's names, the reader of an info block's markup and the writers that describe a keyword.
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace Twitter.Connector
{
    /// <summary>A keyword of a script.</summary>
    internal class Directive
    {
    }

    /// <summary>A keyword's name and its names under the mirorel, api and arc prefixes.</summary>
    internal sealed class DirectiveDescriptor
    {
        private readonly string name;
        private readonly string[] qualified;
        private readonly string[] aliases;

        public DirectiveDescriptor(string name, string mirorelName, string apiName, string arcName, string[] aliases)
        {
            this.name = name;
            qualified = new string[] { mirorelName, apiName, arcName };
            this.aliases = aliases;
        }

        /// <summary>The keyword's name as the definition writes it (with its prefix).</summary>
        public string GetQualifiedName(ItemDefinition definition)
        {
            return definition.Name ?? qualified[0];
        }

        /// <summary>The keyword's name under the prefix of the given name (mirorel without one).</summary>
        public string GetNameUnder(string protocol)
        {
            return Qualify(protocol, name);
        }

        /// <summary>A keyword's name under the prefix of another qualified name.</summary>
        public static string Qualify(string qualifiedName, string keyword)
        {
            int colon = (qualifiedName ?? "").IndexOf(':');
            string prefix = colon > 0 ? qualifiedName.Substring(0, colon) : "mirorel";
            return prefix + ":" + keyword;
        }
    }

    /// <summary>A keyword refused at its definition.</summary>
    internal sealed class DirectiveException : ConnectorException
    {
        internal readonly ItemDefinition Definition;

        public DirectiveException(string keyword, string message, ItemDefinition definition)
            : base(keyword, message)
        {
            Definition = definition;
        }
    }

    /// <summary>One attribute of a keyword: its prefix, name and value.</summary>
    internal sealed class AttributeNode
    {
        private readonly string prefix;
        private readonly string name;
        private readonly string value;

        public AttributeNode(string prefix, string name, string value)
        {
            this.prefix = prefix ?? "";
            this.name = name;
            this.value = value;
        }

        public string GetPrefix()
        {
            return prefix;
        }

        public string GetName()
        {
            return name;
        }

        public string GetValue()
        {
            return value;
        }
    }

    /// <summary>The script a definition was read from (Path: its path).</summary>
    internal sealed class ScriptSource
    {
        internal string Path;

        public ScriptSource(string path)
        {
            Path = path;
        }
    }

    /// <summary>
    /// A keyword as read from a script: its name, attributes, child definitions, the
    /// element it wraps (Element), the script it is in (Script) and the phase it runs in (Phase).
    /// </summary>
    internal sealed class ItemDefinition
    {
        internal string Name;
        internal ItemList Attributes = new ItemList();
        internal ItemList Children = new ItemList();
        internal object Element;
        internal ScriptSource Script = new ScriptSource(null);
        internal int Phase;

        public ItemList GetChildren()
        {
            return Children;
        }

        /// <summary>The attributes to load.</summary>
        public ItemList GetAttributes()
        {
            return Attributes;
        }
    }

    /// <summary>Checks a keyword's attributes: each is a named attribute.</summary>
    internal static class ItemLoader
    {
        public static void CheckAttributes(ItemList attributes)
        {
            for (int n = 0; n < attributes.Count(); n++)
            {
                AttributeNode attribute = attributes.Get(n) as AttributeNode;
                if (attribute == null || Helpers.IsNullOrEmpty(attribute.GetName()))
                    throw new ConnectorException("mirorel:attribute", "A keyword attribute has no name.");
            }
        }
    }

    /// <summary>A markup element inside a keyword (an info block's input or attr); ToMarkup writes it back as markup.</summary>
    internal sealed class ItemWrapper
    {
        internal string Name;
        internal ItemList Attributes = new ItemList();
        /// <summary>Written as part of an info block.</summary>
        internal bool InInfoBlock;

        public static string ToMarkup(ItemWrapper wrapper, ExecutionContext context)
        {
            StringBuilder text = new StringBuilder();
            text.Append('<').Append(wrapper.Name);
            for (int n = 0; n < wrapper.Attributes.Count(); n++)
            {
                AttributeNode attribute = (AttributeNode)wrapper.Attributes.Get(n);
                text.Append(' ');
                if (attribute.GetPrefix().Length > 0)
                    text.Append(attribute.GetPrefix()).Append(':');
                text.Append(attribute.GetName()).Append("=\"").Append(Helpers.EscapeXml(attribute.GetValue())).Append('"');
            }
            return text.Append("/>").ToString();
        }
    }

    /// <summary>What the info block reader hands each element to.</summary>
    internal interface ServiceBase
    {
        void ReadMetaElements(string prefix, string element, string text, bool closed);
        void OnErrorText(string text);
    }

    /// <summary>
    /// Reads an info block's markup (&lt;api:info ...&gt;&lt;input .../&gt;&lt;attr .../&gt;&lt;/api:info&gt;):
    /// each element becomes the current definition (Current) with its attributes, and is handed to the
    /// handler by its local name. Other keywords are passed over when only the info block is read
    /// (SetMetaOnly), else refused: running them is the script server's.
    /// </summary>
    internal sealed class InfoParser
    {
        private static readonly Regex Tag = new Regex("<(/?)([\\w:.\\-]+)((?:\\s+[\\w:.\\-#@*]+\\s*=\\s*(?:\"[^\"]*\"|'[^']*'))*)\\s*(/?)>", RegexOptions.Singleline);
        private static readonly Regex Attribute = new Regex("([\\w:.\\-#@*]+)\\s*=\\s*(?:\"([^\"]*)\"|'([^']*)')", RegexOptions.Singleline);
        private static readonly string[] MetaElements = { "info", "input", "attr", "ns", "output" };
        private readonly ServiceBase handler;
        private readonly ServiceBase listener;
        private bool metaOnly;
        /// <summary>The definition of the element being read.</summary>
        internal ItemDefinition Current;

        public InfoParser(ServiceBase handler, ServiceBase listener)
        {
            this.handler = handler;
            this.listener = listener;
        }

        /// <summary>Reads only the info block's elements (the script's other keywords are passed over).</summary>
        public void SetMetaOnly(bool metaOnly)
        {
            this.metaOnly = metaOnly;
        }

        public void Parse(string script)
        {
            foreach (Match m in Tag.Matches(script))
            {
                if (m.Groups[1].Value == "/")
                    continue;
                string qualified = m.Groups[2].Value;
                int colon = qualified.IndexOf(':');
                string prefix = colon > 0 ? qualified.Substring(0, colon) : "";
                string local = colon > 0 ? qualified.Substring(colon + 1) : qualified;
                Current = new ItemDefinition();
                Current.Name = qualified;
                foreach (Match a in Attribute.Matches(m.Groups[3].Value))
                {
                    string name = a.Groups[1].Value;
                    int c = name.IndexOf(':');
                    string value = System.Net.WebUtility.HtmlDecode(a.Groups[2].Success ? a.Groups[2].Value : a.Groups[3].Value);
                    Current.Attributes.Add(new AttributeNode(c > 0 ? name.Substring(0, c) : "", c > 0 ? name.Substring(c + 1) : name, value));
                }
                if (Array.IndexOf(MetaElements, local) >= 0)
                    handler.ReadMetaElements(prefix, local, "", m.Groups[4].Value == "/");
                else if (!metaOnly)
                    throw new NotSupportedException("The keyword '" + qualified + "' is run by the script server, which is not part of this provider.");
            }
        }
    }

    /// <summary>
    /// An input, output or data attribute of an operation as its info block describes it: name,
    /// alias, type, description, allowed values, default, required, source, style, group, other,
    /// column size, precision, scale, properties, references, relationships, key, read-only,
    /// normalized, nullable, validate (-1 unset, 0, 1) and attributes of other namespaces.
    /// </summary>
    internal sealed class OperationArgument
    {
        internal string Name;
        internal string Alias;
        internal string Type;
        internal string Description;
        internal ItemList Values;
        internal string Default;
        internal bool Required;
        internal string Source;
        internal string Style;
        internal string Group;
        internal string Other;
        internal string ColumnSize;
        internal string Precision;
        internal string Scale;
        internal string Property;
        internal string Reference;
        internal string Relationships;
        internal bool IsKey;
        internal bool ReadOnly;
        internal bool Normalized;
        internal bool IsNullable;
        internal int Validate = -1;
        internal ItemBag OtherAttributes = new ItemBag();
    }

    /// <summary>Where a keyword writes its name (WriteName).</summary>
    internal class OutputWriter
    {
        protected readonly TextBuilder text = new TextBuilder();

        public void WriteName(string name)
        {
            text.Append(name);
        }

        public override string ToString()
        {
            return text.ToString();
        }
    }

    /// <summary>Where a keyword describes what it does when it runs: its definition (WriteDefinition), lines (WriteText), line ends (EndLine).</summary>
    internal class ExecutionWriter : OutputWriter
    {
        public ExecutionWriter WriteDefinition(ItemDefinition definition)
        {
            text.Append("<").Append(definition.Name ?? "");
            for (int n = 0; n < definition.Attributes.Count(); n++)
            {
                AttributeNode attribute = (AttributeNode)definition.Attributes.Get(n);
                text.Append(" ").Append(attribute.GetName()).Append("=\"").Append(attribute.GetValue()).Append("\"");
            }
            text.Append(">");
            return this;
        }

        public ExecutionWriter WriteText(string line)
        {
            text.Append(line);
            return this;
        }

        public ExecutionWriter EndLine()
        {
            text.Append("\n");
            return this;
        }
    }

    /// <summary>The WSDL of an operation: the script server's WSDL generator is not in the first commit.</summary>
    internal sealed class WsdlGenerator
    {
        public string Generate(ServiceOperation operation, Item input)
        {
            throw new NotSupportedException("The WSDL of an operation is written by the script server's WSDL generator, which is not part of this provider.");
        }
    }
}
