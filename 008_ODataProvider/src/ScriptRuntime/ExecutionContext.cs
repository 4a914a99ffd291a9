// Stands in for the script runtime, which isn't part of this provider: the context one operation
// runs in (its inputs, the item it fills, where its pushed items go, the values it shares with
// the operations it calls). Operations are run for real; script text is never interpreted.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>Takes the items an operation pushes (the caller's callback, or the rows of the result).</summary>
	internal interface IResponseHandler
	{
		void WriteItem(ExecutionContext context, PropertyBag item);
	}

	/// <summary>The settings of the request a context runs for.</summary>
	internal sealed class RequestSettings
	{
		/// <summary>Whether pushed items lose their namespace prefixes.</summary>
		public bool NormalizeOutput;
	}

	/// <summary>
	/// The context of one operation: its inputs (variables), the work item it fills and pushes,
	/// the result item, the handler its pushes go to, and the values (connection, query,
	/// parameters) it shares with the operations it calls, which run in child contexts.
	/// </summary>
	internal sealed class ExecutionContext
	{
		private readonly ExecutionContext parent;
		private readonly PropertyBag variables;
		private readonly PropertyBag workItem;
		private readonly PropertyBag resultItem;
		private readonly IResponseHandler responseHandler;
		private readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		/// <summary>The names of the scripts (operations) running, the innermost on top.</summary>
		public Stack ScriptStack = new Stack();

		public RequestSettings Request = new RequestSettings();

		public ExecutionContext(PropertyBag variables, IResponseHandler responseHandler) : this(null, variables, null, null, responseHandler)
		{
		}

		private ExecutionContext(ExecutionContext parent, PropertyBag variables, PropertyBag workItem, PropertyBag resultItem, IResponseHandler responseHandler)
		{
			this.parent = parent;
			this.variables = variables ?? new PropertyBag();
			this.workItem = workItem ?? new PropertyBag();
			this.resultItem = resultItem ?? new PropertyBag();
			this.responseHandler = responseHandler;
			if (parent != null)
			{
				this.Request = parent.Request;
				this.ScriptStack = new Stack(new Stack(parent.ScriptStack));
			}
		}

		public PropertyBag GetVariables() { return variables; }

		public PropertyBag GetWorkItem() { return workItem; }

		public PropertyBag GetResultItem() { return resultItem; }

		public IResponseHandler GetResponseHandler() { return responseHandler; }

		/// <summary>The value set in this context, or null.</summary>
		public object GetValue(string name)
		{
			object value;
			return values.TryGetValue(name, out value) ? value : null;
		}

		/// <summary>The value set in this context or in the contexts it was called from (the connection, the query ...), or null.</summary>
		public object GetProperty(string name)
		{
			for (ExecutionContext context = this; context != null; context = context.parent)
			{
				object value = context.GetValue(name);
				if (value != null) return value;
			}
			return null;
		}

		public void SetValue(string name, object value) { values[name] = value; }

		/// <summary>
		/// Runs the operation of that name: the names the procedure map knows (spsListItems ...).
		/// Other names are the script host's registered scripts, which aren't here.
		/// </summary>
		public void Call(string operation, PropertyBag input, CallbackHandler handler, PropertyBag output, PropertyBag secondOutput)
		{
			Call(OperationExecutor.CreateOperation(operation), input, handler, output, secondOutput);
		}

		/// <summary>
		/// Runs the operation in a child context on the input: its pushed items go to the handler
		/// (a callback), or without one to this context's handler; output is the item it fills.
		/// </summary>
		public void Call(ConnectionCommandBase command, PropertyBag input, CallbackHandler handler, PropertyBag output, PropertyBag secondOutput)
		{
			ExecutionContext child = new ExecutionContext(this, input, output, secondOutput, handler ?? responseHandler);
			child.ScriptStack.Push(command.GetType().Name);
			Run(command, new BusItemCaller(child));
		}

		/// <summary>Runs the call on a worker thread; its failure is not reported to the caller.</summary>
		public void CallAsync(string operation, PropertyBag input, ScriptSource callback, PropertyBag output, PropertyBag secondOutput)
		{
			CallbackHandler handler = callback == null ? null : new CallbackHandler(callback);
			System.Threading.ThreadPool.QueueUserWorkItem(delegate { try { Call(operation, input, handler, output, secondOutput); } catch (Exception) { } });
		}

		/// <summary>The items the query's operation pushes, those that hold the filter's values.</summary>
		public EventQueue Query(QueryCommand query, PropertyBag input, PropertyBag filter, PropertyBag output)
		{
			ItemCollector collector = new ItemCollector(filter);
			ExecutionContext child = new ExecutionContext(this, input, output, null, collector);
			child.ScriptStack.Push(query.Script);
			Run(query.Command ?? OperationExecutor.CreateOperation(query.Operation), new BusItemCaller(child));
			return collector.Items;
		}

		/// <summary>Runs the SELECT on the data access of the context's connection.</summary>
		public IResultSet ExecuteQuery(SqlQueryStatement statement, QueryParameterCollection parameters, int maxRows, object options, SqlTable table)
		{
			SharePointConnection2 connection = (SharePointConnection2)GetProperty("connection");
			if (connection == null) throw new CompileException("mirorel:query", "The query needs a connection.");
			return connection.GetDataAccess().ExecuteQuery(new SQLQuery(new SqlParser(statement), (int)System.Data.CommandType.Text), parameters ?? new QueryParameterCollection(), 0);
		}

		/// <summary>
		/// Runs an operation: its public method that takes the arguments (Execute, Run, Process ...;
		/// each operation names it itself), Execute where it has several.
		/// </summary>
		internal static void Run(ConnectionCommandBase command, CommandArguments args)
		{
			MethodInfo run = null;
			foreach (MethodInfo method in command.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance))
			{
				ParameterInfo[] parameters = method.GetParameters();
				if (parameters.Length != 1 || parameters[0].ParameterType != typeof(CommandArguments) || method.ReturnType != typeof(void)) continue;
				if (run == null || method.Name == "Execute") run = method;
			}
			if (run == null) throw new CompileException("mirorel:call", "The operation " + command.GetType().Name + " has no method to run.");
			try
			{
				run.Invoke(command, new object[] { args });
			}
			catch (TargetInvocationException e)
			{
				System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
			}
		}

		private sealed class ItemCollector : IResponseHandler
		{
			private readonly PropertyBag filter;
			public readonly EventQueue Items = new EventQueue();

			public ItemCollector(PropertyBag filter) { this.filter = filter; }

			public void WriteItem(ExecutionContext context, PropertyBag item)
			{
				PropertyBag copy = CallbackHandler.Copy(item);
				if (filter != null)
				{
					foreach (string name in filter.Item.GetNames()) if (!string.Equals(filter.m(name), copy.m(name), StringComparison.OrdinalIgnoreCase)) return;
				}
				Items.Add(copy);
			}
		}
	}

	/// <summary>
	/// Hands the items an operation pushes to the caller's callback: a copy of each, its names in
	/// the operations' namespace (sps:title), to the callback's receiving method (the one public
	/// method that takes an item: AddItem, CollectResult ...; each owner names it itself).
	/// </summary>
	internal sealed class CallbackHandler : IResponseHandler
	{
		private readonly ScriptSource callback;

		public CallbackHandler(ScriptSource callback) { this.callback = callback; }

		public void WriteItem(ExecutionContext context, PropertyBag item)
		{
			if (callback == null) return;
			PropertyBag copy = new PropertyBag();
			foreach (string name in item.Item.SetNames())
			{
				string target = name.Length > 0 && name.IndexOf(':') < 0 ? SharePointConnectionBuilder.ProviderAlias + ":" + name : name;
				foreach (string value in item.Item.GetValues(name)) copy.Item.AddValue(target, value);
			}
			MethodInfo receive = Array.Find(callback.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance), m => m.ReturnType == typeof(void) && m.GetParameters().Length == 1 && m.GetParameters()[0].ParameterType == typeof(BuilderState));
			if (receive == null) throw new CompileException("mirorel:call", "The callback " + callback.GetType().Name + " takes no items.");
			// A row a reader passes as it is keeps its cells.
			ArgumentWrapper received = new ArgumentWrapper(copy);
			received.SetReadOnly(item.Item.IsReadOnly());
			received.SetRow(item.Item.GetEntries());
			received.SetColumnMap(item.Item.GetColumnMap());
			try
			{
				receive.Invoke(callback, new object[] { received });
			}
			catch (TargetInvocationException e)
			{
				System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
			}
		}

		/// <summary>A copy of the item's names and values.</summary>
		internal static PropertyBag Copy(PropertyBag item)
		{
			PropertyBag copy = new PropertyBag();
			copy.Item.CopyFrom(item.Item);
			return copy;
		}
	}

	/// <summary>A query of the items an operation (named, or given) pushes, from a script.</summary>
	internal sealed class QueryCommand
	{
		public readonly string Script;
		public readonly string Operation;
		public readonly ConnectionCommandBase Command;

		public QueryCommand(ExecutionContext context, string script, string operation)
		{
			this.Script = script;
			this.Operation = operation;
		}

		public QueryCommand(ExecutionContext context, string script, ConnectionCommandBase command)
		{
			this.Script = script;
			this.Command = command;
		}
	}

	/// <summary>A cursor over the items an operation pushes (BusItemCaller.OpenCursor makes it; no caller reads it).</summary>
	internal interface IItemCursor
	{
	}

	/// <summary>The operation (given or named) and input a cursor would run.</summary>
	internal sealed class ItemCursor : IItemCursor
	{
		public readonly BusItemCaller Caller;
		public readonly string Operation;
		public readonly ConnectionCommandBase Command;
		public readonly BuilderState Input;

		public ItemCursor(BusItemCaller caller, ConnectionCommandBase command, BuilderState input)
		{
			Caller = caller;
			Command = command;
			Input = input;
		}

		public ItemCursor(BusItemCaller caller, string operation, BuilderState input)
		{
			Caller = caller;
			Operation = operation;
			Input = input;
		}
	}

	/// <summary>The references and state of the script runtime.</summary>
	internal static class ScriptHelper
	{
		/// <summary>
		/// The value a reference names: "[item.attr]" or "item.attr" (_input the context's inputs,
		/// else the work item) or a plain name of an input. Formatters ("| def('')") are script
		/// text, which is not interpreted here.
		/// </summary>
		public static string ResolveReference(ExecutionContext context, string reference)
		{
			string name = reference.Trim();
			if (name.StartsWith("[") && name.EndsWith("]")) name = name.Substring(1, name.Length - 2).Trim();
			if (name.IndexOf('|') >= 0) throw new CompileException("mirorel:reference", "The reference " + reference + " uses script formatters, which are not run here: there is no script runtime.");
			int dot = name.IndexOf('.');
			if (dot < 0) return context.GetVariables().m(name);
			string item = name.Substring(0, dot);
			string attr = name.Substring(dot + 1);
			return string.Equals(item, "_input", StringComparison.OrdinalIgnoreCase) ? context.GetVariables().m(attr) : context.GetWorkItem().m(attr);
		}

		/// <summary>Whether the runtime is shutting down (events are no longer published): it isn't.</summary>
		public static bool V() { return false; }
	}
}
