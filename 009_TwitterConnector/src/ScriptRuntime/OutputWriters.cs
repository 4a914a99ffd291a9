// Stand-in for the script server runtime that isn't in the first commit: the step handler a
// script context hands each output item to, and the OData output writer bases the part's
// writers (JsonPayloadWriter, AtomServiceDocumentWriter, ...) derive from. The writers keep
// their text in OutputText and write it to the context's response (WriteText).
using System;

namespace Twitter.Connector
{
    /// <summary>Takes the items a script produces (HandleItem), then writes the response or the error.</summary>
    internal interface IStepHandler
    {
        void HandleItem(ExecutionContext context, Item item);
        void WriteResponse(ExecutionContext context);
        void WriteError(ExecutionContext context, ConnectorException error);
        void Complete(ExecutionContext context);
    }

    /// <summary>Base of the output writers: the text written so far and the OData version asked for.</summary>
    internal class BaseHandler
    {
        /// <summary>OData versions: Version1 the first JSON form, then versions 2, 3 and 4.</summary>
        internal static int Version1 = 1;
        internal static int Version2 = 2;
        internal static int Version3 = 3;
        internal static int Version4 = 4;
        /// <summary>Indents of the service document.</summary>
        internal static string SingleIndent = "  ";
        internal static string DoubleIndent = "    ";
        internal static string TripleIndent = "      ";

        internal TextBuilder OutputText = new TextBuilder();
        /// <summary>The OData version of the request.</summary>
        internal int ODataVersion = Version2;

        /// <summary>The OData version the context's output item names (odata:version), if any.</summary>
        protected void ReadVersion(ExecutionContext context)
        {
            int version;
            if (int.TryParse(context.PeekOutput().GetValue("odata:version"), out version))
                ODataVersion = version;
        }

        /// <summary>Writes the text held so far to the response and empties it.</summary>
        protected internal void WriteText(ExecutionContext context)
        {
            if (OutputText.Length() == 0)
                return;
            if (context.Response != null)
            {
                context.Response.Write(ByteEncoder.GetBytes(OutputText.ToString()));
                context.Response.Flush();
            }
            else
            {
                byte[] previous = context.Options.Response ?? new byte[0];
                byte[] text = ByteEncoder.GetBytes(OutputText.ToString());
                byte[] all = new byte[previous.Length + text.Length];
                Buffer.BlockCopy(previous, 0, all, 0, previous.Length);
                Buffer.BlockCopy(text, 0, all, previous.Length, text.Length);
                context.Options.Response = all;
            }
            OutputText.SetLength(0);
        }

        /// <summary>Writes the separator between two values.</summary>
        protected internal void WriteSeparator()
        {
            AppendSeparator(OutputText);
        }

        /// <summary>Writes one property into the feed.</summary>
        protected internal void WriteProperty(string name, string type, string value)
        {
            WriteProperty(name, type, value, OutputText);
        }

        /// <summary>Writes one property "name": value, quoted unless it is a number or a boolean.</summary>
        protected internal void WriteProperty(string name, string type, string value, TextBuilder text)
        {
            text.Append("\"").Append(JsonEscaper.Escape(name)).Append("\": ");
            if (value == null)
            {
                text.Append("null");
                return;
            }
            string t = (type ?? "").ToLower();
            bool bare = t == "bool" || t == "boolean" || t == "int" || t == "integer" || t == "long"
                || t == "double" || t == "decimal" || t == "float" || t == "number";
            if (bare && value.Length > 0)
                text.Append(value.ToLower() == "true" || value.ToLower() == "false" ? value.ToLower() : value);
            else
                text.Append("\"").Append(JsonEscaper.Escape(value)).Append("\"");
        }

        protected internal void AppendSeparator(TextBuilder text)
        {
            text.Append(",");
        }

        protected internal virtual string GetContentType(ExecutionContext context)
        {
            return "application/json;charset=utf-8";
        }
    }
}
