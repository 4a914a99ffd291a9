using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Web.Script.Serialization;
using System.Xml;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>The errors of statements the provider rewrites (C: the error of a code, its message formatted).</summary>
	internal static class SqlErrors
	{
		public static ConnectorException C(string code, string format, object[] args)
		{
			return MessageFormatter.ti(code, format, args);
		}
	}

	/// <summary>
	/// The SELECT under a CROSS APPLY chain (A): the same statement without the applies, whose
	/// select list keeps the columns no apply declares and then takes the document column of each
	/// apply in chain order (t[0] is the place of the first); j names an apply's function.
	/// </summary>
	internal static class QueryRewriter
	{
		public static string j(SqlCrossApply apply)
		{
			return apply.GetFunction().GetColumnName();
		}

		public static SQLQuery A(SQLQuery query, int[] t)
		{
			SqlParser parser = (SqlParser)query.GetQuery().Clone();
			SqlQueryStatement select = parser.GetSelect();
			SqlTable table = select.GetTable();
			SqlCrossApply first = table.GetCrossApply();
			SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
			foreach (SqlColumn column in select.GetColumns())
			{
				if (!DeclaredByApply(column, first))
				{
					columns.Add(column);
				}
			}
			t[0] = columns.Size();
			int n = 0;
			for (SqlCrossApply apply = first; apply != null; apply = apply.GetCrossApply(), n++)
			{
				SqlCollection<SqlExpression> arguments = apply.GetFunction().GetParameters();
				if (arguments == null || arguments.Size() == 0)
				{
					throw SqlErrors.C("SqlException", "Table-valued function '{0}' requires the column it reads as its first argument.", new object[] { j(apply) });
				}
				SqlExpression document = arguments.Get(0);
				SqlColumn documentColumn = document is SqlColumn ? (SqlColumn)((SqlColumn)document).Clone() : new SqlGeneralColumn(null, "crossapply" + n, "crossapply" + n, document);
				documentColumn.SetAlias("crossapply" + n);
				columns.Add(documentColumn);
			}
			select.SetColumns(columns);
			select.SetTable(new SqlTable(table.GetCatalog(), table.GetSchema(), table.GetName(), table.HasAlias() ? table.GetAlias() : null, table.GetJoin(), table.GetNestedJoin(), table.GetQuery(), table.GetTableValueFunction(), null));
			return new SQLQuery(new SqlParser(parser.GetOriginal(), select, parser.GetStatementType()), query.GetCommandType());
		}

		/// <summary>A column of no real table that an apply of the chain declares.</summary>
		private static bool DeclaredByApply(SqlColumn column, SqlCrossApply first)
		{
			if (!(column is SqlGeneralColumn) || (column.GetTable() != null && !column.GetTable().IsPseudoTable()))
			{
				return false;
			}
			for (SqlCrossApply apply = first; apply != null; apply = apply.GetCrossApply())
			{
				if (apply.DeclaresColumn(column, false))
				{
					return true;
				}
			}
			return false;
		}
	}

	/// <summary>
	/// The rows a table-valued function of a CROSS APPLY makes of the document in one column of each
	/// row of the rewritten result (its index): Load reads the current row's document, each row holds
	/// a value per column the WITH clause defines (its Path, else its name); vZ tells the apply it
	/// serves.
	/// </summary>
	internal abstract class TableFunctionResult
	{
		protected readonly IResultSet Source;
		protected readonly int Index;
		protected readonly SqlCrossApply Apply;
		private readonly SqlCollection<SqlColumnDefinition> definitions;
		private List<object[]> rows = new List<object[]>();
		private int position;

		protected TableFunctionResult(IResultSet source, int index, SqlCrossApply apply)
		{
			Source = source;
			Index = index;
			Apply = apply;
			definitions = apply.GetColumnDefinitions();
		}

		public bool vZ(SqlCrossApply apply)
		{
			return ReferenceEquals(Apply, apply);
		}

		internal int Count { get { return rows.Count; } }

		internal void MoveTo(int row) { position = row; }

		internal void Load()
		{
			object value = Source.GetValue(Index);
			string document = value == null || value is DBNull ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
			rows = string.IsNullOrEmpty(document) ? new List<object[]>() : Read(document);
			position = 0;
		}

		internal object GetValue(SqlColumnDefinition definition)
		{
			int at = Definitions.IndexOf(definition);
			return at < 0 || position >= rows.Count ? null : rows[position][at];
		}

		protected SqlCollection<SqlColumnDefinition> Definitions { get { return definitions; } }

		/// <summary>Where a column's value stands in a row: its Path, else its name.</summary>
		protected static string PathOf(SqlColumnDefinition definition)
		{
			return string.IsNullOrEmpty(definition.Path) ? definition.ColumnName : definition.Path;
		}

		/// <summary>The constant text of the function's argument at a place, or null.</summary>
		protected string Argument(int place)
		{
			SqlCollection<SqlExpression> arguments = Apply.GetFunction().GetParameters();
			if (arguments == null || arguments.Size() <= place) return null;
			SqlValueExpression value = arguments.Get(place) as SqlValueExpression;
			return value == null ? null : value.GetValueAsString();
		}

		protected abstract List<object[]> Read(string document);
	}

	/// <summary>
	/// JSONTABLE(column [, path]): the rows are the items of the array at the path ($ the document;
	/// $.a.b or /a/b, [n] for an item), or the object there; a column's path is read from its row
	/// the same way. Objects and arrays come back as JSON text.
	/// </summary>
	internal sealed class JsonTableFunction : TableFunctionResult
	{
		public JsonTableFunction(IResultSet source, int index, SqlCrossApply apply) : base(source, index, apply)
		{
		}

		protected override List<object[]> Read(string document)
		{
			JavaScriptSerializer serializer = new JavaScriptSerializer();
			object at = Navigate(serializer.DeserializeObject(document), Argument(1));
			List<object[]> rows = new List<object[]>();
			IEnumerable items = at as object[];
			foreach (object item in items ?? new object[] { at })
			{
				if (item == null) continue;
				object[] row = new object[Definitions.Size()];
				for (int i = 0; i < row.Length; i++)
				{
					object value = Navigate(item, PathOf(Definitions.Get(i)));
					row[i] = value is IDictionary || value is object[] ? serializer.Serialize(value) : value;
				}
				rows.Add(row);
			}
			return rows;
		}

		private static object Navigate(object node, string path)
		{
			if (string.IsNullOrEmpty(path)) return node;
			string trimmed = path.Trim();
			if (trimmed.StartsWith("$")) trimmed = trimmed.Substring(1);
			foreach (string part in trimmed.Replace('/', '.').Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries))
			{
				string name = part;
				int item = -1;
				int bracket = part.IndexOf('[');
				if (bracket >= 0 && part.EndsWith("]"))
				{
					int.TryParse(part.Substring(bracket + 1, part.Length - bracket - 2), out item);
					name = part.Substring(0, bracket);
				}
				if (name.Length > 0)
				{
					IDictionary<string, object> map = node as IDictionary<string, object>;
					object next;
					node = map != null && map.TryGetValue(name, out next) ? next : null;
				}
				if (item >= 0)
				{
					object[] array = node as object[];
					node = array != null && item < array.Length ? array[item] : null;
				}
				if (node == null) return null;
			}
			return node;
		}
	}

	/// <summary>
	/// XMLTABLE(column [, xpath]): the rows are the nodes the XPath selects (the document element
	/// without one); a column's XPath is read from its row node (an attribute with @).
	/// </summary>
	internal sealed class XmlTableFunction : TableFunctionResult
	{
		public XmlTableFunction(IResultSet source, int index, SqlCrossApply apply) : base(source, index, apply)
		{
		}

		protected override List<object[]> Read(string document)
		{
			XmlDocument xml = new XmlDocument();
			xml.LoadXml(document);
			string rowPath = Argument(1);
			List<object[]> rows = new List<object[]>();
			XmlNodeList nodes = xml.SelectNodes(string.IsNullOrEmpty(rowPath) ? "/*" : rowPath);
			foreach (XmlNode node in nodes)
			{
				object[] row = new object[Definitions.Size()];
				for (int i = 0; i < row.Length; i++)
				{
					XmlNode value = node.SelectSingleNode(PathOf(Definitions.Get(i)));
					row[i] = value == null ? null : value.InnerText;
				}
				rows.Add(row);
			}
			return rows;
		}
	}

	/// <summary>
	/// CSVTABLE(column [, header]): each line of comma-separated values is a row (quoted values may
	/// hold commas, doubled quotes and line breaks); the first line names the fields unless header is
	/// false. A column's path is a field name, or its place from 1.
	/// </summary>
	internal sealed class CsvTableFunction : TableFunctionResult
	{
		public CsvTableFunction(IResultSet source, int index, SqlCrossApply apply) : base(source, index, apply)
		{
		}

		protected override List<object[]> Read(string document)
		{
			List<List<string>> lines = Parse(document);
			bool header = !string.Equals(Argument(1), "false", StringComparison.OrdinalIgnoreCase);
			List<string> names = header && lines.Count > 0 ? lines[0] : new List<string>();
			List<object[]> rows = new List<object[]>();
			for (int l = header ? 1 : 0; l < lines.Count; l++)
			{
				object[] row = new object[Definitions.Size()];
				for (int i = 0; i < row.Length; i++)
				{
					string path = PathOf(Definitions.Get(i));
					int field = names.FindIndex(n => string.Equals(n, path, StringComparison.OrdinalIgnoreCase));
					int place;
					if (field < 0 && int.TryParse(path, NumberStyles.Integer, CultureInfo.InvariantCulture, out place)) field = place - 1;
					row[i] = field >= 0 && field < lines[l].Count ? lines[l][field] : null;
				}
				rows.Add(row);
			}
			return rows;
		}

		private static List<List<string>> Parse(string text)
		{
			List<List<string>> lines = new List<List<string>>();
			List<string> line = new List<string>();
			StringBuilder value = new StringBuilder();
			bool quoted = false;
			for (int i = 0; i < text.Length; i++)
			{
				char c = text[i];
				if (quoted)
				{
					if (c == '"' && i + 1 < text.Length && text[i + 1] == '"') { value.Append('"'); i++; }
					else if (c == '"') quoted = false;
					else value.Append(c);
					continue;
				}
				if (c == '"') quoted = true;
				else if (c == ',') { line.Add(value.ToString()); value.Length = 0; }
				else if (c == '\r' || c == '\n')
				{
					if (c == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
					line.Add(value.ToString());
					value.Length = 0;
					lines.Add(line);
					line = new List<string>();
				}
				else value.Append(c);
			}
			if (value.Length > 0 || line.Count > 0)
			{
				line.Add(value.ToString());
				lines.Add(line);
			}
			return lines;
		}
	}

	/// <summary>DELIMITEDTABLE(column [, delimiter]): each part of the text between delimiters (a comma without one) is a row of the one column.</summary>
	internal sealed class DelimitedTableFunction : TableFunctionResult
	{
		public DelimitedTableFunction(IResultSet source, int index, SqlCrossApply apply) : base(source, index, apply)
		{
		}

		protected override List<object[]> Read(string document)
		{
			string delimiter = Argument(1);
			List<object[]> rows = new List<object[]>();
			foreach (string part in document.Split(new[] { string.IsNullOrEmpty(delimiter) ? "," : delimiter }, StringSplitOptions.None))
			{
				rows.Add(new object[] { part });
			}
			return rows;
		}
	}

	/// <summary>One column of the result a CROSS APPLY query gives: where its value comes from and how it is described.</summary>
	internal abstract class ResultColumnAccessor
	{
		public abstract object GetValue(IResultSet source);
		public abstract EvdeFen.Sql.ColumnInfo Describe();
	}

	/// <summary>A column the rewritten query does not give and no function declares: its constant, or null.</summary>
	internal sealed class PassThroughColumn : ResultColumnAccessor
	{
		private readonly SqlColumn column;

		public PassThroughColumn(SqlColumn column) { this.column = column; }

		public override object GetValue(IResultSet source)
		{
			SqlExpression expression = column.GetExpr();
			if (expression == null || !expression.IsEvaluatable()) return null;
			SqlValue value = expression.Evaluate();
			return value == null || value.IsNull() ? null : value.GetOriginalValue() ?? value.GetValueAsString();
		}

		public override EvdeFen.Sql.ColumnInfo Describe() { return new EvdeFen.Sql.ColumnInfo(column.GetColumnName(), column.GetAlias()); }
	}

	/// <summary>A column of a table-valued function, under its alias.</summary>
	internal sealed class TableFunctionColumn : ResultColumnAccessor
	{
		private readonly int ordinal;
		private readonly TableFunctionResult function;
		private readonly SqlColumnDefinition definition;
		private readonly string alias;

		public TableFunctionColumn(int ordinal, TableFunctionResult function, SqlColumnDefinition definition, string alias)
		{
			this.ordinal = ordinal;
			this.function = function;
			this.definition = definition;
			this.alias = alias;
		}

		public override object GetValue(IResultSet source) { return function == null || definition == null ? null : function.GetValue(definition); }

		public override EvdeFen.Sql.ColumnInfo Describe() { return new EvdeFen.Sql.ColumnInfo(definition == null ? alias : definition.ColumnName, alias); }
	}

	/// <summary>A column of the rewritten query, read where its metadata stands in that result.</summary>
	internal sealed class MetadataColumn : ResultColumnAccessor
	{
		private readonly EvdeFen.Sql.ColumnInfo metadata;
		private readonly int ordinal;

		public MetadataColumn(EvdeFen.Sql.ColumnInfo metadata, int ordinal)
		{
			this.metadata = metadata;
			this.ordinal = ordinal;
		}

		/// <summary>The value where the metadata stands in the result (the same column, else the column of that alias).</summary>
		public override object GetValue(IResultSet source)
		{
			EvdeFen.Sql.ColumnInfo[] columns = source.GetMetadata();
			int at = Array.IndexOf(columns, metadata);
			if (at < 0)
			{
				at = Array.FindIndex(columns, c => string.Equals(c.GetColumnAlias(), metadata.GetColumnAlias(), StringComparison.OrdinalIgnoreCase));
			}
			return source.GetValue(at);
		}

		public override EvdeFen.Sql.ColumnInfo Describe() { return metadata; }
	}

	/// <summary>
	/// The result of a CROSS APPLY query: each row of the rewritten query joined with every row its
	/// table-valued functions make of it (a row for which a function makes none is left out, as
	/// CROSS APPLY does); read forward only.
	/// </summary>
	internal sealed class RewrittenResultSet : IResultSet
	{
		private readonly IResultSet source;
		private readonly ConnectionSession session;
		private readonly ResultColumnAccessor[] columns;
		private readonly TableFunctionResult[] functions;
		private readonly int[] places;
		private bool onRow;

		public RewrittenResultSet(IResultSet source, ConnectionSession session, ResultColumnAccessor[] columns, TableFunctionResult[] functions)
		{
			this.source = source;
			this.session = session;
			this.columns = columns;
			this.functions = functions;
			places = new int[functions.Length];
		}

		public bool Next()
		{
			if (onRow && Advance()) return true;
			while (source.Next())
			{
				bool empty = false;
				for (int i = 0; i < functions.Length; i++)
				{
					functions[i].Load();
					places[i] = 0;
					functions[i].MoveTo(0);
					empty |= functions[i].Count == 0;
				}
				if (!empty)
				{
					onRow = true;
					return true;
				}
			}
			onRow = false;
			return false;
		}

		/// <summary>The next combination of the functions' rows, the last function moving first.</summary>
		private bool Advance()
		{
			for (int i = functions.Length - 1; i >= 0; i--)
			{
				if (places[i] + 1 < functions[i].Count)
				{
					functions[i].MoveTo(++places[i]);
					return true;
				}
				places[i] = 0;
				functions[i].MoveTo(0);
			}
			return false;
		}

		public bool Previous() { throw new FilterException("CrossApply", "The result of a CROSS APPLY query is read forward only."); }
		public bool Absolute(int row) { throw new FilterException("CrossApply", "The result of a CROSS APPLY query is read forward only."); }
		public void Close() { source.Close(); }

		public EvdeFen.Sql.ColumnInfo[] GetMetadata()
		{
			EvdeFen.Sql.ColumnInfo[] metadata = new EvdeFen.Sql.ColumnInfo[columns.Length];
			for (int i = 0; i < columns.Length; i++) metadata[i] = columns[i].Describe();
			return metadata;
		}

		public object GetValue(int colIndex) { return columns[colIndex].GetValue(source); }
		public object GetValue(int colIndex, int dataType) { return GetValue(colIndex); }
		public int GetColumnCount() { return columns.Length; }
		public int GetRowsAffected() { return source.GetRowsAffected(); }
		public void AddNextPageWatcher(INextPageWatcher watcher) { source.AddNextPageWatcher(watcher); }
	}
}
