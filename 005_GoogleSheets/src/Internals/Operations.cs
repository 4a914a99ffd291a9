using System;
using System.Collections;

namespace GoogleSheets {
	/// <summary>
	/// What an operation sees while it runs: its inputs (GetInput), the input and output items, the
	/// output rows it pushes (AddOutput sets a value of the current output row, PushOutput pushes it), named
	/// objects of the run (GetObject, SetObject), the log (Log) and the running of other operations on an item (RunWithListener
	/// with a listener for the rows, RunForRows collecting the rows, Run ignoring them, RunForRows collecting them
	/// with a listener, RunAsIterator giving its rows one at a time while it runs).
	/// </summary>
	internal interface IRequestContext {
		string GetInput(string name);
		string GetInput(string name, int index);
		int GetInputCount(string name);
		void AddOutput(string name, string value);
		void PushOutput();
		Item GetInputItem();
		Item GetOutputItem();
		Item NewItem();
		void Log(string title, object details);
		object GetObject(string name);
		void SetObject(string name, object value);
		void RunWithListener(IApiMethod operation, Item item, object listener);
		void RunWithListener(IApiMethod operation, Item item, object listener, object options);
		Item[] RunForRows(IApiMethod operation, Item item);
		void Run(IApiMethod operation, Item item);
		Item[] RunForRows(IApiMethod operation, Item item, object listener);
		RowIterator RunAsIterator(IApiMethod operation, Item item);
	}

	/// <summary>An operation: it runs in a request context.</summary>
	internal interface IApiMethod {
		void Execute(IRequestContext context);
	}

	/// <summary>An operation that takes the rows of its response one at a time.</summary>
	internal interface IRowSource {
		void ProcessRow(Item row);
	}

	/// <summary>A step of the response pipeline (ResultStep): it is set up with the context and shapes each row.</summary>
	internal interface IValueWriter {
		void OnStart(IRequestContext context);
		void Initialize(IRequestContext context);
		void OnRow(Item row);
		bool HasRows();
		bool HasHeader();
		bool HasFooter();
		void ProcessRow(Item row);
	}

	/// <summary>
	/// An operation that names itself: its implementers give GetTag or GetDescription, or neither,
	/// so it names no member.
	/// </summary>
	internal interface IDescribed {
	}

	/// <summary>An operation that writes rows to the service (insert, update, delete): a marker, like IDescribed.</summary>
	internal interface IWriter {
	}

	/// <summary>
	/// What splits or rewrites one query into several before it runs: SheetsQuerySlicer (the
	/// DbOptions.QuerySlicer, SliceQuery) and InClauseRewriter (RewriteQuery) each give their own
	/// entry point.
	/// </summary>
	internal abstract class QueryRewriterBase {
	}
}
