using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// One change of an updategram sync block: the table (E), the column values of its before block
	/// (g) and of its after block (bjw), and whether the after block is marked isupsert (H). Only an
	/// after block is an INSERT (an UPSERT when marked), only a before block a DELETE of the rows it
	/// names, both an UPDATE of those rows to the after values; the values go as parameters.
	/// </summary>
	internal sealed class SyncItem
	{
		public string E = "";
		public bool H;
		public ValueList<NameValue> g = new ValueList<NameValue>();
		public ValueList<NameValue> bjw = new ValueList<NameValue>();

		public string GetQuery()
		{
			StringBuilder sql = new StringBuilder();
			string table = Quote(E);
			if (g.Count == 0)
			{
				sql.Append(H ? "UPSERT INTO " : "INSERT INTO ").Append(table).Append(" (");
				for (int i = 0; i < bjw.Count; i++) sql.Append(i > 0 ? ", " : "").Append(Quote(bjw[i].Name));
				sql.Append(") VALUES (");
				for (int i = 0; i < bjw.Count; i++) sql.Append(i > 0 ? ", " : "").Append("@a").Append(i);
				sql.Append(")");
			}
			else if (bjw.Count == 0)
			{
				sql.Append("DELETE FROM ").Append(table);
				AppendWhere(sql);
			}
			else
			{
				sql.Append("UPDATE ").Append(table).Append(" SET ");
				for (int i = 0; i < bjw.Count; i++) sql.Append(i > 0 ? ", " : "").Append(Quote(bjw[i].Name)).Append(" = @a").Append(i);
				AppendWhere(sql);
			}
			return sql.ToString();
		}

		/// <summary>The values of the statement's parameters: the after values (@a0...), then the before values (@b0...).</summary>
		public IEnumerable<NameValue> Parameters
		{
			get
			{
				List<NameValue> values = new List<NameValue>();
				for (int i = 0; i < bjw.Count; i++) values.Add(new NameValue("@a" + i, bjw[i].Value));
				for (int i = 0; i < g.Count; i++) values.Add(new NameValue("@b" + i, g[i].Value));
				return values;
			}
		}

		private void AppendWhere(StringBuilder sql)
		{
			sql.Append(" WHERE ");
			for (int i = 0; i < g.Count; i++) sql.Append(i > 0 ? " AND " : "").Append(Quote(g[i].Name)).Append(" = @b").Append(i);
		}

		private static string Quote(string name)
		{
			return "[" + (name ?? "").Replace("]", "]]") + "]";
		}
	}

	/// <summary>
	/// Reads an XML text and reports it to its writer: an element's start (WriteDetail, with the
	/// element's attributes readable through r, j and b), its text (WriteStart) and its end
	/// (WriteEntry). U and KK give the line and column of the current node.
	/// </summary>
	internal sealed class ConfigReader
	{
		private readonly IJsonNameWriter writer;
		private readonly List<KeyValuePair<string, string>> attributes = new List<KeyValuePair<string, string>>();
		private readonly Dictionary<string, string> settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private int line;
		private int column;

		public ConfigReader(IJsonNameWriter writer, object owner)
		{
			this.writer = writer;
		}

		/// <summary>The line of the current node.</summary>
		public int U { get { return line; } }

		/// <summary>The column of the current node.</summary>
		public int KK() { return column; }

		/// <summary>Resets the reader.</summary>
		public void Ke()
		{
			attributes.Clear();
			settings.Clear();
			line = column = 0;
		}

		/// <summary>Takes a name=value setting.</summary>
		public void u(string setting)
		{
			int equals = setting.IndexOf('=');
			if (equals > 0) settings[setting.Substring(0, equals).Trim()] = setting.Substring(equals + 1).Trim();
		}

		public int r() { return attributes.Count; }

		public string j(int index) { return attributes[index].Key; }

		public string b(int index) { return attributes[index].Value; }

		/// <summary>Reads the XML text through.</summary>
		public void Y(string text)
		{
			XmlReaderSettings readerSettings = new XmlReaderSettings();
			readerSettings.DtdProcessing = DtdProcessing.Prohibit;
			readerSettings.IgnoreWhitespace = false;
			using (XmlReader reader = XmlReader.Create(new StringReader(text ?? ""), readerSettings))
			{
				IXmlLineInfo info = (IXmlLineInfo)reader;
				while (reader.Read())
				{
					line = info.LineNumber;
					column = info.LinePosition;
					switch (reader.NodeType)
					{
						case XmlNodeType.Element:
							string name = reader.Name;
							bool empty = reader.IsEmptyElement;
							attributes.Clear();
							if (reader.MoveToFirstAttribute())
							{
								do attributes.Add(new KeyValuePair<string, string>(reader.Name, reader.Value)); while (reader.MoveToNextAttribute());
								reader.MoveToElement();
							}
							writer.WriteDetail(reader.NamespaceURI, name, name, empty);
							if (empty) writer.WriteEntry(reader.NamespaceURI, name, name, true);
							break;
						case XmlNodeType.EndElement:
							writer.WriteEntry(reader.NamespaceURI, reader.Name, reader.Name, false);
							break;
						case XmlNodeType.Text:
						case XmlNodeType.CDATA:
							writer.WriteStart(reader.Value);
							break;
					}
				}
			}
		}
	}

	internal static partial class StringHelper
	{
		private static readonly System.Text.RegularExpressions.Regex reference = new System.Text.RegularExpressions.Regex("&(#x[0-9a-fA-F]+|#[0-9]+|lt|gt|amp|quot|apos);");

		/// <summary>A text with its XML character and entity references replaced by their characters.</summary>
		public static string DecodeXmlEntities(string text)
		{
			if (text == null) return null;
			return reference.Replace(text, delegate (System.Text.RegularExpressions.Match m)
			{
				string name = m.Groups[1].Value;
				switch (name)
				{
					case "lt": return "<";
					case "gt": return ">";
					case "amp": return "&";
					case "quot": return "\"";
					case "apos": return "'";
				}
				int code = name.StartsWith("#x") ? Convert.ToInt32(name.Substring(2), 16) : int.Parse(name.Substring(1));
				return char.ConvertFromUtf32(code);
			});
		}
	}

	/// <summary>Makes the statement of a query text on a connection (as a command's statement is made).</summary>
	internal sealed class StatementBuilder2
	{
		public StatementExecutor Build(SharePointConnection2 connection, int commandType, string commandText)
		{
			return connection.CreateProviderInfo().GetStatement(connection, commandType, commandText);
		}
	}

	/// <summary>The queries running on the connections of the process, by id; one can be cancelled.</summary>
	internal static class CacheManager
	{
		private static readonly Dictionary<string, StatementExecutor> running = new Dictionary<string, StatementExecutor>();

		public static void Register(string queryId, StatementExecutor statement)
		{
			lock (running) running[queryId] = statement;
		}

		public static void Unregister(string queryId)
		{
			lock (running) running.Remove(queryId);
		}

		/// <summary>Stops the query of that id (its result is let go); an unknown id does nothing.</summary>
		public static void CancelQuery(string queryId, bool wait)
		{
			StatementExecutor statement;
			lock (running)
			{
				if (!running.TryGetValue(queryId, out statement)) return;
				running.Remove(queryId);
			}
			statement.Dispose();
		}
	}

	/// <summary>Names of the cache and temporary tables and of the aggregate functions.</summary>
	internal static class SqlUtilities
	{
		private static readonly string[] aggregates = { "COUNT", "SUM", "AVG", "MIN", "MAX", "COUNT_DISTINCT", "GROUP_CONCAT" };

		/// <summary>A table of the cache database ("name#cache" or in the CACHE schema).</summary>
		public static bool IsCacheTable(string name)
		{
			return name != null && name.EndsWith("#Cache", StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>A temporary table ("name#TEMP").</summary>
		public static bool IsTempTable(string name)
		{
			return name != null && name.EndsWith("#Temp", StringComparison.OrdinalIgnoreCase);
		}

		public static bool IsKnownAggragation(string functionName)
		{
			return functionName != null && Array.IndexOf(aggregates, functionName.ToUpperInvariant()) >= 0;
		}
	}

	/// <summary>
	/// The arguments of an operation: its inputs (variables) by name, the item it fills and pushes
	/// as rows of its result, the values it shares with the operations it calls (connection,
	/// query ...), and the calls of other operations. This class keeps them itself; the script
	/// runtime's BusItemCaller keeps them in its ExecutionContext (and overrides the virtual
	/// members).
	/// </summary>
	internal partial class CommandArguments
	{
		private readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		public void Set(string name, object value) { values[name] = value; }

		public object GetObject(string name)
		{
			object value;
			return values.TryGetValue(name, out value) ? value : null;
		}

		public string GetString(string name)
		{
			object value = GetObject(name);
			return value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
		}

		private BuilderState output = new BuilderState();
		private readonly ValueList<BuilderState> rows = new ValueList<BuilderState>();
		private readonly BuilderState input;
		private string message;

		public CommandArguments() : this(new BuilderState()) { }

		/// <summary>Arguments whose inputs are the item's values (several under a name by index).</summary>
		public CommandArguments(BuilderState input) { this.input = input; }

		// The names the list item listing (ListItemsActivity) calls these by.
		public string get(string name) { return this.GetVariable(name); }
		public void put(string name, string value) { this.SetProperty(name, value); }
		public int GetFieldCount(string name) { return this.GetVariableIndex(name); }
		public string GetField(string name, int index) { return this.GetVariableAt(name, index); }
		public void cloneandexpire() { this.PushResult(); }

		/// <summary>The service of that name the operations are handed (file.service: file names from paths), or the object set under it.</summary>
		public object GetService(string name)
		{
			object service = this.GetContextProperty(name);
			if (service == null && string.Equals(name, "file.service", StringComparison.OrdinalIgnoreCase)) service = new FileService();
			if (service == null && string.Equals(name, "language.service", StringComparison.OrdinalIgnoreCase)) service = new ScriptLanguageService(this);
			return service;
		}

		/// <summary>Pushes the output item as a row of the result with its message (the operations set its values first).</summary>
		public void PushResultWithMessage(string text, object details)
		{
			this.message = text;
			this.PushResult();
		}

		/// <summary>The message the operation reported last.</summary>
		public string GetMessage() { return this.message; }

		/// <summary>The rows the operation pushed.</summary>
		public ValueList<BuilderState> GetRows() { return this.rows; }

		public virtual string GetVariable(string name)
		{
			string value = this.input.GetValue(name);
			return value ?? this.GetString(name);
		}

		public virtual string GetVariableAt(string name, int index) { return this.input.GetValueAt(name, index); }

		/// <summary>How many inputs stand under the name.</summary>
		public virtual int GetVariableIndex(string name) { return this.input.GetIndex(name); }

		public virtual BuilderState GetVariables() { return this.input; }

		public virtual BuilderState GetWorkItem() { return this.output; }

		public virtual void SetProperty(string name, string value) { this.output.PutValue(name, value); }

		public virtual void PushResult()
		{
			this.rows.Add(this.output);
			this.output = new BuilderState();
		}

		/// <summary>Pushes the output item with its feed title and description.</summary>
		public virtual void PushFeed(string title, string description)
		{
			this.output.PutValue("rss:title", title);
			this.output.PutValue("rss:description", description);
			this.PushResult();
		}

		/// <summary>A new item an operation may write to.</summary>
		public virtual BuilderState CreateItem()
		{
			ArgumentWrapper item = new ArgumentWrapper(new PropertyBag());
			item.SetOutput(true);
			return item;
		}

		public virtual object GetContextProperty(string name) { return this.GetObject(name); }

		public virtual void SetContextValue(string name, object value) { this.Set(name, value); }

		/// <summary>Runs the operation on these inputs; its pushed items are rows of this result.</summary>
		public virtual void InvokeOperation(ConnectionCommandBase command) { this.Runtime().InvokeOperation(command); }

		/// <summary>Runs the operation on the input; its pushed items are rows of this result.</summary>
		public virtual void CallWithInput(ConnectionCommandBase command, BuilderState input) { this.Runtime().CallWithInput(command, this.Bag(input)); }

		/// <summary>Runs the operation on the input; its pushed items go to the callback.</summary>
		public virtual void CallWithCallback(ConnectionCommandBase command, BuilderState input, ScriptSource callback) { this.Runtime().CallWithCallback(command, this.Bag(input), callback); }

		/// <summary>Runs the event script of that name: refused, as there is no script runtime to run script text.</summary>
		public void Q(string eventName, BuilderState data, ScriptSource source, BuilderState parameters, BuilderState metadata)
		{
			throw new ClientException("The event script " + eventName + " cannot be run: there is no script runtime.");
		}

		/// <summary>These arguments as a runtime context: their inputs and values; the items pushed in it are rows of this result.</summary>
		private BusItemCaller Runtime()
		{
			PropertyBag variables = new PropertyBag();
			variables.Item.CopyFrom(this.input);
			ExecutionContext context = new ExecutionContext(variables, new RowWriter(this));
			foreach (KeyValuePair<string, object> value in this.values) context.SetValue(value.Key, value.Value);
			return new BusItemCaller(context);
		}

		private BuilderState Bag(BuilderState item)
		{
			if (item == null || item is ArgumentWrapper) return item;
			PropertyBag bag = new PropertyBag();
			bag.Item.CopyFrom(item);
			return new ArgumentWrapper(bag);
		}

		private sealed class RowWriter : IResponseHandler
		{
			private readonly CommandArguments owner;

			public RowWriter(CommandArguments owner) { this.owner = owner; }

			public void WriteItem(ExecutionContext context, PropertyBag item)
			{
				BuilderState row = new BuilderState();
				row.CopyFrom(item.Item);
				this.owner.rows.Add(row);
			}
		}
	}

	/// <summary>
	/// The owner an operation hands its result items to, through the runtime that runs it (each
	/// owner names its receiving method itself: AddItem, CollectResult, Finish ...; no caller calls
	/// one through this interface).
	/// </summary>
	internal interface ScriptSource
	{
	}

	/// <summary>
	/// An operation a connection runs (its input is a CommandArguments): an interface, as operations
	/// also derive from their own bases; each names its run method itself (Execute, Run ...).
	/// </summary>
	internal interface ConnectionCommandBase
	{
	}

	/// <summary>The events of a connection to a server (the failover connection keeps its last error).</summary>
	internal interface IConnectionEvents
	{
		void OnConnected(int statusCode, string description);
		void OnHeader(string field, int code, string value);
		void OnDataIn(byte[] data, bool endOfLine);
		void OnError(int errorCode, string description);
		void OnDisconnected(int statusCode, string description);
		void OnEnd();
		void OnServerCertificate(byte[] certificate, string subject, string issuer, string status, bool[] accept);
		void OnLog(string message);
	}
}
