// Stand-in for the script server runtime that isn't in the first commit: the engine a script
// context (ExecutionContext) is made from, its stacks, options, response body and data source,
// and the registry, pipelines and actions that would compile and run scripts. What holds or
// passes data does so; an operation called by name runs the part's operation of that name (as
// BaseDataAccess runs a schema script's call step); what would compile or run a script refuses
// (NotSupportedException).
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace Twitter.Connector
{
    /// <summary>A stack of values: Push pushes (Insert inserts at an index from the bottom), Peek peeks, Pop pops, GetAt reads from the bottom.</summary>
    internal sealed class ValueStack
    {
        private readonly List<object> items = new List<object>();

        public void Push(object value)
        {
            items.Add(value);
        }

        public void Insert(object value, int index)
        {
            items.Insert(index, value);
        }

        public object Peek()
        {
            return items.Count == 0 ? null : items[items.Count - 1];
        }

        public object Pop()
        {
            if (items.Count == 0)
                throw new InvalidOperationException("The stack is empty.");
            object value = items[items.Count - 1];
            items.RemoveAt(items.Count - 1);
            return value;
        }

        public object GetAt(int index)
        {
            return items[index];
        }
    }

    /// <summary>A body of bytes: the response a context writes (Write writes, Flush flushes), or a stream read whole.</summary>
    internal sealed class BinaryBlob
    {
        private readonly Stream stream;

        public BinaryBlob()
        {
            stream = new MemoryStream();
        }

        public BinaryBlob(Stream stream)
        {
            this.stream = stream;
        }

        public void Write(byte[] data)
        {
            stream.Write(data, 0, data.Length);
        }

        public void Flush()
        {
            stream.Flush();
        }

        public byte[] ToArray()
        {
            MemoryStream memory = stream as MemoryStream;
            if (memory != null)
                return memory.ToArray();
            MemoryStream copy = new MemoryStream();
            stream.CopyTo(copy);
            return copy.ToArray();
        }
    }

    /// <summary>
    /// The options of one request: the format asked for, the mode, the operation's name, the JSONP
    /// callback, the chunk size, the response bytes, the value resolver's source, the pipeline,
    /// flags and the named options set through Helpers.AddOptions.
    /// </summary>
    internal sealed class RequestOptions
    {
        /// <summary>Settings of the runtime; 0: names starting with _ are reserved.</summary>
        internal static bool[] Flags = new bool[] { true };

        internal string OperationName;
        internal string Format;
        internal string Mode;
        internal string Callback;
        internal string ChunkSize;
        internal string x;
        internal string ResolverSource;
        internal byte[] Response;
        internal bool b;
        internal bool blu;
        internal Pipeline Pipeline;
        internal readonly HashSet<string> Set = new HashSet<string>();

        public static bool IsFlagSet(int flag)
        {
            return flag < Flags.Length && Flags[flag];
        }
    }

    /// <summary>A binding of a context, kept under its name (Name).</summary>
    internal class Binding
    {
        internal string Name;
    }

    /// <summary>Named values a script reads (GetValue): the connection and state store its operations run on, ...</summary>
    internal class DataSource
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object GetValue(string name)
        {
            object value;
            return values.TryGetValue(name, out value) ? value : null;
        }
    }

    /// <summary>The provider of a script engine.</summary>
    internal class Provider
    {
    }

    /// <summary>The script compiler: not in the first commit.</summary>
    internal class Compiler
    {
    }

    /// <summary>A chain a script's output goes through.</summary>
    internal class Pipeline
    {
        internal readonly Pipeline Next;
        internal readonly Compiler Compiler;

        public Pipeline(Pipeline next, Compiler compiler)
        {
            Next = next;
            Compiler = compiler;
        }
    }

    /// <summary>The pipeline of a script's return values, over its data source.</summary>
    internal sealed class ReturnPipeline : Pipeline
    {
        internal readonly DataSource Source;

        public ReturnPipeline(Compiler compiler, DataSource source)
            : base(null, compiler)
        {
            Source = source;
        }
    }

    /// <summary>The pipeline of a script's statements, ahead of its return pipeline.</summary>
    internal sealed class ScriptPipeline : Pipeline
    {
        public ScriptPipeline(Pipeline returns, Compiler compiler)
            : base(returns, compiler)
        {
        }
    }

    /// <summary>
    /// Calls an operation by name (Call), as a schema script's mirorel:call does (BaseDataAccess):
    /// the operation registered under the name runs on the input and the data source's objects
    /// (connection, state store, ...), its rows go to the receiver.
    /// </summary>
    internal class OperationCaller
    {
        public void Call(string name, Item input, IRowReceiver receiver, Item output, Item meta, DataSource source)
        {
            ICommand command = BaseDataAccess.Operation(name);
            ContextWrapper call = new ContextWrapper(ContextWrapper.ToRecord(input), receiver);
            foreach (string objectName in ContextWrapper.ObjectNames)
                if (source != null && source.GetValue(objectName) != null)
                    call.SetObject(objectName, source.GetValue(objectName));
            command.Execute(call);
        }
    }

    /// <summary>The script engine a context is made from: its provider (GetProvider), compiler (GetCompiler), call pipeline (GetCaller) and default prefix (GetPrefix).</summary>
    internal class Engine
    {
        internal Provider Provider = new Provider();
        internal Compiler Compiler = new Compiler();
        internal OperationCaller Calls = new OperationCaller();
        internal string Prefix = "";

        public Provider GetProvider()
        {
            return Provider;
        }

        public Compiler GetCompiler()
        {
            return Compiler;
        }

        public OperationCaller GetCaller()
        {
            return Calls;
        }

        public string GetPrefix()
        {
            return Prefix;
        }
    }

    /// <summary>Told when a keyword starts (OnEnter), ends (OnLeave) or fails (OnFail).</summary>
    internal class ProcessListener
    {
        public virtual void OnEnter(ExecutionContext context, Directive directive)
        {
        }

        public virtual void OnLeave(ExecutionContext context, Directive directive)
        {
        }

        public virtual void OnFail(ExecutionContext context, Directive directive, ConnectorException error)
        {
        }
    }

    /// <summary>What a context runs under a name (Run).</summary>
    internal abstract class ItemAction
    {
        public abstract void Run(ExecutionContext context, bool first);
    }

    /// <summary>Runs one of the part's commands in a context: its rows go to the context's callback.</summary>
    internal sealed class ServiceAction : ItemAction
    {
        private readonly ICommand command;

        public ServiceAction(ICommand command)
        {
            this.command = command;
        }

        public override void Run(ExecutionContext context, bool first)
        {
            command.Execute(new ContextWrapper(context));
        }
    }

    /// <summary>A compiled script, template, definition or provider handler a registry hands out.</summary>
    internal class CompiledObject
    {
    }

    internal class TemplateObject
    {
    }

    internal class DefinitionObject
    {
    }

    internal class ProviderHandler
    {
    }

    /// <summary>Finds compiled services, templates, functions, handlers and definitions by name (they come from the compiler), and the part's operations (GetOperation).</summary>
    internal sealed class ServiceRegistry
    {
        private static NotSupportedException Refuse(string what, string name)
        {
            return new NotSupportedException("The " + what + " '" + name + "' is compiled by the script server, which is not part of this provider.");
        }

        public CompiledObject GetService(string name, ExecutionContext context)
        {
            throw Refuse("service", name);
        }

        public TemplateObject GetTemplate(string name, ExecutionContext context)
        {
            throw Refuse("template", name);
        }

        public MethodInfo GetFunction(string source, string function, string[] args, ExecutionContext context)
        {
            throw Refuse("function", source + "." + function);
        }

        public ProviderHandler GetHandler(string name, ExecutionContext context)
        {
            throw Refuse("handler", name);
        }

        /// <summary>The operation registered under a name (as mirorel:call finds it).</summary>
        public ICommand GetOperation(string name, ExecutionContext context)
        {
            return BaseDataAccess.Operation(name);
        }

        public DefinitionObject GetDefinition(string name, ExecutionContext context)
        {
            throw Refuse("definition", name);
        }
    }

    /// <summary>A query over a context: Run runs it, RunWithParameters runs it with parameters, GetRows gives its rows (the first is the output), HasInput tells whether it was given an input.</summary>
    internal abstract class QueryHandler
    {
        internal static int P = 1;
        internal int W;
        internal bool HasInput;

        public abstract void Run(ExecutionContext context);

        public abstract void RunWithParameters(ExecutionContext context, Item parameters);

        public abstract ItemList GetRows();
    }

    /// <summary>The web request being served: GetSession its session, ResolvePath a path resolved against the script's address.</summary>
    internal class QueryResult
    {
        internal string Address = "";
        internal object Session;

        public object GetSession()
        {
            return Session;
        }

        public string ResolvePath(string path)
        {
            return path == "~" ? Address : Address + path;
        }
    }

    /// <summary>The request the current thread serves: none without the script server's web host.</summary>
    internal static class SessionFactory
    {
        [ThreadStatic]
        internal static QueryResult Current;

        public static QueryResult GetCurrent()
        {
            return Current;
        }
    }

    /// <summary>The database a request names (its "@db" part).</summary>
    internal static class RequestDatabase
    {
        public static string GetDatabase(QueryResult request)
        {
            if (request == null)
                return null;
            int at = request.Address.IndexOf('@');
            return at < 0 ? null : request.Address.Substring(at + 1).TrimEnd('/');
        }
    }

    /// <summary>Reads an input from the web host's request (query, form, cookies, headers): not in the first commit.</summary>
    internal sealed class ValueResolver
    {
        private readonly string source;

        public ValueResolver(string source)
        {
            this.source = source;
        }

        public string Resolve(string name)
        {
            throw new NotSupportedException("Reading '" + name + "' from the request's " + source + " needs the script server's web host, which is not part of this provider.");
        }
    }

    /// <summary>An item of a context that belongs to that context (the _ items the runtime makes).</summary>
    internal class ContextBoundItem : Item
    {
        protected readonly ExecutionContext context;

        public ContextBoundItem(ExecutionContext context, string name)
            : base(name)
        {
            this.context = context;
        }
    }

    /// <summary>_: the item whose values go to the context's callback.</summary>
    internal sealed class CallbackItem : ContextBoundItem
    {
        public CallbackItem(ExecutionContext context) : base(context, "_") { }
    }

    /// <summary>The web host's items: headers, request, response, cookies, session.</summary>
    internal sealed class HttpHeaders : ContextBoundItem
    {
        public HttpHeaders(ExecutionContext context) : base(context, "_httpheaders") { }
    }

    internal sealed class RequestItem : Item
    {
        public RequestItem() : base("_request") { }
    }

    internal sealed class ResponseItem : ContextBoundItem
    {
        public ResponseItem(ExecutionContext context) : base(context, "_response") { }
    }

    internal sealed class CookiesItem : ContextBoundItem
    {
        public CookiesItem(ExecutionContext context) : base(context, "_cookies") { }
    }

    internal sealed class SessionItem : Item
    {
        public SessionItem() : base("_session") { }
    }

    /// <summary>The server's, the runtime's, the context's and the settings items.</summary>
    internal sealed class ServerItem : ContextBoundItem
    {
        internal static string ItemName = "_server";

        public ServerItem(ExecutionContext context) : base(context, ItemName) { }
    }

    internal sealed class AboutItem : ContextBoundItem
    {
        public AboutItem(ExecutionContext context) : base(context, "_about") { }
    }

    internal sealed class ContextItem : ContextBoundItem
    {
        public ContextItem(ExecutionContext context) : base(context, "_context") { }
    }

    internal sealed class MirorelItem : ContextBoundItem
    {
        internal static string ItemName = "_runtime";

        public MirorelItem(ExecutionContext context) : base(context, ItemName) { }
    }

    internal sealed class SettingsItem : ContextBoundItem
    {
        public SettingsItem(ExecutionContext context) : base(context, "_mirorel") { }
    }

    internal sealed class SettingsService : ContextBoundItem
    {
        public SettingsService(ExecutionContext context) : base(context, "_settings") { }
    }

    /// <summary>The file, language and log services a context hands out (CreateService).</summary>
    internal class ContextService
    {
        protected readonly ExecutionContext context;

        public ContextService(ExecutionContext context)
        {
            this.context = context;
        }
    }

    internal sealed class FileService : ContextService
    {
        public FileService(ExecutionContext context) : base(context) { }
    }

    internal sealed class LanguageService : ContextService
    {
        public LanguageService(ExecutionContext context) : base(context) { }
    }

    internal sealed class LogService : ContextService
    {
        public LogService(ExecutionContext context) : base(context) { }
    }
}
