using System;
using System.Collections;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>
	/// A set of named values, each name holding one or more values (the inputs of an operation, an
	/// output row): GetValue reads the first value, hJ one by index, GetValueCount counts them, Set sets the
	/// value, mQ sets one by index, wK removes the name, wt gives them all.
	/// </summary>
	internal interface IParameterBag
	{
		string hJ(string name, int index);
		string[] iZ();
		void mQ(string name, string value, int index);
		void wK(string name);
		Hashtable wt();
		bool wn();
		void Set(string name, string value);
		string GetValue(string name);
		string Get(string name);
		int GetValueCount(string name);
		string[] GetNamesLike(string pattern);
	}

	/// <summary>A row of named values: the IParameterBag that operations fill and results hold.</summary>
	internal class ResultRow : IParameterBag
	{
		private readonly Dictionary<string, List<string>> values = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
		private readonly List<string> order = new List<string>();

		public string GetValue(string name)
		{
			return hJ(name, 0);
		}

		public string hJ(string name, int index)
		{
			List<string> list;
			return name != null && values.TryGetValue(name, out list) && index >= 0 && index < list.Count ? list[index] : null;
		}

		public int GetValueCount(string name)
		{
			List<string> list;
			return name != null && values.TryGetValue(name, out list) ? list.Count : 0;
		}

		public void Set(string name, string value)
		{
			List<string> list;
			if (!values.TryGetValue(name, out list))
			{
				list = new List<string>();
				values[name] = list;
				order.Add(name);
			}
			list.Clear();
			list.Add(value);
		}

		public void mQ(string name, string value, int index)
		{
			List<string> list;
			if (!values.TryGetValue(name, out list))
			{
				list = new List<string>();
				values[name] = list;
				order.Add(name);
			}
			while (list.Count <= index)
			{
				list.Add(null);
			}
			list[index] = value;
		}

		public void wK(string name)
		{
			if (name != null && values.Remove(name))
			{
				order.RemoveAll(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
			}
		}

		public string Get(string name) { return GetValue(name); }

		/// <summary>The names that match a pattern with * wildcards, in the order they were set.</summary>
		public string[] GetNamesLike(string pattern)
		{
			System.Text.RegularExpressions.Regex like = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace("\\*", ".*") + "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
			return order.FindAll(n => like.IsMatch(n)).ToArray();
		}

		public bool wn()
		{
			return false;
		}

		public Hashtable wt()
		{
			Hashtable table = new Hashtable(StringComparer.OrdinalIgnoreCase);
			foreach (string name in order)
			{
				table[name] = hJ(name, 0);
			}
			return table;
		}

		/// <summary>The names in the order they were first set.</summary>
		public string[] iZ()
		{
			return order.ToArray();
		}

		/// <summary>The value of a name (BS), null where it is empty and emptyAsNull is set; Br every value.</summary>
		public string BS(string name, bool emptyAsNull) { string v = GetValue(name); return emptyAsNull && v == "" ? null : v; }
		public ElementList Br(string name, bool unused) { ElementList list = new ElementList(); list.AddRange(ValuesOf(name)); return list; }
		/// <summary>Every value of another row copied in (BO); with keep, names this row holds keep their values.</summary>
		public void BO(ResultRow other, bool keep)
		{
			foreach (string name in other.iZ())
			{
				if (keep && GetValueCount(name) > 0) continue;
				wK(name);
				List<string> list = other.ValuesOf(name);
				for (int i = 0; i < list.Count; i++) mQ(name, list[i], i);
			}
		}
		/// <summary>The names (Bx): those that match a pattern with * wildcards, or all for none.</summary>
		public ElementList Bx(string pattern, bool unused) { ElementList list = new ElementList(); list.AddRange(pattern == null ? iZ() : GetNamesLike(pattern)); return list; }

		/// <summary>Every value of a name.</summary>
		internal List<string> ValuesOf(string name)
		{
			List<string> list;
			return name != null && values.TryGetValue(name, out list) ? list : new List<string>();
		}
	}

	/// <summary>A row an operation fills (the context's item); F gives its values as a result row.</summary>
	internal class IResultRowSource : ResultRow
	{
		private readonly IResultRow row;

		public IResultRowSource()
		{
			row = new IResultRow(this);
		}

		/// <summary>A row over the values of another; with copy, its values are taken into this row.</summary>
		public IResultRowSource(IResultRow row, bool copy)
		{
			this.row = row;
			if (copy)
			{
				new IResultRow(this).H(row.S());
			}
		}

		public IResultRow F()
		{
			return row;
		}
	}

	/// <summary>
	/// The values of a row by name (names without case, a name may hold several values): k reads
	/// the first, P the n-th (from 1), b counts them, hm sets one, S gives the row's bag and H adds
	/// another row's values.
	/// </summary>
	internal class IResultRow
	{
		private readonly ResultRow values;

		public IResultRow(ResultRow values)
		{
			this.values = values;
		}

		/// <summary>A row made of the values at the places a column map gives (the prefix names no row here).</summary>
		public IResultRow(string prefix, RowSourceOptions options) : this(options.ToRow())
		{
		}

		public string k(string name)
		{
			return values.GetValue(name);
		}

		public string P(string name, int position)
		{
			return values.hJ(name, position - 1);
		}

		public int b(string name)
		{
			return values.GetValueCount(name);
		}

		public void hm(string name, string value)
		{
			values.Set(name, value);
		}

		/// <summary>Removes a name.</summary>
		public void wJ(string name)
		{
			values.wK(name);
		}

		/// <summary>The names that match a pattern with * wildcards (r).</summary>
		public ObjectList r(string pattern)
		{
			ObjectList names = new ObjectList();
			names.AddRange(values.GetNamesLike(pattern));
			return names;
		}

		public ResultRow S()
		{
			return values;
		}

		/// <summary>Adds the values of another row, keeping those already set.</summary>
		public void H(ResultRow other)
		{
			foreach (string name in other.iZ())
			{
				if (values.GetValueCount(name) == 0)
				{
					List<string> list = other.ValuesOf(name);
					for (int i = 0; i < list.Count; i++)
					{
						values.mQ(name, list[i], i);
					}
				}
			}
		}
	}

	/// <summary>
	/// What an operation runs in: its inputs (GetInput, iZ, ew, iK), the item it fills (iX, SetOutput, iL), the
	/// rows it pushes (iU), the objects the caller shares by name (GetItem), and the runner of other
	/// operations (eD pushes their rows here, RunOperation returns them, wo runs one on this context).
	/// </summary>
	internal interface IRequestContext
	{
		int iZ(string name);
		string ew(string name, int index);
		IParameterBag iK();
		IParameterBag iX();
		IParameterBag iL();
		void iU();
		void wo(IRequestHandler handler);
		string GetInput(string name);
		string GetString(string name);
		object GetItem(string name);
		void SetOutput(string name, string value);
		void AddMessage(string title, string message);
		void eD(IRequestHandler handler, IParameterBag inputs);
		IParameterBag[] RunOperation(IRequestHandler handler, IParameterBag inputs);
	}

	/// <summary>Runs operations with inputs: eD pushes their rows to the caller, RunOperation returns them.</summary>
	internal interface CommandRunner
	{
		void eD(IRequestHandler handler, IParameterBag inputs);
		void Z(IRequestHandler handler, IParameterBag inputs, IResponseSink sink, IParameterBag item);
		IParameterBag[] RunOperation(IRequestHandler handler, IParameterBag inputs);
	}

	/// <summary>An operation: Execute runs it on a context, GetDescription tells its inputs and outputs.</summary>
	internal interface IRequestHandler
	{
		void Execute(IRequestContext context);
		string GetDescription();
	}

	/// <summary>Takes the rows an operation's request returns.</summary>
	internal interface IResponseSink
	{
		void CollectResult(IParameterBag row);
	}

	/// <summary>
	/// The context an operation runs in. Rows it pushes go to the sink given (the caller's rows),
	/// or are kept when none is.
	/// </summary>
	internal class RequestContext : IRequestContext, CommandRunner
	{
		private readonly IParameterBag inputs;
		private readonly IDictionary<string, object> objects;
		private readonly List<IParameterBag> rows = new List<IParameterBag>();
		private readonly RequestContext sink;
		private ResultRow item = new IResultRowSource();
		private readonly IResponseSink responseSink;

		public RequestContext(IParameterBag inputs, IDictionary<string, object> objects) : this(inputs, objects, null)
		{
		}

		private RequestContext(IParameterBag inputs, IDictionary<string, object> objects, RequestContext sink, IResponseSink responseSink) : this(inputs, objects, sink)
		{
			this.responseSink = responseSink;
		}

		private RequestContext(IParameterBag inputs, IDictionary<string, object> objects, RequestContext sink)
		{
			this.inputs = inputs ?? new ResultRow();
			this.objects = objects ?? new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
			this.sink = sink;
		}

		/// <summary>The rows pushed to this context.</summary>
		public List<IParameterBag> Rows()
		{
			return rows;
		}

		public void SetObject(string name, object value)
		{
			objects[name] = value;
		}

		public string GetInput(string name) { return inputs.GetValue(name); }
		public int iZ(string name) { return inputs.GetValueCount(name); }
		public string ew(string name, int index) { return inputs.hJ(name, index); }
		public IParameterBag iK() { return inputs; }
		public IParameterBag iX() { return item; }
		public void SetOutput(string name, string value) { item.Set(name, value); }
		public IParameterBag iL() { return item; }

		/// <summary>Pushes the item as a row and starts a new one.</summary>
		public void iU()
		{
			if (responseSink != null)
			{
				responseSink.CollectResult(item);
			}
			else if (sink != null)
			{
				sink.Push(item);
			}
			else
			{
				rows.Add(item);
			}
			item = new IResultRowSource();
		}

		private void Push(IParameterBag row)
		{
			if (sink != null)
			{
				sink.Push(row);
			}
			else
			{
				rows.Add(row);
			}
		}

		public string GetString(string name) { return GetInput(name); }

		/// <summary>The messages of the run, as title and text: written to the log.</summary>
		public void AddMessage(string title, string message)
		{
			ConnectionSession connection = GetItem("connection") as ConnectionSession;
			if (connection != null)
			{
				connection.LogMessage(title + ": " + message, 1);
			}
		}

		public object GetItem(string name)
		{
			object value;
			return name != null && objects.TryGetValue(name, out value) ? value : null;
		}

		public void wo(IRequestHandler handler)
		{
			handler.Execute(this);
		}

		public void eD(IRequestHandler handler, IParameterBag inputs)
		{
			handler.Execute(new RequestContext(inputs, objects, this));
		}

		/// <summary>Runs an operation and hands each row it pushes to the sink.</summary>
		public void Z(IRequestHandler handler, IParameterBag inputs, IResponseSink sink, IParameterBag item)
		{
			handler.Execute(new RequestContext(inputs, objects, null, sink));
		}

		public IParameterBag[] RunOperation(IRequestHandler handler, IParameterBag inputs)
		{
			RequestContext child = new RequestContext(inputs, objects, null);
			handler.Execute(child);
			return child.rows.ToArray();
		}
	}
}
