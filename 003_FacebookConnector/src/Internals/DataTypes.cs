using System;
using System.Data;
using System.Globalization;
using EvdeFen.Sql;
using EngineColumn = EvdeFen.Sql.ColumnInfo;

namespace FacebookConnector
{
	/// <summary>Maps between ADO.NET types and the engine's type codes and command behaviors.</summary>
	internal static partial class DataTypeConverter
	{
		/// <summary>Copies the connection's HTTP settings (proxy, timeout, server certificate) into a request's inputs.</summary>
		public static void CopyConnectionProperties(IParameterBag parameters, IDataConnection connection)
		{
			string[,] names = { { "proxyserver", "proxy_server" }, { "proxyport", "proxy_port" }, { "proxyuser", "proxy_user" }, { "proxypassword", "proxy_password" }, { "timeout", "timeout" }, { "sslservercert", "sslcert" }, { "aggregateformat", "AggregateFormat" }, { "supportenhancedsql", "SupportEnhancedSQL" } };
			for (int i = 0; i < names.GetLength(0); i++)
			{
				string value = connection.GetConnectionProperty(names[i, 0]);
				if (!Strings.IsNullOrEmpty(value))
				{
					parameters.Set(names[i, 1], value);
				}
			}
		}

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

		/// <summary>The query as the data source takes it (A): no translation here.</summary>
		public static SQLQuery A(SQLQuery query, ColumnMetadata columns)
		{
			return query;
		}

		/// <summary>Whether the table's columns change with each query (y): none do here.</summary>
		public static bool y(ConnectionSession session, SQLQuery query)
		{
			return false;
		}

		/// <summary>Whether the result's columns are those the response gives (F): not for these tables.</summary>
		public static bool F(SQLQuery query, ConnectionSession session)
		{
			return false;
		}

		/// <summary>Whether the statement is a batch of several (Vh).</summary>
		public static bool Vh(SqlStatement statement)
		{
			return false;
		}

		/// <summary>Parameter values stay as given; dates are written by the operations (k).</summary>
		public static void k(SqlParser parser, QueryParameterCollection parameters, string datetimeFormat)
		{
		}

		/// <summary>Whether an InitiateOAuth value means on (W).</summary>
		public static bool W(string value)
		{
			return Strings.xj(value, false) || Strings.xv(value, "ON");
		}

		/// <summary>The values the criteria compare the column with by equality (y), joined by AND or OR.</summary>
		public static void y(SqlConditionNode criteria, ItemList<string> values, string column)
		{
			SqlCondition condition = criteria as SqlCondition;
			if (condition != null)
			{
				y(condition.GetLeft() as SqlConditionNode, values, column);
				y(condition.GetRight() as SqlConditionNode, values, column);
				return;
			}
			SqlCriteria c = criteria as SqlCriteria;
			if (c == null || c.GetOperator() != ComparisonType.EQUAL)
			{
				return;
			}
			SqlColumn left = c.GetLeft() as SqlColumn;
			SqlValueExpression right = c.GetRight() as SqlValueExpression;
			if (left != null && right != null && !right.IsParameter() && string.Equals(left.GetColumnName(), column, StringComparison.OrdinalIgnoreCase))
			{
				SqlValue v = right.Evaluate();
				if (v.GetValueType() != SqlValueType.NULL)
				{
					values.Add(v.GetValueAsString(""));
				}
			}
		}
	}

	/// <summary>Names of the engine's type codes, as operations send them (FieldType#).</summary>
	internal static partial class ColumnDefinitionFactory
	{
		/// <summary>The type code of a type name of the schema files (W).</summary>
		public static int W(string typeName)
		{
			switch ((typeName ?? "string").ToLowerInvariant())
			{
				case "bool": case "boolean": return EngineColumn.DATA_TYPE_BOOLEAN;
				case "int": case "integer": return EngineColumn.DATA_TYPE_INTEGER;
				case "long": case "bigint": return EngineColumn.DATA_TYPE_BIGINT;
				case "smallint": case "short": return EngineColumn.DATA_TYPE_SMALLINT;
				case "tinyint": return EngineColumn.DATA_TYPE_TINYINT;
				case "double": return EngineColumn.DATA_TYPE_DOUBLE;
				case "float": return EngineColumn.DATA_TYPE_FLOAT;
				case "decimal": return EngineColumn.DATA_TYPE_DECIMAL;
				case "date": return EngineColumn.DATA_TYPE_DATE;
				case "datetime": case "timestamp": return EngineColumn.DATA_TYPE_TIMESTAMP;
				case "time": return EngineColumn.DATA_TYPE_TIME;
				case "binary": case "blob": return EngineColumn.DATA_TYPE_BINARY;
				default: return EngineColumn.DATA_TYPE_VARCHAR;
			}
		}

