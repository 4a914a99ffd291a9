// Stand-in for the script server runtime that isn't in the first commit: the OData feed writer
// (ODataFeedWriter) and service document writer (ServiceDocumentWriter) bases of JsonPayloadWriter and AtomServiceDocumentWriter.
// They take the context's output items one by one (HandleItem) and hand them to the subclass's steps;
// the names and settings they read come from the context's output item (odata:*).
using System;

namespace Twitter.Connector
{
    /// <summary>Writes the rows of one entity set as an OData feed, or one entry (SingleEntry).</summary>
    internal class ODataFeedWriter : BaseHandler, IStepHandler
    {
        /// <summary>A column's output name and its type.</summary>
        internal sealed class FeedColumn
        {
            internal string Name;
            internal string Type;

            public FeedColumn(string name, string type)
            {
                Name = name;
                Type = type;
            }
        }

        /// <summary>Schema namespace, entity set name and the set's path.</summary>
        internal string SchemaNamespace = "Default";
        internal string EntitySetName = "";
        internal string SetPath = "";
        /// <summary>The service's base address (ends in /).</summary>
        internal string BaseAddress = "";
        /// <summary>The request's input item (the $-options as odata:*).</summary>
        internal Item RequestInput = new Item();
        /// <summary>One entry rather than a feed.</summary>
        internal bool SingleEntry = false;
        /// <summary>Rows written.</summary>
        internal int RowsWritten = 0;
        /// <summary>Rows since the last flush.</summary>
        internal int RowsSinceFlush = 0;
        /// <summary>An error was written.</summary>
        internal bool ErrorWritten = false;
        /// <summary>Every column of a row is written (else only those of Columns).</summary>
        internal bool AllColumns = true;
        /// <summary>The columns to write: name to FeedColumn.</summary>
        internal ItemBag Columns = new ItemBag();
        /// <summary>Selected fields of each expanded table (StringCollection), and the tables asked for.</summary>
        internal ItemBag ExpandedFields = new ItemBag();
        internal ItemBag ExpandedTables = new ItemBag();
        /// <summary>The key of the current entry, as it follows the set's address.</summary>
        internal TextBuilder EntryKey = new TextBuilder();
        /// <summary>The operation whose outputs are written (a service operation's result), set by the caller.</summary>
        internal ServiceOperation Operation = null;
        private bool started = false;

        public virtual void InitializeEntry(ExecutionContext context)
        {
            Item output = context.PeekOutput();
            RequestInput = context.GetInput() ?? new Item();
            BaseAddress = output.GetValue("odata:link") ?? "";
            if (BaseAddress.Length > 0 && !BaseAddress.EndsWith("/"))
                BaseAddress += "/";
            if (!Helpers.IsNullOrEmpty(output.GetValue("odata:namespace")))
                SchemaNamespace = output.GetValue("odata:namespace");
            EntitySetName = output.GetValue("odata:name") ?? "";
            SetPath = EntitySetName;
            SingleEntry = StringHelper2.EqualsIgnoreCase(output.GetValue("odata:entry"), "true");
            ReadVersion(context);
            string select = RequestInput.GetValue("odata:select") ?? "";
            if (select.Length > 0)
            {
                AllColumns = false;
                foreach (string column in select.Split(','))
                    if (column.Trim().Length > 0)
                        Columns.Add(column.Trim(), new FeedColumn(column.Trim(), "string"));
            }
            string expand = RequestInput.GetValue("odata:expand") ?? "";
            foreach (string table in expand.Split(','))
                if (table.Trim().Length > 0)
                    ExpandedTables.Add(table.Trim(), table.Trim());
        }

        protected internal virtual bool CanWriteNested()
        {
            return false;
        }

        /// <summary>An error: the feed is not ended, the status says so.</summary>
        protected internal virtual void BeginEntry(ExecutionContext context, ConnectorException error)
        {
            ErrorWritten = true;
            Item response = context.GetItem("_response");
            if (response != null)
                response.SetAttribute("statuscode", "500");
        }

