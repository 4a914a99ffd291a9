/*
 * Row source that runs a table's query through the data access and feeds the resulting rows into
 * evaluation. B picks the statement: for a nested join, the bind context compiles one unless the
 * name marks the join for pushing; otherwise the table's own query is used. Select, union and Cbo
 * statements go through ExecuteStatement, and anything else through ExecutePushedQuery. A Cbo
 * holding several statements runs as a SlicedResultSet, which merges the rows and drops rows whose
 * key columns repeat. Rows can be read only after If, It or Ik have positioned the result.
 */
using System;
using System.Collections.Generic;
using System.Data;

using EvdeFen.Sql;

namespace ODataProvider
{
	internal class PushedQuerySource : Ckv<EvdeFen.Sql.IResultSet>
	{
		private EvdeFen.Sql.IDataAccess dataAccess;
		private ExecutionContext context;
		/// <summary>
		/// Left-semi joins run through the context's Hw() access instead of dataAccess, and the
		/// flag is also passed to bindContext.y.
		/// </summary>
		private bool isLeftSemi;
		/// <summary>
		/// Set by If, It or Ik. Ex reads rows only while it holds, and clears it at the end of the
		/// rows.
		/// </summary>
		private bool isPositioned = false;
		internal PushedQuerySource(EvdeFen.Sql.IDataAccess dataAccess, ExecutionContext context, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.JoinType joinType) : base(table, joinType) {
			this.dataAccess = dataAccess;
			this.context = context;
			this.isLeftSemi = joinType == EvdeFen.Sql.JoinType.LEFT_SEMI;
		}
		protected override EvdeFen.Sql.ColumnInfo[] Ew(EvdeFen.Sql.IResultSet resultSet, BindContext bindContext) {
			EvdeFen.Sql.ColumnInfo[] @metadata = resultSet.GetMetadata();
			return @metadata;
		}
		/// <summary>
		/// A null result set is skipped.
		/// </summary>
		protected override void In(EvdeFen.Sql.IResultSet resultSet) {
			bool flag = resultSet == null;
			if (!flag) {
				resultSet.Close();
			}
		}
		/// <summary>
		/// Every outcome, success or exception, is handed to WrappedDataAccess.a together with the
		/// result set, which is null when execution threw.
		/// </summary>
		protected override EvdeFen.Sql.IResultSet B(BindContext bindContext, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.ColumnInfo[] columns, int maxRows)
		{
			// Trace text is built only when WrappedDataAccess.bpa is set; otherwise W receives an
			// empty string.
			string text = WrappedDataAccess.bpa ? ("Executing query pushed into " + this.dataAccess) : "";
			// Becomes the pushJoin argument of ExecutePushedQuery.
			bool flag = false;
			EvdeFen.Sql.SqlQueryStatement sqlQueryStatement = null;
			bool flag2 = table.GetNestedJoin() != null;
			if (flag2)
			{
				string name = table.GetName();
				// A name for which AliasHelper.a holds, or one without the fixed prefix, is
				// compiled here with pushJoin true. A prefixed name leaves the statement null and
				// sets the flag instead.
				flag2 = (AliasHelper.a(name) || !name.StartsWith("mj123456790"));
				if (flag2)
				{
					sqlQueryStatement = bindContext.y(this.isLeftSemi, table, true, this.context.Iz());
				}
				else
				{
					flag = true;
				}
				flag2 = WrappedDataAccess.bpa;
				if (flag2)
				{
					text = (flag ? "*** Pushing join ***" : "*** Executing nested join ***");
				}
			}
			else
			{
				// Without a nested join the table's own query is used. It may be null, which leads
				// to ExecutePushedQuery.
				sqlQueryStatement = table.GetQuery();
				flag2 = (sqlQueryStatement != null && WrappedDataAccess.bpa);
				if (flag2)
				{
					text = "*** Executing sub-query ***";
				}
			}
			EvdeFen.Sql.IResultSet resultSet = null;
			Exception ex = null;
			EvdeFen.Sql.IResultSet result;
			try
			{
				WrappedDataAccess.W(text);
				// Only SqlSelectStatement, SqlSelectUnionStatement and Cbo statements run
				// directly. A null or other statement falls back to building a pushed query from
				// the table.
				resultSet = ((sqlQueryStatement != null && (sqlQueryStatement is EvdeFen.Sql.SqlSelectStatement || sqlQueryStatement is EvdeFen.Sql.SqlSelectUnionStatement || sqlQueryStatement is Cbo)) ? this.ExecuteStatement(sqlQueryStatement, maxRows, bindContext) : this.ExecutePushedQuery(table, bindContext, maxRows, flag));
				result = resultSet;
			}
			catch (Exception ex2)
			{
				// Recorded so the finally block can report the failure before it propagates.
				ex = ex2;
				throw ex2;
			}
			finally
			{
				WrappedDataAccess.a(ex, resultSet);
			}
			return result;
		}
		/// <summary>
		/// Builds the pushed statement from the bind context. It returns an empty result when
		/// II(table) holds and runs a Cbo through ExecuteStatement; otherwise it parses the
		/// statement into a SQLQuery for the data access.
		/// </summary>
		private EvdeFen.Sql.IResultSet ExecutePushedQuery(EvdeFen.Sql.SqlTable table, BindContext bindContext, int maxRows, bool pushJoin) {
			EvdeFen.Sql.IDataConnection connection = this.context.Iz();
			// The statement is built even when II later suppresses execution, so the trace line
			// shows it in both cases.
			EvdeFen.Sql.SqlQueryStatement sqlQueryStatement = bindContext.y(this.isLeftSemi, table, pushJoin, connection);
			bool flag = WrappedDataAccess.bpa && !(sqlQueryStatement is Cbo);
			if (flag) {
				Console.Out.WriteLine("*** Pushed query *** " + sqlQueryStatement);
			}
			EvdeFen.Sql.IResultSet result;
			flag = bindContext.II(table);
			if (flag) {
				// Only the column list is fetched, so the caller still gets the table's metadata,
				// with no rows.
				EvdeFen.Sql.ColumnInfo[] columns = this.dataAccess.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
				flag = WrappedDataAccess.bpa;
				if (flag) {
					Console.Out.WriteLine("*** Pushed query suppressed because empty resultset is expected. Metadata request only *** ");
				}
				result = this.CreateEmptyResult(EvdeFen.Sql.InfoUtilities.ConvertToMetaInfos(columns));
			}
			else {
				flag = (sqlQueryStatement is Cbo);
				if (flag) {
					result = this.ExecuteStatement(sqlQueryStatement, maxRows, bindContext);
				}
				else {
					EvdeFen.Sql.SQLQuery query = new EvdeFen.Sql.SQLQuery(new SqlParser((SqlStatement) sqlQueryStatement), 1, null, null);

					EvdeFen.Sql.IDataAccess access = isLeftSemi ? this.context.Hw() : this.dataAccess;
					EvdeFen.Sql.QueryParameterCollection queryParams = bindContext.IE(table);
					// The original query text goes to context.Ip before the query runs.
					context.Ip(query.GetQuery().GetOriginal());
					result = access.ExecuteQuery(query, queryParams, maxRows);
				}
			}
			return result;
		}
		private EvdeFen.Sql.IResultSet CreateEmptyResult(EvdeFen.Sql.ColumnInfo[] columns) {
			EvdeFen.Sql.IResultSet result = new PushedQuerySource.EmptyResultSet(columns);
			return result;
		}
		/// <summary>
		/// Opening the first slice here runs that slice's statements immediately.
		/// </summary>
		private EvdeFen.Sql.IResultSet CreateSlicedResult(Cbo statement, EvdeFen.Sql.QueryParameterCollection queryParams, int maxRows, BindContext bindContext) {
			SlicedResultSet slicedResult = new SlicedResultSet(statement.G(), this.dataAccess, this.context, queryParams, maxRows, bindContext);
			slicedResult.OpenFirstSlice();
			EvdeFen.Sql.IResultSet result = slicedResult;
			return result;
		}
		/// <summary>
		/// Copies each statement parameter's name, type and value into a new collection, then runs
		/// the statement through context.H with maxRows. A Cbo is unwrapped or sliced first.
		/// </summary>
		protected EvdeFen.Sql.IResultSet ExecuteStatement(EvdeFen.Sql.SqlQueryStatement sqlQueryStatement, int maxRows, BindContext bindContext) {
			EvdeFen.Sql.QueryParameterCollection queryParams = new EvdeFen.Sql.QueryParameterCollection();
			foreach (EvdeFen.Sql.SqlValueExpression parameter in sqlQueryStatement.GetParameterList())
			{
				EvdeFen.Sql.QueryParameter queryParameter = new EvdeFen.Sql.QueryParameter(parameter.GetParameterName(), parameter.GetParameterDataType(), parameter.GetParameterValue());
				queryParams.Add(queryParameter);
			}
			bool flag = (sqlQueryStatement is Cbo);
			EvdeFen.Sql.IResultSet result;
			if (flag)
			{
				Cbo statement = (Cbo)sqlQueryStatement;
				// A Cbo whose statement list's G() is above 1 runs as a SlicedResultSet that
				// shares the collected parameters. Otherwise the list's Cy(0) statement replaces
				// the Cbo and runs alone.
				flag = (statement.G().G() > 1);
				if (flag)
				{
					result = this.CreateSlicedResult(statement, queryParams, maxRows, bindContext);
					return result;
				}
				sqlQueryStatement = statement.G().Cy(0);
			}
			result = this.context.H(sqlQueryStatement, queryParams, maxRows, bindContext.If(), null);
			return result;
		}
		/// <summary>
		/// Moves to ResultSetReader.StartIndex and marks the source positioned, so that Ex will
		/// read.
		/// </summary>
		protected override void If(EvdeFen.Sql.IResultSet resultSet) {
			resultSet.Absolute(ResultSetReader.StartIndex);
			this.isPositioned = true;
		}
		/// <summary>
		/// Copies every column of the next row into row as EvaluatedResult values typed from the
		/// metadata, and returns that same row. At the end, or before positioning, it returns null
		/// and clears isPositioned, so later calls also return null until the result is
		/// repositioned.
		/// </summary>
		protected override EvalContext Ex(EvdeFen.Sql.IResultSet resultSet, EvalContext row) {
			bool flag = resultSet != null && this.isPositioned && resultSet.Next();
			EvalContext result;
			if (flag) {
				EvdeFen.Sql.ColumnInfo[] array = resultSet.GetMetadata();
				int num = 0;
				while (num < array.Length) {
					row.CR(new EvaluatedResult(resultSet.GetValue(num), array[num].GetDataType()));
					num++;
				}
				result = row;
			}
			else {
				this.isPositioned = false;
				result = null;
			}
			return result;
		}
		protected override int It(EvdeFen.Sql.IResultSet resultSet) {
			int result;
			// The cast requires a paged result. Index -1 places the cursor before the page's first
			// row; the page's row count is returned, or -1 when positioning fails.
			bool flag = ((EvdeFen.Sql.IPageResult) resultSet).SetIndexWithinPage(-1);
			if (flag) {
				this.isPositioned = true;
				result = ((EvdeFen.Sql.IPageResult) resultSet).GetRowsInPage();
			}
			else {
				result = -1;
			}
			return result;
		}
		protected override int Ik(EvdeFen.Sql.IResultSet resultSet) {
			int result;
			// The index is reset only after NextPage succeeds; -1 signals that there is no further
			// page.
			bool flag = ((EvdeFen.Sql.IPageResult) resultSet).NextPage() && ((EvdeFen.Sql.IPageResult) resultSet).SetIndexWithinPage(-1);
			if (flag) {
				this.isPositioned = true;
				result = ((EvdeFen.Sql.IPageResult) resultSet).GetRowsInPage();
			}
			else {
				result = -1;
			}
			return result;
		}
		protected override void EU(EvdeFen.Sql.IResultSet resultSet, EvdeFen.Sql.INextPageWatcher watcher) {
			resultSet.AddNextPageWatcher(watcher);
		}
		/// <summary>
		/// Metadata-only result: it carries the given columns, every move returns false and every
		/// value is null.
		/// </summary>
		private sealed class EmptyResultSet : EvdeFen.Sql.IResultSet
		{
			private EvdeFen.Sql.ColumnInfo[] columns;
			public EmptyResultSet(EvdeFen.Sql.ColumnInfo[] columns)
			{
				this.columns = columns;
			}
			public bool Previous()
			{
				bool result = false;
				return result;
			}
			public bool Next()
			{
				bool result = false;
				return result;
			}
			public bool Absolute(int r)
			{
				bool result = false;
				return result;
			}
			public void Close()
			{
			}
			public EvdeFen.Sql.ColumnInfo[] GetMetadata()
			{
				EvdeFen.Sql.ColumnInfo[] result = this.columns;
				return result;
			}
			public object GetValue(int c)
			{
				object result = null;
				return result;
			}
			public object GetValue(int r, int c)
			{
				object result = null;
				return result;
			}
			public int GetColumnCount()
			{
				int result = this.columns.Length;
				return result;
			}
			public int GetRowsAffected()
			{
				int result = 0;
				return result;
			}
			public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher)
			{
			}
		}
	}
	/// <summary>
	/// Wrapper around slicing resultsets resulting from a pushed queries
	/// </summary>
	internal sealed class SlicedResultSet : EvdeFen.Sql.IResultSet
	{
		/// <summary>
		/// Most statements one Slice takes; -1 removes the limit.
		/// </summary>
		public static int MaxStatementsPerSlice = 10;
		/// <summary>
		/// When true, slices run statements through context.H instead of their own data access, and
		/// no per-slice trace line is printed.
		/// </summary>
		public static bool ExecuteThroughContext = false;
		/// <summary>
		/// Fills slices in order and starts a new one when TryAdd refuses; with the default limit
		/// of 10, 23 statements give slices of 10, 10 and 3. No statement runs until a slice is
		/// opened.
		/// </summary>
		public SlicedResultSet(ValueList<EvdeFen.Sql.SqlQueryStatement> queries, EvdeFen.Sql.IDataAccess dataAccess, ExecutionContext context, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows, BindContext bindContext)
		{
			this.firstSlice = new SlicedResultSet.Slice(dataAccess, context, parameters, maxRows, bindContext);
			SlicedResultSet.Slice slice = this.firstSlice;
			using (ColumnEnumerator<EvdeFen.Sql.SqlQueryStatement> enumerator = queries.b())
			{
				while (enumerator.MoveNext())
				{
					EvdeFen.Sql.SqlQueryStatement sqlQueryStatement = enumerator.Current;
					bool flag = slice.TryAdd(sqlQueryStatement);
					if (!flag)
					{
						slice = slice.SetNext(new SlicedResultSet.Slice(dataAccess, context, parameters, maxRows, bindContext));
						slice.TryAdd(sqlQueryStatement);
					}
				}
			}
		}
		/// <summary>
		/// The key values already returned, shared by all slices so a row already
		/// returned by an earlier slice is skipped.
		/// </summary>
		private HashSet<string> seenKeys = new HashSet<string>();
		/// <summary>
		/// Head of the slice chain; Close, AddNextPageWatcher and the metadata lookup walk it from
		/// here.
		/// </summary>
		private Slice firstSlice;
		/// <summary>
		/// Slice being read; null once Next has gone past the last slice.
		/// </summary>
		private Slice currentSlice;
		/// <summary>
		/// Cached from the first slice; GetColumnCount reports 0 until it is set.
		/// </summary>
		private EvdeFen.Sql.ColumnInfo[] metadata;
		/// <summary>
		/// Rows only move forward, so stepping back always fails.
		/// </summary>
		public bool Previous()
		{
			bool result = false;
			return result;
		}
		/// <summary>
		/// Advances within the current slice, otherwise opens the next slice. Because Open always
		/// succeeds, the loop passes over empty slices until it finds a row or the chain ends.
		/// </summary>
		public bool Next()
		{
			bool result;
			while (this.currentSlice != null)
			{
				bool flag = this.currentSlice.MoveNext();
				if (flag)
				{
					result = true;
					return result;
				}
				flag = this.OpenNextSlice();
				if (!flag)
				{
					result = false;
					return result;
				}
			}
			result = false;
			return result;
		}
		/// <summary>
		/// Only -1, a restart from the top, is supported; any other row number returns false. Past
		/// the first slice, Close empties all rows and seen keys first, so every slice is queried
		/// again. On the first slice, its loaded rows are reused.
		/// </summary>
		public bool Absolute(int r)
		{
			if (r == -1 && this.currentSlice != this.firstSlice)
			{
				this.Close();
			}
			bool result = (r == -1) ? this.OpenFirstSlice() : false;
			return result;
		}
		/// <summary>
		/// Drops the seen keys and each slice's rows but keeps the chain, so a later OpenFirstSlice
		/// reloads from the statements.
		/// </summary>
		public void Close()
		{
			this.seenKeys.Clear();
			SlicedResultSet.Slice slice = this.firstSlice;
			while (slice != null)
			{
				slice.Release();
				slice = slice.GetNext();
			}
		}
		public EvdeFen.Sql.ColumnInfo[] GetMetadata()
		{
			EvdeFen.Sql.ColumnInfo[] result;
			if (this.metadata != null) {
				result = this.metadata;
			} else {
				this.metadata = this.firstSlice.GetMetadata();
				result = this.metadata;
			}
			return result;
		}
		public object GetValue(int c)
		{
			object result = this.currentSlice.GetValue(c);
			return result;
		}
		/// <summary>
		/// r is not used; the value comes from the current row.
		/// </summary>
		public object GetValue(int r, int c)
		{
			object result = this.currentSlice.GetValue(r, c);
			return result;
		}
		public int GetColumnCount()
		{
			int result = (this.metadata == null) ? 0 : this.metadata.Length;
			return result;
		}
		public int GetRowsAffected()
		{
			int num = 0;
			SlicedResultSet.Slice slice = this.firstSlice;
			while (slice != null)
			{
				num = slice.GetRowCount();
				slice = slice.GetNext();
			}
			int result = num;
			return result;
		}
		/// <summary>
		/// Each slice accepts the watcher and ignores it.
		/// </summary>
		public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher)
		{
			SlicedResultSet.Slice slice = this.firstSlice;
			while (slice != null)
			{
				slice.AddNextPageWatcher(watcher);
				slice = slice.GetNext();
			}
		}
		/// <summary>
		/// Loads the first slice with the shared seenKeys and caches its metadata; returns false
		/// only when there is no first slice.
		/// </summary>
		public bool OpenFirstSlice()
		{
			this.currentSlice = this.firstSlice;
			bool result;
			if (this.currentSlice != null && this.currentSlice.Open(this.seenKeys)) {
				this.GetMetadata();
				result = true;
			} else {
				result = false;
			}
			return result;
		}
		/// <summary>
		/// The slice being left has its rows cleared, but its keys stay in seenKeys, so later
		/// slices still skip rows already returned.
		/// </summary>
		public bool OpenNextSlice()
		{
			if (this.currentSlice != null) {
				this.currentSlice.Clear();
			}
			this.currentSlice = this.currentSlice.NextSlice();
			bool result = this.currentSlice != null && this.currentSlice.Open(this.seenKeys);
			return result;
		}
		/// <summary>
		/// One group of statements whose merged, de-duplicated rows are loaded on Open and read by
		/// position.
		/// </summary>
		private sealed class Slice
		{
			/// <summary>
			/// -1 sits before the first row; Open resets it and MoveNext advances it.
			/// </summary>
			private int position = -1;
			private ExecutionContext context;
			private EvdeFen.Sql.IDataAccess dataAccess;
			private EvdeFen.Sql.QueryParameterCollection parameters;
			private int maxRows;
			private BindContext bindContext;
			private ValueList<EvdeFen.Sql.SqlQueryStatement> statements = new ValueList<EvdeFen.Sql.SqlQueryStatement>();
			private ValueList<object[]> rows = new ValueList<object[]>();
			/// <summary>
			/// Set when a load produced no rows, so an empty slice is not queried again.
			/// </summary>
			private bool exhausted = false;
			private EvdeFen.Sql.ColumnInfo[] columns;
			private SlicedResultSet.Slice next;
			public Slice(EvdeFen.Sql.IDataAccess dataAccess, ExecutionContext context, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows, BindContext bindContext)
			{
				this.context = context;
				this.dataAccess = dataAccess;
				this.parameters = parameters;
				this.maxRows = maxRows;
				this.bindContext = bindContext;
				this.next = null;
			}
			/// <summary>
			/// Runs the statements only when the slice holds no rows and is not exhausted, reading
			/// each result fully and closing it.
			/// </summary>
			private void Load(HashSet<string> seenKeys)
			{
				bool flag = this.rows.G() <= 0 && !this.exhausted;
				if (flag)
				{
					int num = 0;
					using (ColumnEnumerator<EvdeFen.Sql.SqlQueryStatement> enumerator = this.statements.b())
					{
						while (enumerator.MoveNext())
						{
							EvdeFen.Sql.SqlQueryStatement current = enumerator.Current;
							// num counts only statements run through ExecuteSlice, and numbers
							// their trace lines.
							EvdeFen.Sql.IResultSet resultSet = SlicedResultSet.ExecuteThroughContext ? this.context.H(current, this.parameters, this.maxRows, this.bindContext.If(), null) : this.ExecuteSlice(current, num++);
							try
							{
								// Column metadata comes from the first result set; later result
								// sets are read with its column count and key flags.
								flag = (this.columns == null);
								if (flag)
								{
									this.columns = resultSet.GetMetadata();
									flag = WrappedDataAccess.bpa;
									if (flag)
									{
										// Trace only: the key column names joined by |, for
										// example Id|Code.
										CamlStringBuilder keyNames = new CamlStringBuilder();
										for (int i = 0; i < this.columns.Length; i++)
										{
											flag = this.columns[i].GetIsKey();
											if (flag)
											{
												flag = (keyNames.X() > 0);
												if (flag)
												{
													keyNames.vQ("|");
												}
												keyNames.vQ(this.columns[i].GetColumnName());
											}
										}
										flag = (keyNames.X() > 0);
										if (flag)
										{
											Console.Out.WriteLine("*** Sliced resultset will be combined by key: " + keyNames + " ***");
										}
										else
										{
											Console.Out.WriteLine("*** Sliced resultset will be combined without known key ***");
										}
									}
								}
								while (resultSet.Next())
								{
									object[] array = new object[this.columns.Length];
									// Starting at 1, each key value folds in as 31*num2 plus its
									// hash. With no key column, num2 stays 1 and every row is
									// kept.
									int num2 = 1;
									string key = "";
									for (int j = 0; j < this.columns.Length; j++)
									{
										object value = resultSet.GetValue(j);
										array[j] = value;
										flag = this.columns[j].GetIsKey();
										if (flag)
										{
											num2 = 31 * num2 + ((value == null) ? 0 : value.GetHashCode());
											// Length-prefixed text keeps values apart: keys
											// "a","bc" give 1:a2:bc, while "ab","c" give 2:ab1:c;
											// a null adds -.
											key += (value == null) ? "-" : value.ToString().Length + ":" + value;
										}
									}
									flag = (num2 == 1);
									if (flag)
									{
										this.rows.Add(array);
									}
									else
									{
										// Rows whose key values are the same count as repeats.
										flag = !seenKeys.Contains(key);
										if (flag)
										{
											this.rows.Add(array);
											seenKeys.Add(key);
										}
									}
								}
							}
							finally
							{
								resultSet.Close();
							}
						}
					}
					// A slice whose rows were all duplicates also counts as exhausted.
					this.exhausted = (this.rows.G() == 0);
				}
			}
			private EvdeFen.Sql.IResultSet ExecuteSlice(EvdeFen.Sql.SqlQueryStatement sqlQueryStatement, int num)
			{
				bool flag = WrappedDataAccess.bpa;
				if (flag)
				{
					Console.Out.WriteLine(string.Concat(new object[]
						{
							"*** Pushed query slice (",
							num,
							") *** ",
							sqlQueryStatement
						}));
				}
				EvdeFen.Sql.IResultSet result;
				result = dataAccess.ExecuteQuery(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement) sqlQueryStatement), 1, null, null), parameters, maxRows);
				return result;
			}
			public void Clear()
			{
				this.rows.Clear();
			}
			public Slice SetNext(Slice slice)
			{
				this.next = slice;
				Slice result = this.next;
				return result;
			}
			public Slice GetNext()
			{
				Slice result = this.next;
				return result;
			}
			/// <summary>
			/// Refuses once the slice holds MaxStatementsPerSlice statements, so the caller starts
			/// a new slice.
			/// </summary>
			public bool TryAdd(EvdeFen.Sql.SqlQueryStatement statement)
			{
				bool flag = SlicedResultSet.MaxStatementsPerSlice != -1 && this.statements.G() >= SlicedResultSet.MaxStatementsPerSlice;
				bool result;
				if (flag)
				{
					result = false;
				}
				else
				{
					this.statements.Add(statement);
					result = true;
				}
				return result;
			}
			/// <summary>
			/// Always returns true, even when no rows were loaded.
			/// </summary>
			public bool Open(HashSet<string> seenKeys)
			{
				this.Load(seenKeys);
				this.position = -1;
				bool result = true;
				return result;
			}
			/// <summary>
			/// Moves forward only while a next row exists, so at the end position stays on the last
			/// row.
			/// </summary>
			public bool MoveNext()
			{
				int num = this.position + 1;
				bool result;
				if (num >= this.rows.G())
				{
					result = false;
				}
				else
				{
					this.position++;
					result = true;
				}
				return result;
			}
			public void Release()
			{
				this.Clear();
			}
			public EvdeFen.Sql.ColumnInfo[] GetMetadata()
			{
				EvdeFen.Sql.ColumnInfo[] result = this.columns;
				return result;
			}
			public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher)
			{
			}
			/// <summary>
			/// A position past the end yields null.
			/// </summary>
			public object GetValue(int c)
			{
				object result;
				if (this.position >= this.rows.G())
				{
					result = null;
				}
				else {
					result = this.rows.Cy(this.position)[c];
				}
				return result;
			}
			public object GetValue(int r, int c)
			{
				object result = this.GetValue(c);
				return result;
			}
			public int GetRowCount()
			{
				int num = this.rows.G();
				return num;
			}
			public Slice NextSlice()
			{
				Slice result = this.next;
				return result;
			}
		}
	}
}
