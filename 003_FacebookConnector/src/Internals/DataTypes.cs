using System;
using System.Data;
using System.Globalization;
using EvdeFen.Sql;
using EngineColumn = EvdeFen.Sql.ColumnInfo;

namespace FacebookConnector
{
	/// <summary>Maps between ADO.NET types and the engine's type codes and command behaviors.</summary>
	internal static class DataTypeConverter
	{
		public static int GetSQLCommandBehavior(CommandBehavior behavior)
		{
			return (int)behavior;
		}

		public static DbType GetDbType(Type type)
		{
			return type == null ? DbType.String : Data.ToDbType(type);
		}

		/// <summary>The columns of a table, from the session's data access.</summary>
		public static EngineColumn[] d(ConnectionSession session, string catalog, string schema, string table)
		{
			return session.GetColumns(catalog, schema, table);
		}

		/// <summary>The DbType a parameter value of this type takes.</summary>
		public static DbType y(Type type)
		{
			return GetDbType(type);
		}
	}

	/// <summary>Names of the engine's type codes, as operations send them (FieldType#).</summary>
	internal static class ColumnDefinitionFactory
	{
		public static string N(int dataType)
		{
			switch (dataType)
			{
				case EngineColumn.DATA_TYPE_BINARY: return "binary";
				case EngineColumn.DATA_TYPE_TINYINT: return "tinyint";
				case EngineColumn.DATA_TYPE_BOOLEAN: return "bool";
				case EngineColumn.DATA_TYPE_DATE: return "date";
				case EngineColumn.DATA_TYPE_TIMESTAMP: return "datetime";
				case EngineColumn.DATA_TYPE_DECIMAL: return "decimal";
				case EngineColumn.DATA_TYPE_DOUBLE: return "double";
				case EngineColumn.DATA_TYPE_SMALLINT: return "smallint";
				case EngineColumn.DATA_TYPE_INTEGER: return "int";
				case EngineColumn.DATA_TYPE_BIGINT: return "long";
				case EngineColumn.DATA_TYPE_FLOAT: return "float";
				case EngineColumn.DATA_TYPE_TIME: return "time";
				default: return "string";
			}
		}
	}

	/// <summary>The bits of a reader's command behavior that shape its schema table.</summary>
	internal static class ExecutionFlags
	{
		/// <summary>KeyInfo: key columns are reported.</summary>
		public static int x(int flags)
		{
			return flags & (int)CommandBehavior.KeyInfo;
		}

		/// <summary>SchemaOnly.</summary>
		public static int u(int flags)
		{
			return flags & (int)CommandBehavior.SchemaOnly;
		}
	}

	/// <summary>The reader's defaults: the table alias, the .NET type of a type code, value normalisation and the schema table.</summary>
	internal static class ProviderDefaults
	{
		public const string DefaultTableAlias = "Table";

		/// <summary>The .NET type of an engine type code.</summary>
		public static Type F(int dataType)
		{
			switch (dataType)
			{
				case EngineColumn.DATA_TYPE_BINARY: return typeof(byte[]);
				case EngineColumn.DATA_TYPE_TINYINT: return typeof(byte);
				case EngineColumn.DATA_TYPE_BOOLEAN: return typeof(bool);
				case EngineColumn.DATA_TYPE_DATE:
				case EngineColumn.DATA_TYPE_TIMESTAMP: return typeof(DateTime);
				case EngineColumn.DATA_TYPE_DECIMAL: return typeof(decimal);
				case EngineColumn.DATA_TYPE_DOUBLE: return typeof(double);
				case 9: return typeof(decimal);
				case EngineColumn.DATA_TYPE_SMALLINT: return typeof(short);
				case EngineColumn.DATA_TYPE_INTEGER: return typeof(int);
				case EngineColumn.DATA_TYPE_BIGINT: return typeof(long);
				case EngineColumn.DATA_TYPE_FLOAT: return typeof(float);
				case EngineColumn.DATA_TYPE_TIME: return typeof(TimeSpan);
				case EngineColumn.DATA_TYPE_OBJECT: return typeof(object);
				default: return typeof(string);
			}
		}

		/// <summary>A date or timestamp value as a DateTime.</summary>
		public static object b(object value)
		{
			if (value is DateTimeOffset) return ((DateTimeOffset)value).DateTime;
			if (value is Date) return ((Date)value).GetValue();
			if (value is string) return DateTime.Parse((string)value, CultureInfo.InvariantCulture);
			return value;
		}

		/// <summary>A time value as a TimeSpan.</summary>
		public static object W(object value)
		{
			if (value is DateTime) return ((DateTime)value).TimeOfDay;
			if (value is string) return TimeSpan.Parse((string)value, CultureInfo.InvariantCulture);
			return value;
		}

		/// <summary>A numeric value as a decimal.</summary>
		public static object q(object value)
		{
			if (value is BigDecimalValue) return decimal.Parse(((BigDecimalValue)value).O(), CultureInfo.InvariantCulture);
			if (value is string) return decimal.Parse((string)value, CultureInfo.InvariantCulture);
			return value;
		}

