using System;
using System.Collections.Generic;

namespace Twitter.Connector
{
    /// <summary>
    /// An operation of the part: runs against the context it is given.
    /// </summary>
    internal interface ICommand
    {
        void Execute(IOperationContext context);
    }

    /// <summary>
    /// Takes the rows that a sub-operation emits.
    /// </summary>
    internal interface IRowReceiver
    {
        void ReceiveRow(ExecutionContext2 row);
    }

    /// <summary>
    /// An operation that pages: SetNextPage is called for each parsed row (it stores the next page
    /// token on the row and emits it), OnResponse once with the rows of the response.
    /// </summary>
    internal interface IResumable
    {
        void SetNextPage(IOperationContext context);
        void OnResponse(IResultSink<ExecutionContext2> rows);
    }

    /// <summary>
    /// A value kept in a connection's state store.
    /// </summary>
    internal interface IValueHolder
    {
        void Release();
    }

    /// <summary>
    /// Per-connection store of values kept between queries: Get reads, Set writes.
    /// </summary>
    internal interface IStateStore
    {
        IValueHolder Get(string name);
        void Set(string name, IValueHolder value);
    }

    /// <summary>
    /// A running stream of records: HasNext says whether a record is ready (waiting for it), Current
    /// is the current record, WriteCurrent writes it to a context and moves on, SetTimeout sets the
    /// timeout, SetPageSize the page size, Close closes the stream.
    /// </summary>
    internal interface IEventStream
    {
        bool HasNext();
        ExecutionContext2 Current();
        void WriteCurrent(IOperationContext context);
        void SetTimeout(int timeout);
        void SetPageSize(int pageSize);
        void Close();
    }

    /// <summary>
    /// Holds an open stream in the state store between page requests.
    /// </summary>
    internal class StreamHolder : IValueHolder
    {
        public IEventStream Stream;

        public void Release()
        {
            if (Stream != null)
                Stream.Close();
            Stream = null;
        }
    }

    /// <summary>
    /// What an operation sees: its input record, the output row it is filling, the objects of the
    /// connection it runs on, and the means to run other operations.
    /// </summary>
    internal interface IOperationContext
    {
        /// <summary>The first input value under name, or "".</summary>
        string GetInput(string name);
        string Get(string name);
        /// <summary>The number of input values under name.</summary>
        int Count(string name);
        /// <summary>The input value at index under name, or "".</summary>
        string Get(string name, int index);
        /// <summary>The input record.</summary>
        ExecutionContext2 GetExecutionContext();
        ExecutionContext2 Attributes();
        /// <summary>A new empty record.</summary>
        ExecutionContext2 NewRecord();
        /// <summary>The output row being filled.</summary>
        ExecutionContext2 GetOutput();
        ExecutionContext2 GetRecord();
        ExecutionContext2 CurrentItem();
        /// <summary>Sets a value of the output row.</summary>
        void SetOutput(string name, string value);
        void AddOutput(string name, string value);
        void SetOutput(string name, string value, int flags);
        /// <summary>Removes output values whose names match a pattern ("*": all).</summary>
        void RemoveOutput(string pattern);
        /// <summary>Emits the output row and starts a new one.</summary>
        void Next();
        void Flush();
        void Close();
        /// <summary>An object of the run: "connection", "query", "parameters", "statestore".</summary>
        object GetObject(string name);
        /// <summary>Runs command on input, handing each emitted row to receiver.</summary>
        void Run(ICommand command, ExecutionContext2 input, IRowReceiver receiver);
        /// <summary>Runs command on input and returns the emitted rows.</summary>
        ExecutionContext2[] RunForRows(ICommand command, ExecutionContext2 input, IRowReceiver receiver);
        ExecutionContext2[] RunForRows(ICommand command, ExecutionContext2 input);
        /// <summary>Runs command on input; its rows are emitted as this context's rows.</summary>
        void RunAndEmit(ICommand command, ExecutionContext2 input);
        /// <summary>Starts command on input as a stream of records.</summary>
        IEventStream OpenStream(ICommand command, ExecutionContext2 input);
    }

    /// <summary>
    /// The operation context: an input record, the row being filled, and where emitted rows go (a
    /// receiver, a list, or both). Sub-operations get a context of their own that shares the
    /// objects of this one.
    /// </summary>
    internal class ContextWrapper : IOperationContext
    {
        private readonly ExecutionContext2 input;
        private readonly Dictionary<string, object> objects;
        private readonly IRowReceiver receiver;
        private readonly List<ExecutionContext2> rows = new List<ExecutionContext2>();
        private ExecutionContext2 output = new RecordAdapter();

        /// <summary>
        /// The context of a script: its input item, its rows handed to the script's callback, and
        /// the objects the part's operations read (connection, state store, query, parameters).
        /// </summary>
        public ContextWrapper(ExecutionContext context)
            : this(ToRecord(context.GetInput()), new CallbackReceiver(context))
        {
            foreach (string name in ObjectNames)
                if (context.GetObject(name) != null)
                    SetObject(name, context.GetObject(name));
        }

        /// <summary>The objects of a run the part's operations read (GetObject).</summary>
        internal static readonly string[] ObjectNames = { "connection", "statestore", "query", "parameters" };

        /// <summary>An item as the record an operation reads its inputs from.</summary>
        internal static ExecutionContext2 ToRecord(Item item)
        {
            ExecutionContext2 record = item as ExecutionContext2;
            if (record == null && item != null)
            {
                record = new RecordAdapter();
                record.SetAttributes(item.GetAttributes());
            }
            return record;
        }