        protected internal virtual void WriteFeedStart(ExecutionContext context, Item row)
        {
        }

        protected internal virtual void WriteEntry(ExecutionContext context, Item row)
        {
        }

        protected internal virtual void WriteFeedEnd(ExecutionContext context)
        {
        }

        /// <summary>Ends the feed; an entry asked for and not found is empty.</summary>
        public virtual void WriteResponseBody(ExecutionContext context)
        {
            Start(context, null);
            SetStatusCode(context, SingleEntry && RowsWritten == 0);
            WriteFeedEnd(context);
        }

        protected internal virtual void SetStatusCode(ExecutionContext context, bool isEmpty)
        {
            Item response = context.GetItem("_response");
            if (response != null && isEmpty)
                response.SetAttribute("statuscode", "404");
        }

        /// <summary>Takes note of the entry's key (odata:key) for its address.</summary>
        protected internal void SetEntryKey(Item row)
        {
            EntryKey = new TextBuilder();
            string key = row.GetValue("odata:key");
            if (!Helpers.IsNullOrEmpty(key))
                EntryKey.Append("(").Append(key).Append(")");
        }

        /// <summary>The column of a name: its FeedColumn, or the name itself as a string.</summary>
        protected internal FeedColumn GetColumn(string name)
        {
            return (FeedColumn)Columns.Get(name) ?? new FeedColumn(name, "string");
        }

        /// <summary>The address of the next page: the set's address with the skip token, or null.</summary>
        protected internal string GetNextLink(ExecutionContext context)
        {
            string token = context.PeekOutput().GetValue("odata:skiptoken");
            return Helpers.IsNullOrEmpty(token) ? null : BaseAddress + SetPath + "?$skiptoken=" + Uri.EscapeDataString(token);
        }

        private void Start(ExecutionContext context, Item row)
        {
            if (started)
                return;
            started = true;
            InitializeEntry(context);
            if (!SingleEntry)
                WriteFeedStart(context, row);
        }

        public void HandleItem(ExecutionContext context, Item item)
        {
            Start(context, item);
            WriteEntry(context, item);
        }

        public void WriteResponse(ExecutionContext context)
        {
            WriteResponseBody(context);
        }

        public void WriteError(ExecutionContext context, ConnectorException error)
        {
            BeginEntry(context, error);
            OutputText.Append("{\"error\":{\"message\":\"").Append(JsonEscaper.Escape(ErrorFormatter.GetExceptionMessage(error))).Append("\"}}");
            WriteText(context);
        }

        public void Complete(ExecutionContext context)
        {
            WriteText(context);
        }
    }

    /// <summary>Writes the service document: one entry a collection the context hands on (WriteResourceEntry).</summary>
    internal class ServiceDocumentWriter : BaseHandler, IStepHandler
    {
        /// <summary>The service's name.</summary>
        internal string ServiceName = "Default";
        /// <summary>The document's header is written.</summary>
        internal bool HeaderWritten = false;

        public virtual void WriteServiceDocument(ExecutionContext context)
        {
        }

        public virtual void WriteResourceEntry(ExecutionContext context, Item row)
        {
        }

        protected internal virtual bool CanWriteFlat()
        {
            return false;
        }

        public void HandleItem(ExecutionContext context, Item item)
        {
            if (!HeaderWritten)
                ReadVersion(context);
            WriteResourceEntry(context, item);
        }

        public void WriteResponse(ExecutionContext context)
        {
            WriteServiceDocument(context);
        }

        public void WriteError(ExecutionContext context, ConnectorException error)
        {
            OutputText.Append(ErrorFormatter.GetExceptionMessage(error));
            WriteText(context);
        }

        public void Complete(ExecutionContext context)
        {
            WriteText(context);
        }
    }
}