		/// <summary>The column size, precision and scale of a type code (the given precision and scale when set).</summary>
		public static int[] r(int dataType, string precision, string scale)
		{
			int size;
			switch (dataType)
			{
				case EngineColumn.DATA_TYPE_BOOLEAN: size = 1; break;
				case EngineColumn.DATA_TYPE_TINYINT: size = 3; break;
				case EngineColumn.DATA_TYPE_SMALLINT: size = 5; break;
				case EngineColumn.DATA_TYPE_INTEGER: size = 10; break;
				case EngineColumn.DATA_TYPE_BIGINT: size = 19; break;
				case EngineColumn.DATA_TYPE_FLOAT: size = 7; break;
				case EngineColumn.DATA_TYPE_DOUBLE: size = 15; break;
				case EngineColumn.DATA_TYPE_DECIMAL: size = 38; break;
				case EngineColumn.DATA_TYPE_DATE: size = 10; break;
				case EngineColumn.DATA_TYPE_TIME: size = 8; break;
				case EngineColumn.DATA_TYPE_TIMESTAMP: size = 23; break;
				default: size = 2000; break;
			}
			int p, s;
			if (!int.TryParse(precision, out p) || p == 0) p = size;
			int.TryParse(scale, out s);
			return new int[] { size, p, s };
		}

		/// <summary>The schema table of a result: one row per column, named after the source.</summary>
		public static DataTable W(EngineColumn[] columns, string sourceName, int flags)
		{
			DataTable table = new DataTable("SchemaTable");
			table.Columns.Add("ColumnName", typeof(string));
			table.Columns.Add("ColumnOrdinal", typeof(int));
			table.Columns.Add("ColumnSize", typeof(int));
			table.Columns.Add("NumericPrecision", typeof(int));
			table.Columns.Add("NumericScale", typeof(int));
			table.Columns.Add("DataType", typeof(Type));
			table.Columns.Add("DataTypeName", typeof(string));
			table.Columns.Add("AllowDBNull", typeof(bool));
			table.Columns.Add("IsReadOnly", typeof(bool));
			table.Columns.Add("IsKey", typeof(bool));
			table.Columns.Add("IsAutoIncrement", typeof(bool));
			table.Columns.Add("BaseTableName", typeof(string));
			table.Columns.Add("BaseColumnName", typeof(string));
			if (columns != null)
			{
				for (int i = 0; i < columns.Length; i++)
				{
					EngineColumn c = columns[i];
					table.Rows.Add(c.GetColumnAlias() ?? c.GetColumnName(), i, c.GetColumnSize(), c.GetPrecision(), c.GetScale(), F(c.GetDataType()), c.GetDataTypeName(), c.GetIsNullable(), c.GetIsReadonly(), c.GetIsKey(), c.GetIsAutoIncrement(), string.IsNullOrEmpty(c.GetTableName()) ? sourceName : c.GetTableName(), c.GetColumnName());
				}
			}
			return table;
		}
	}

	/// <summary>The result of a statement that changes rows: no rows, the count of rows it changed.</summary>
	internal sealed class AffectedRowsResultSet : IResultSet
	{
		private readonly int rowsAffected;

		public AffectedRowsResultSet(int rowsAffected)
		{
			this.rowsAffected = rowsAffected;
		}

		/// <summary>The result that holds the count.</summary>
		public IResultSet A()
		{
			return this;
		}

		public bool Previous() { return false; }
		public bool Next() { return false; }
		public bool Absolute(int row) { return false; }
		public void Close() { }
		public EngineColumn[] GetMetadata() { return new EngineColumn[0]; }
		public object GetValue(int colIndex) { throw new IndexOutOfRangeException(); }
		public object GetValue(int colIndex, int dataType) { throw new IndexOutOfRangeException(); }
		public int GetColumnCount() { return 0; }
		public int GetRowsAffected() { return rowsAffected; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }
	}

	/// <summary>Resolves the function a formula column calls.</summary>
	internal static class FormulaEvaluator
	{
		public static IFunction g(ConnectionSession session, SqlStatement statement, SqlFormulaColumn formula, object table, object resolver, string mode)
		{
			return session.GetFunctionResolver(statement).ResolveFunction(formula);
		}
	}

	/// <summary>Makes the formula a result column evaluates from its function.</summary>
	internal static class FormulaBuilder
	{
		public static IFormula C(IFunction function, SqlFormulaColumn formula, object data)
		{
			return new FunctionFormula(function);
		}

		private sealed class FunctionFormula : IFormula
		{
			private readonly IFunction function;

			public FunctionFormula(IFunction function)
			{
				this.function = function;
			}

			public IFunction GetFunction()
			{
				return function;
			}

			public object Evaluate(object data)
			{
				return function == null ? null : function.Evaluate(data as object[] ?? new object[] { data });
			}
		}
	}
}