		/// <summary>Whether a type has a precision (E).</summary>
		public static bool E(int typeCode)
		{
			return typeCode == EngineColumn.DATA_TYPE_DECIMAL || typeCode == EngineColumn.DATA_TYPE_DOUBLE || typeCode == EngineColumn.DATA_TYPE_FLOAT;
		}

		/// <summary>Size, precision and scale of a column (B): those given, else the type's.</summary>
		public static int[] B(IDataConnection connection, int typeCode, string size, string precision, string scale, bool keyOrReference)
		{
			int[] sizes = ProviderDefaults.r(typeCode, precision, scale);
			int given;
			if (int.TryParse(size, NumberStyles.Integer, CultureInfo.InvariantCulture, out given) && given > 0)
			{
				sizes[0] = given;
			}
			return sizes;
		}

		/// <summary>The native type code of a type name (d).</summary>
		public static int d(string typeName)
		{
			return W(typeName);
		}

		/// <summary>The table a deleted-rows table name stands for (C).</summary>
		public static string C(string tableName)
		{
			return tableName.EndsWith("_Deleted", StringComparison.OrdinalIgnoreCase) ? tableName.Substring(0, tableName.Length - "_Deleted".Length) : tableName;
		}

		/// <summary>A procedure parameter of a metadata row (B).</summary>
		public static SpParameterInfo B(string catalog, string schema, string procedure, string name, string direction, bool required, string typeName, string size, string scale, string description, int ordinal, ResultList<string> properties)
		{
			int paramType = Strings.xv(direction, "OUTPUT") || Strings.xv(direction, "OUT") ? 4 : Strings.xv(direction, "INOUT") ? 2 : 1;
			int[] sizes = B(null, W(typeName), size, null, scale, false);
			return new SpParameterInfo(ordinal, null, catalog, schema, procedure, name, paramType, W(typeName), sizes[0], sizes[2], true, required, typeName, description, (System.Collections.Hashtable)properties);
		}

		/// <summary>Whether the schema file of a table exists (y).</summary>
		public static SchemaFileStatus y(string folder, PreferenceStore store, string table)
		{
			return System.IO.File.Exists(System.IO.Path.Combine(folder, table + ".rsd")) ? SchemaFileStatus.UpToDate : SchemaFileStatus.Missing;
		}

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
		public static bool x(int flags)
		{
			return (flags & (int)CommandBehavior.KeyInfo) != 0;
		}

		/// <summary>The flags of a result at a depth of nested statements (q).</summary>
		public static int q(int depth)
		{
			return depth;
		}

		/// <summary>SchemaOnly.</summary>
		public static bool u(int flags)
		{
			return (flags & (int)CommandBehavior.SchemaOnly) != 0;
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
		public static DataTable W(EngineColumn[] columns, string sourceName, bool flags)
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
	internal class FormulaBuilder
	{
		private readonly ConnectionSession session;
		private SqlParser parser;

		public FormulaBuilder(ConnectionSession session)
		{
			this.session = session;
		}

		/// <summary>Takes the statement whose formula columns are built (E).</summary>
		public void E(SqlParser parser, object options)
		{
			this.parser = parser;
		}

		/// <summary>The formula of a column: the function the session resolves for it.</summary>
		public IFormula Formula(SqlFormulaColumn column)
		{
			IFunction function = FormulaEvaluator.g(session, parser == null ? null : parser.GetStatement(), column, null, null, null);
			return function == null ? null : C(function, column, null);
		}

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
