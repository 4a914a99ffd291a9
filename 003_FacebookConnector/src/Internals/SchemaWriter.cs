using System;
using System.Collections;
using System.Text;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>
	/// The schema file of a table (CreateSchemaOperation): F finds the table, T its columns, U writes
	/// the script in the format of the Location folder's .rsd files (InsightSchemaCreator writes the
	/// same): the info block with an attr per column and the inputs, then one script per method that
	/// calls the operation given for it.
	/// </summary>
	internal static partial class DataTypeConverter
	{
		/// <summary>The table or view of a name on the context's connection; with required, an unknown name is an error.</summary>
		public static TableInfo F(IRequestContext context, string tableName, bool required)
		{
			IDataConnection connection = (IDataConnection)context.GetItem("connection");
			foreach (TableInfo[] list in new TableInfo[][] { connection.GetTables(null, null, tableName), connection.GetViews(null, null, tableName) })
			{
				foreach (TableInfo table in list ?? new TableInfo[0])
				{
					if (Strings.EqualsIgnoreCase(table.GetTableName(), tableName))
					{
						return table;
					}
				}
			}
			if (required)
			{
				throw new ConnectorException("CreateSchema", "The table " + tableName + " was not found.");
			}
			return new TableInfo(null, null, tableName, "TABLE", null, null, false, null);
		}

		/// <summary>The columns of a table.</summary>
		public static EvdeFen.Sql.ColumnInfo[] T(IDataConnection connection, string tableName)
		{
			return connection.GetColumns(null, null, tableName) ?? new EvdeFen.Sql.ColumnInfo[0];
		}

		/// <summary>
		/// The script of a table: its columns as attrs (the type name, key, read-only, required for a
		/// column that is not nullable, the description; with simplifyNames a name keeps only letters,
		/// digits and '_', the original goes to other:internalcolumnname), the info attributes given,
		/// and a GET, POST, MERGE, DELETE and GETDELETED script for each operation named.
		/// </summary>
		public static string U(TableInfo table, EvdeFen.Sql.ColumnInfo[] columns, IParameterBag attributes, string getOp, string postOp, string mergeOp, string deleteOp, string getDeletedOp, bool simplifyNames)
		{
			StringBuilder text = new StringBuilder();
			text.Append("<api:script xmlns:api=\"http://apiscript.com/ns?v1\">\r\n\r\n");
			text.Append("  <api:info title=\"").Append(Xml(table.GetTableName())).Append("\" description=\"").Append(Xml(table.GetDescription() ?? "")).Append("\"");
			foreach (string name in attributes.iZ())
			{
				text.Append(' ').Append(name).Append("=\"").Append(Xml(attributes.GetValue(name))).Append('"');
			}
			text.Append(">\r\n\r\n");
			foreach (EvdeFen.Sql.ColumnInfo column in columns)
			{
				string name = column.GetColumnName();
				string simple = simplifyNames ? Simplify(name) : name;
				text.Append("    <attr name=\"").Append(Xml(simple)).Append("\" xs:type=\"").Append(ColumnDefinitionFactory.N(column.GetDataType())).Append('"');
				if (column.GetIsKey())
				{
					text.Append(" key=\"true\"");
				}
				text.Append(" readonly=\"").Append(column.GetIsReadonly() ? "true" : "false").Append('"');
				text.Append(" required=\"").Append(column.GetIsNullable() ? "false" : "true").Append('"');
				if (column.GetColumnSize() > 0)
				{
					text.Append(" columnsize=\"").Append(column.GetColumnSize()).Append('"');
				}
				if (simple != name)
				{
					text.Append(" other:internalcolumnname=\"").Append(Xml(name)).Append('"');
				}
				text.Append(" description=\"").Append(Xml(column.GetDescription() ?? "")).Append("\"/>\r\n");
			}
			text.Append("  </api:info>\r\n\r\n");
			string[][] methods = { new[] { "GET", getOp }, new[] { "POST", postOp }, new[] { "MERGE", mergeOp }, new[] { "DELETE", deleteOp }, new[] { "GETDELETED", getDeletedOp } };
			foreach (string[] method in methods)
			{
				if (!Strings.IsNullOrEmpty(method[1]))
				{
					text.Append("<api:script method=\"").Append(method[0]).Append("\">\r\n");
					text.Append("  <api:call op=\"").Append(Xml(method[1])).Append("\">\r\n");
					text.Append("    <api:push/>\r\n");
					text.Append("  </api:call>\r\n");
					text.Append("</api:script>\r\n\r\n");
				}
			}
			text.Append("</api:script>");
			return text.ToString();
		}

		private static string Simplify(string name)
		{
			StringBuilder simple = new StringBuilder();
			foreach (char c in name ?? "")
			{
				simple.Append(char.IsLetterOrDigit(c) || c == '_' ? c : '_');
			}
			return simple.ToString();
		}

		private static string Xml(string value)
		{
			return System.Security.SecurityElement.Escape(value ?? "");
		}
	}

	internal static class ParameterBagExtensions
	{
		/// <summary>The names of a bag that match a pattern with * wildcards (wa).</summary>
		public static string[] wa(this IParameterBag bag, string pattern)
		{
			return bag.GetNamesLike(pattern);
		}
	}
}
