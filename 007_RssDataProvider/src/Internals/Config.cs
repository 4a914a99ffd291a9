// The part's operation context (ConfigSource) and its rows of named values (ConfigReader), written
// from their callers: the operations read their inputs by name, add output values and push rows.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A row of named values. Names ignore case and keep their order; a name may hold several
    /// values (name#1, name#2 ... in the operations' descriptions).
    /// </summary>
    internal class ConfigReader : IConnectionSettings2
    {
        private readonly List<string> names = new List<string>();
        private readonly Dictionary<string, List<string>> values = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
        private bool vector;

        public ConfigReader() { }

        public ConfigReader(ConfigReader other) { CopyFrom(other); }

        private string[] pendingNames = new string[0];

        /// <summary>The names the values that SetColumnValues gives go under, in order.</summary>
        public void SetColumnNames(string[] columnNames) => pendingNames = columnNames ?? new string[0];

        public void SetColumnValues(string[] columnValues)
        {
            for (int i = 0; i < pendingNames.Length && i < columnValues.Length; i++) Push(pendingNames[i], columnValues[i]);
        }

        /// <summary>The first value of a name, or null.</summary>
        public string Get(string name)
        {
            List<string> v;
            return name != null && values.TryGetValue(Norm(name), out v) && v.Count > 0 ? v[0] : null;
        }
        public string GetConnectionProperty(string name) => Get(name);

        /// <summary>The value at an index of a name, or null.</summary>
        public string GetAt(string name, int i)
        {
            List<string> v;
            return name != null && values.TryGetValue(Norm(name), out v) && i < v.Count ? v[i] : null;
        }
        /// <summary>The value at an index of the column at a position.</summary>
        public string GetAt(int column, int i) => column >= 0 && column < names.Count ? GetAt(names[column], i) : null;

        /// <summary>How many values a name holds.</summary>
        public int Count(string name)
        {
            List<string> v;
            return name != null && values.TryGetValue(Norm(name), out v) ? v.Count : 0;
        }
        public int Count(int column) => column >= 0 && column < names.Count ? Count(names[column]) : 0;

        /// <summary>Replaces the values of a name with one value.</summary>
        public void Push(string name, string value)
        {
            name = Norm(name);
            List<string> v;
            if (!values.TryGetValue(name, out v))
            {
                v = new List<string>();
                values[name] = v;
                names.Add(name);
            }
            v.Clear();
            v.Add(value);
        }

        /// <summary>Adds one more value to a name.</summary>
        public void Add(string name, string value)
        {
            name = Norm(name);
            List<string> v;
            if (!values.TryGetValue(name, out v))
            {
                v = new List<string>();
                values[name] = v;
                names.Add(name);
            }
            v.Add(value);
        }

        /// <summary>Sets the value at an index of a name, filling the gap with empty values.</summary>
        public void SetAt(string name, string value, int i)
        {
            if (Count(name) == 0) Add(name, null);
            List<string> v = values[Norm(name)];
            while (v.Count <= i) v.Add("");
            v[i] = value;
        }

        /// <summary>Removes a name; "*" removes every name.</summary>
        public void Remove(string name)
        {
            if (name == "*")
            {
                names.Clear();
                values.Clear();
                return;
            }
            name = Norm(name);
            if (values.Remove(name))
            {
                names.RemoveAll(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>Copies every name and value of another row into this one.</summary>
        public void CopyFrom(ConfigReader other)
        {
            if (other == null) return;
            foreach (string n in other.names)
            {
                Remove(n);
                foreach (string v in other.values[n]) Add(n, v);
            }
        }

        /// <summary>The position of a name, or -1.</summary>
        public int IndexOf(string name)
        {
            return names.FindIndex(n => string.Equals(n, Norm(name), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The map from each name to its position.</summary>
        public global::ColumnMap GetColumnMap()
        {
            global::ColumnMap map = new global::ColumnMap();
            for (int i = 0; i < names.Count; i++) map.Put(names[i], i);
            return map;
        }

        /// <summary>Marks the row as read by position (vector items).</summary>
        public void SetVectorItems(bool value) { vector = value; }

        public string[] GetNames() => names.ToArray();

        public int Size() => names.Count;

        public override string ToString() => Get("ColumnName") ?? string.Join(",", names);

        /// <summary>A trailing '#' marks a name that may hold several values; it is not part of the name.</summary>
        private static string Norm(string name) => name == null ? "" : name.EndsWith("#") ? name.Substring(0, name.Length - 1) : name;
    }

    /// <summary>A row of named values, under the second name the files use for it.</summary>
    internal interface IConnectionSettings2
    {
        string Get(string name);
        void Add(string name, string value);
        void SetVectorItems(bool vector);
        void SetColumnNames(string[] names);
        void SetColumnValues(string[] values);
    }

    /// <summary>
    /// Where rows go: an operation run through <see cref="ConfigSource.Exec"/> pushes each output
    /// row to the sink that its caller gave.
    /// </summary>
    internal interface IResultSink
    {
        void AddRow(ConfigReader p_Row);
    }

    /// <summary>
    /// The context an operation runs in: its inputs (settings), the output row it fills, the sink
    /// that takes each pushed row, and named objects shared with the caller.
    /// </summary>
    internal class ConfigSource
    {
        private readonly ConfigReader input;
        private ConfigReader output = new ConfigReader();
        private readonly IResultSink sink;
        private readonly Dictionary<string, object> objects;

        public ConfigSource(ConfigReader input, IResultSink sink) : this(input, sink, null) { }

        private ConfigSource(ConfigReader input, IResultSink sink, Dictionary<string, object> objects)
        {
            this.input = input ?? new ConfigReader();
            this.sink = sink;
            this.objects = objects ?? new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        }

        public string Get(string name) => input.Get(name);
        public string vI(string name) => Get(name);
        public string GetAt(string name, int i) => input.GetAt(name, i);
        public int Count(string name) => input.Count(name);
        public ConfigReader GetSettings() => input;
        /// <summary>A copy of the inputs, to change without touching them.</summary>
        public ConfigReader CopySettings() => new ConfigReader(input);
        public ConfigReader GetOutput() => output;

        /// <summary>Adds a value to the output row.</summary>
        public void Add(string name, string value) => output.Add(name, value);
        public void SetAt(string name, string value, int i) => output.SetAt(name, value, i);

        /// <summary>Hands the output row to the sink and starts a new one.</summary>
        public void PushRow()
        {
            ConfigReader row = output;
            output = new ConfigReader();
            if (sink != null) sink.AddRow(row);
        }

        public object GetObject(string name)
        {
            object o;
            return name != null && objects.TryGetValue(name, out o) ? o : null;
        }
        public void SetObject(string name, object value) { objects[name] = value; }

        /// <summary>Runs an operation on the given inputs; each row it pushes goes to the sink.</summary>
        public void Exec(IOperation operation, ConfigReader inputs, IResultSink rows)
        {
            operation.Execute(new ConfigSource(WithDefaults(operation, inputs), rows, objects));
        }

        /// <summary>Runs an operation on the given inputs; its rows become this context's rows.</summary>
        public void ExecOut(IOperation operation, ConfigReader inputs)
        {
            operation.Execute(new ConfigSource(WithDefaults(operation, inputs), sink, objects));
        }

        private static readonly Dictionary<Type, ConfigReader> defaults = new Dictionary<Type, ConfigReader>();
        private static readonly System.Text.RegularExpressions.Regex inputTag = new System.Text.RegularExpressions.Regex(
            @"<input\s+name=(['""]?)(?<name>[^'""\s>]+)\1(?<rest>[^>]*)>");
        private static readonly System.Text.RegularExpressions.Regex defaultAttribute = new System.Text.RegularExpressions.Regex(
            @"\bdef(ault)?=(['""])(?<value>.*?)\2");

        /// <summary>
        /// The inputs, with each input the operation's description declares with a default
        /// (default='...' or def='...') and that is not given filled in with it.
        /// </summary>
        internal static ConfigReader WithDefaults(IOperation operation, ConfigReader inputs)
        {
            ConfigReader declared;
            lock (defaults)
            {
                if (!defaults.TryGetValue(operation.GetType(), out declared))
                {
                    declared = new ConfigReader();
                    foreach (System.Text.RegularExpressions.Match m in inputTag.Matches(operation.GetDescription() ?? ""))
                    {
                        string name = m.Groups["name"].Value;
                        System.Text.RegularExpressions.Match d = defaultAttribute.Match(m.Groups["rest"].Value);
                        if (d.Success && name.IndexOf('*') < 0 && declared.Count(name) == 0) declared.Push(name, d.Groups["value"].Value);
                    }
                    defaults[operation.GetType()] = declared;
                }
            }
            ConfigReader result = new ConfigReader(inputs ?? new ConfigReader());
            foreach (string name in declared.GetNames())
            {
                if (result.Count(name) == 0) result.Push(name, declared.Get(name));
            }
            return result;
        }
    }

    /// <summary>An operation: a description of its inputs and outputs, and its run.</summary>
    internal interface IOperation
    {
        string GetDescription();
        void Execute(ConfigSource p0);
    }

    /// <summary>The receiver of the rows that the XML reader (DataPusher) builds.</summary>
    internal interface IConfigurable
    {
        void PushRows(global::ItemList<ConfigReader> rows);
    }
}