        private sealed class CallbackReceiver : IRowReceiver
        {
            private readonly ExecutionContext context;

            public CallbackReceiver(ExecutionContext context)
            {
                this.context = context;
            }

            public void ReceiveRow(ExecutionContext2 row)
            {
                context.InvokeCallback(row);
            }
        }

        public ContextWrapper(ExecutionContext2 input, IRowReceiver receiver)
            : this(input, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), receiver)
        {
        }

        private ContextWrapper(ExecutionContext2 input, Dictionary<string, object> objects, IRowReceiver receiver)
        {
            this.input = input ?? new RecordAdapter();
            this.objects = objects;
            this.receiver = receiver;
        }

        /// <summary>Sets an object of the run, read back through GetObject.</summary>
        public void SetObject(string name, object value)
        {
            objects[name] = value;
        }

        /// <summary>The rows emitted so far.</summary>
        public ExecutionContext2[] GetRows()
        {
            return rows.ToArray();
        }

        public string GetInput(string name) { return input.GetValue(name); }
        public string Get(string name) { return input.GetValue(name); }
        public int Count(string name) { return input.CountValues(name); }
        public string Get(string name, int index) { return input.FindValue(name, index) ?? ""; }
        public ExecutionContext2 GetExecutionContext() { return input; }
        public ExecutionContext2 Attributes() { return input; }
        public ExecutionContext2 NewRecord() { return new RecordAdapter(); }
        public ExecutionContext2 GetOutput() { return output; }
        public ExecutionContext2 GetRecord() { return output; }
        public ExecutionContext2 CurrentItem() { return output; }
        public void SetOutput(string name, string value) { output.SetValue(name, value); }
        public void AddOutput(string name, string value) { output.SetValue(name, value); }
        public void SetOutput(string name, string value, int flags) { output.SetValue(name, value); }

        public void RemoveOutput(string pattern)
        {
            if (pattern == "*")
            {
                output.RemoveValues(null);
                return;
            }
            output.RemoveValues(pattern);
        }

        public void Next()
        {
            ExecutionContext2 row = output;
            output = new RecordAdapter();
            rows.Add(row);
            if (receiver != null)
                receiver.ReceiveRow(row);
        }

        public void Flush() { Next(); }
        public void Close() { Next(); }

        public object GetObject(string name)
        {
            object value;
            return objects.TryGetValue(name, out value) ? value : null;
        }

        /// <summary>A context for a sub-operation that shares this one's objects.</summary>
        public ContextWrapper Child(ExecutionContext2 childInput, IRowReceiver childReceiver)
        {
            return new ContextWrapper(childInput, objects, childReceiver);
        }

        public void Run(ICommand command, ExecutionContext2 childInput, IRowReceiver childReceiver)
        {
            command.Execute(Child(childInput, childReceiver));
        }

        /// <summary>Like Run; the last record is the template of the sub-operation's output rows.</summary>
        public void Run(ICommand command, ExecutionContext2 childInput, IRowReceiver childReceiver, ExecutionContext2 template)
        {
            ContextWrapper child = Child(childInput, childReceiver);
            if (template != null)
                child.output.SetAttributes(template.GetAttributes());
            command.Execute(child);
        }

        public ExecutionContext2[] RunForRows(ICommand command, ExecutionContext2 childInput, IRowReceiver childReceiver)
        {
            ContextWrapper child = Child(childInput, childReceiver);
            command.Execute(child);
            return child.GetRows();
        }

        public ExecutionContext2[] RunForRows(ICommand command, ExecutionContext2 childInput)
        {
            return RunForRows(command, childInput, null);
        }

        public void RunAndEmit(ICommand command, ExecutionContext2 childInput)
        {
            ContextWrapper child = Child(childInput, null);
            command.Execute(child);
            foreach (ExecutionContext2 row in child.GetRows())
            {
                output.SetAttributes(row.GetAttributes());
                Next();
            }
        }

        public IEventStream OpenStream(ICommand command, ExecutionContext2 childInput)
        {
            return new RowStream(this, command, childInput);
        }
    }

    /// <summary>
    /// The stream that OpenStream returns: the command runs on the first HasNext, and its rows are handed out
    /// one by one.
    /// </summary>
    internal class RowStream : IEventStream
    {
        private readonly ContextWrapper owner;
        private readonly ICommand command;
        private readonly ExecutionContext2 input;
        private ExecutionContext2[] rows;
        private int index;
        private int timeout;
        private int pageSize;

        public RowStream(ContextWrapper owner, ICommand command, ExecutionContext2 input)
        {
            this.owner = owner;
            this.command = command;
            this.input = input;
        }

        public bool HasNext()
        {
            if (rows == null)
                rows = owner.RunForRows(command, input, null);
            return index < rows.Length;
        }

        public ExecutionContext2 Current()
        {
            return rows[index];
        }

        public void WriteCurrent(IOperationContext context)
        {
            ExecutionContext2 row = rows[index++];
            context.GetOutput().SetAttributes(row.GetAttributes());
            context.Next();
        }

        public void SetTimeout(int timeout) { this.timeout = timeout; }
        public void SetPageSize(int pageSize) { this.pageSize = pageSize; }

        public void Close()
        {
            rows = new ExecutionContext2[0];
            index = 0;
        }
    }
}
