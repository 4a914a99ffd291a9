/*
 * Runs insert, create, delete, drop or other statements through azl.ti().a(). EM resolves the
 * table name through ColumnInfoFactory.W and replaces t with a clone that targets that table. For
 * an insert, EM also prepares a binding context and one optional ValueFormatter per column. EB
 * dispatches by statement type, and inserts go through ExecuteInsert. ExecuteInsert fills one
 * EventQueue row from parameters or literal values and hands it to the binding context.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// StatementOperation
	/// </summary>
	internal sealed class InsertCommand2 : StatementExecutor
	{
		/// <summary>
		/// Set in EM only for inserts. If it is null, ExecuteInsert writes nothing but still
		/// reports one row.
		/// </summary>
		private BindingContext bindingContext;
		/// <summary>
		/// Indexed like the insert's column list. A null entry means the literal is stringified
		/// without parsing.
		/// </summary>
		private ValueFormatter[] formatters;
		/// <summary>
		/// ExecuteQuery
		/// </summary>
		public override IResultSet Execute()
		{
			ValidateProvider();
			Eo();
			EM();
			azo = new SQLQuery(t, 1);
			IResultSet result = null;
			return result;
		}
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			// A missing statement or table name returns before E or t is touched.
			if (t.GetStatement() == null)
			{
				return;
			}
			string tableName = t.GetStatement().GetTableName();
			if (tableName == null)
			{
				return;
			}
			tableName = ColumnInfoFactory.W(tableName);
			// Only the name changes; catalog and schema come from the current E.
			this.E = new SqlTable(this.E.GetCatalog(), this.E.GetSchema(), tableName);
			if (StringHelper.EqualsIgnoreCase("LastResultInfo", tableName))
			{
				ConnectionInfo connectionInfo = azl.u();
				if (connectionInfo.P("LastResultInfo") == false)
				{
					connectionInfo.l();
				}
			}
			// t is replaced by a clone whose statement now targets the rewritten E.
			SqlParser parser = (SqlParser)t.Clone();
			parser.GetStatement().SetTable(this.E);
			t = parser;
			if (t.GetInsert() != null)
			{
				ColumnResolver resolver = LoadColumns();
				SqlCollection<SqlColumn> columns = t.GetInsert().GetColumns();
				int count = columns.Size();
				this.formatters = new ValueFormatter[count];
				this.bindingContext = azl.ti().a().l(this.E, true);
				for (int i = 0; i < count; i++)
				{
					SqlColumn column = columns.Get(i);
					this.bindingContext.W(column);
					// Only literal string values qualify; parameter columns are converted later,
					// in ExecuteInsert.
					if (!column.IsValueParameter() && column.EvaluateValue().GetOriginalValue() is string)
					{
						if (resolver != null && resolver.e(column.GetColumnName()))
						{
							ColumnInfo columnInfo = resolver.h(column.GetColumnName());
							int dataType = columnInfo.GetDataType();
							// Only these five type codes get a formatter, built with the column's
							// scale.
							if (7 == dataType || 8 == dataType || 15 == dataType || 6 == dataType || 5 == dataType)
							{
								int scale = columnInfo.GetScale();
								this.formatters[i] = new ValueFormatter(azl.EU(), azl.Ex(), dataType, scale);
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			StatementRunner runner = azl.ti().a();
			SqlStatement statement = t.GetStatement();
			if (statement is SqlInsertStatement)
			{
				return ExecuteInsert((SqlInsertStatement)statement, bindingContext);
			}
			else
			{
				if (statement is SqlCreateTableStatement)
				{
					runner.h((SqlCreateTableStatement)statement);
					return new ResultSetOperation(0);
				}
				else
				{
					if (statement is SqlDeleteStatement)
					{
						runner.q((SqlDeleteStatement)statement);
						return new ResultSetOperation(0);
					}
					else
					{
						if (statement is SqlDropStatement)
						{
							runner.V((SqlDropStatement)statement);
							return new ResultSetOperation(0);
						}
						else
						{
							return runner.ExecuteQuery(new SQLQuery(t, H, null, null), w, Q);
						}
					}
				}
			}
		}
		private IResultSet ExecuteInsert(SqlInsertStatement statement, BindingContext context)
		{
			if (bindingContext != null)
			{
				SqlCollection<SqlColumn> columns = statement.GetColumns();
				int parameterIndex = 0;
				EventQueue row = new EventQueue(context.X());
				row.vQ(context.X());
				for (int i = 0; i < columns.Size(); i++)
				{
					SqlColumn column = columns.Get(i);
					int ordinal = context.a(column.GetColumnName());
					string value = null;
					if (column.IsValueParameter())
					{
						// Parameters are consumed in column order, counting only parameter
						// columns. With columns (a, ?, b, ?), entries 0 and 1 of w bind to the
						// second and fourth columns.
						if (parameterIndex >= w.Size())
						{
							throw new CompileException("EvdeFenStatement", ErrorFactory2.Format("Unable to bind the parameter: {0}.", new object[]{((SqlValueExpression)column.GetValueExpr()).GetParameterName()}));
						}
						QueryParameter parameter = w.Get(parameterIndex++);
						if (parameter == null)
						{
							throw new CompileException("EvdeFenStatement", ErrorFactory2.Format("Unable to bind the parameter: {0}.", new object[]{((SqlValueExpression)column.GetValueExpr()).GetParameterName()}));
						}
						// Parameter values are stringified with the SourceDatetimeStringFormat
						// setting, defaulting to SqlValue.DEFAULTDATETIMEFORMAT, and the current
						// culture.
						value = SqlValue.GetValueAsString(parameter.GetOriginalValue(), null, ConfigAccess.v.GetConfigAsString(DbOptions.SourceDatetimeStringFormat, SqlValue.DEFAULTDATETIMEFORMAT), System.Globalization.CultureInfo.CurrentCulture);
					}
					else
					{
						value = FormatColumnValue(column, i);
						// When T returns true for NULL_VALUE, a null literal is replaced by owz.J.
						if (T("NULL_VALUE") && value == null)
						{
							value = owz.J;
						}
					}
					// Each value goes to the ordinal the context returns for the column's name,
					// not to its position in the list.
					row.a(ordinal, value);
				}
				context.l(row);
			}
			// The count is 1 for every call, whether or not a row was written.
			return new ResultSetOperation(1);
		}
		private ColumnResolver LoadColumns()
		{
			ColumnResolver  resolver = null;
			try
			{
				resolver = azl.N(E.GetCatalog(), E.GetSchema(), E.GetName());
			}
			catch (System.Exception error)
			{
				// A lookup failure is passed to azl.xp with its message and 1, then yields null.
				// That means no formatters are built, instead of the insert failing.
				azl.xp(StringHelper.GetMessage(error), 1);
			}
			return resolver ;
		}
		private string FormatColumnValue(SqlColumn column, int index)
		{
			SqlValue sqlValue = column.EvaluateValue();
			object value = sqlValue.GetOriginalValue();
			string result;
			// A NULL-typed value stays null even when a formatter exists for the column.
			if (sqlValue.GetValueType() == SqlValueType.NULL)
			{
				result = null;
			}
			else if (value is string && this.formatters[index] != null)
			{
				result = this.formatters[index].FormatString((string)value);
			}
			else
			{
				result = sqlValue.GetValueAsString(null);
			}
			return result;
		}
	}
}
