using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>The tables, columns and criteria values the OData layer asks for, from the operation's connection.</summary>
	internal static partial class QueryHelpers {
		private static ExchangeDataConnection Connection(OperationContext context) {
			return (ExchangeDataConnection)context.GetObject("connection");
		}

		/// <summary>A table (or view) by name; unknown: null, or with strict an error.</summary>
		public static TableInfo FindTable(IDataConnection connection, string catalog, string schema, string table, bool strict, bool includeHidden) {
			foreach (TableInfo info in connection.GetTables(catalog, schema, null)) {
				if (StringHelpers.EqualsIgnoreCase(info.GetTableName(), table)) return info;
			}
			foreach (TableInfo info in connection.GetViews(catalog, schema, null)) {
				if (StringHelpers.EqualsIgnoreCase(info.GetTableName(), table)) return info;
			}
			if (strict) {
				throw ODataResources.CreateError("ODataQuery", "Unable to find the table {0}.", table);
			}
			return null;
		}

		public static TableInfo FindTable(OperationContext context, string table, bool strict) {
			ExchangeDataConnection connection = Connection(context);
			return FindTable(connection, connection.GetCatalogName(), connection.GetSchemaName(), table, strict, false);
		}

		/// <summary>The columns of a table.</summary>
		public static ColumnInfo[] GetColumns(IDataConnection connection, string table) {
			return connection.GetColumns(null, null, table);
		}

		public static TableColumns GetTableColumns(IDataConnection connection, string table) {
			return new TableColumns(GetColumns(connection, table));
		}

		public static TableColumns GetTableColumns(IDataConnection connection, string catalog, string schema, string table) {
			return new TableColumns(connection.GetColumns(catalog, schema, table));
		}

		public static ColumnInfo[] GetColumns(OperationContext context, string catalog, string schema, string table) {
			return Connection(context).GetColumns(catalog, schema, table);
		}

		public static TableColumns GetTableColumns(OperationContext context, string catalog, string schema, string table) {
			return new TableColumns(GetColumns(context, catalog, schema, table));
		}

		/// <summary>The value the criteria gives a column (column = value), or null.</summary>
		public static string ColumnValue(SqlConditionNode criteria, string column) {
			if (criteria == null) return null;
			foreach (SqlExpression value in u(criteria, column)) {
				if (value != null && value.IsEvaluatable()) {
					return value.Evaluate().GetValueAsString(null);
				}
			}
			return null;
		}

		/// <summary>The values the criteria gives a column (= or IN).</summary>
		public static void ColumnValues(SqlConditionNode criteria, SimpleList<string> values, string column) {
			foreach (SqlExpression value in u(criteria, column)) {
				if (value != null && value.IsEvaluatable()) {
					values.Add(value.Evaluate().GetValueAsString(null));
				}
			}
		}

		/// <summary>Gives a row's aggregate values the aliases the select list gives them (COUNT(*) AS n).</summary>
		public static void ApplyAggregateAliases(OperationItem row, SqlCollection<SqlColumn> columns) {
			OrderedNameMap places = row.Places();
			if (places == null || columns == null) return;
			foreach (SqlColumn column in columns) {
				if (!(column is SqlFormulaColumn)) continue;
				string name = column.GetColumnName();
				string alias = column.GetAlias();
				if (!AL.IsNullOrEmpty(alias) && places.ContainsKey(name) && !places.ContainsKey(alias)) {
					places.Put(alias, places.Get(name));
				}
			}
		}
	}

	/// <summary>Takes the token of the next page of a query.</summary>
	internal interface INextPageSink {
		void UM(string token);
	}

	/// <summary>
	/// A page provider that pages by offset ("size|cdataoffset=offset" tokens): Q says whether
	/// it has started, r sets the page size, UM takes the next token.
	/// </summary>
	internal class OffsetPageProvider : INextPageSink {
		internal bool started = false;
		internal int size = 1000;
		internal string token = null;

		public void Q(bool value) { started = value; }
		public void r(int pageSize) { size = pageSize; }
		public void UM(string next) { token = next; }

		/// <summary>The offset a token names; the page size it names goes to size[0] (1000 when it names none).</summary>
		public static int W(string next, int[] size) {
			size[0] = 1000;
			int bar = next.IndexOf('|');
			if (bar > 0) {
				size[0] = AL.ParseInt(next.Substring(0, bar), 1000);
				next = next.Substring(bar + 1);
			}
			int eq = next.IndexOf('=');
			return AL.ParseInt(eq >= 0 ? next.Substring(eq + 1) : next, 0);
		}
	}

	/// <summary>A page provider that follows the service's next links one after the other.</summary>
	internal class NextLinkPageProvider : INextPageSink {
		internal string token = null;
		public void UM(string next) { token = next; }
	}

	/// <summary>Reads an entity set, entity or navigation of an OData service (GET) and publishes its rows.</summary>
	internal class ODataGetOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.Get(context.GetInput("url"), AL.DefaultIfEmpty(context.GetInput("urltype"), "direct"), context.GetInput("method"));
		}

		public string Describe() {
			return "<mirorel:info desc='Reads the entities of an OData URL.'><input name='url' desc='The URL to read.' /><input name='urltype' desc='search, id, entityhref or direct.' /></mirorel:info>";
		}
	}
}

namespace ceo190K {
	using System.IO;
	using EvdeFen.Sql;

	/// <summary>The columns of a statement that stand for a column (by name or alias).</summary>
	internal static class StatementColumns {
		public static SqlCollection<SqlColumn> GetColumns(this SqlStatement statement, string name, string alias) {
			SqlCollection<SqlColumn> found = new SqlCollection<SqlColumn>();
			if (statement.GetColumns() != null) {
				foreach (SqlColumn column in statement.GetColumns()) {
					if (StringHelpers.EqualsIgnoreCase(column.GetColumnName(), name) || (!AL.IsNullOrEmpty(alias) && StringHelpers.EqualsIgnoreCase(column.GetColumnName(), alias))) {
						found.Add(column);
					}
				}
			}
			return found;
		}
	}

	/// <summary>
	/// The Graph settings of a connection: GraphHelpers.ReferenceColumn gives the column of a table that refers to its
	/// parent (References), GraphHelpers.SetAccessToken gives the input the access token (OAuthAccessToken, else one got
	/// with the refresh token); GraphSignIn.IsApplication says whether the connection signs in as an application, with
	/// no signed-in user (me).
	/// </summary>
	internal static partial class GraphHelpers {
		public static ColumnInfo ReferenceColumn(IDataConnection connection, string table) {
			foreach (ColumnInfo column in connection.GetColumns(null, null, table)) {
				if (!AL.IsNullOrEmpty(column.GetExtraInfo("References"))) {
					return column;
				}
			}
			return null;
		}

		public static void SetAccessToken(OperationItem input) {
			if (!AL.IsNullOrEmpty(input.GetAttribute("oauthaccesstoken"))) {
				return;
			}
			if (!AL.IsNullOrEmpty(input.GetAttribute("OAuthRefreshToken")) && !AL.IsNullOrEmpty(input.GetAttribute("OAuthAccessTokenUrl"))) {
				OperationItem grant = new OperationItem();
				AL.CopyAttributes(input, grant, true);
				grant.ReplaceAttribute("granttype", "REFRESH");
				grant.ReplaceAttribute("client_id", input.GetAttribute("OAuthClientId"));
				grant.ReplaceAttribute("client_secret", input.GetAttribute("OAuthClientSecret"));
				OperationContext context = new OperationContext(grant);
				new OAuthAccessTokenOperation().Run(context);
				OperationItem[] token = context.Published();
				if (token.Length > 0) {
					input.ReplaceAttribute("oauthaccesstoken", token[0].GetAttribute("OAuthAccessToken"));
				}
			}
		}
	}

	internal static class GraphSignIn {
		public static bool IsApplication(IDataConnection connection) {
			return AL.EqualsIgnoreCase(connection.GetConnectionProperty("OAuthGrantType"), "CLIENT") || AL.EqualsIgnoreCase(connection.GetConnectionProperty("AuthScheme"), "AzureServicePrincipal");
		}
	}

	/// <summary>A source of bytes to send (a file).</summary>
	internal interface IByteSource {
		Stream Open();
	}

	/// <summary>A file to send.</summary>
	internal sealed class FileByteSource : IByteSource {
		private readonly string path;
		public FileByteSource(string path) { this.path = path; }
		public Stream Open() { return File.OpenRead(path); }
	}

	internal static partial class AL {
		/// <summary>A file an operation names, as a source of bytes.</summary>
		public static IByteSource FileSource(OperationContext context, string path) {
			return new FileByteSource(path);
		}

		/// <summary>All the bytes of a source.</summary>
		public static byte[] ReadAllBytes(IByteSource source) {
			using (Stream stream = source.Open())
			using (MemoryStream copy = new MemoryStream()) {
				stream.CopyTo(copy);
				return copy.ToArray();
			}
		}

		/// <summary>Bytes as base64.</summary>
		public static string ToBase64(byte[] bytes) {
			return System.Convert.ToBase64String(bytes);
		}
	}

	internal static partial class QueryHelpers {
		/// <summary>The values an = or IN on the column gives in the criteria (at most max).</summary>
		public static void H(SqlConditionNode criteria, SimpleList<string> values, string column, int max) {
			foreach (SqlExpression value in u(criteria, column)) {
				if (max >= 0 && values.Count >= max) return;
				if (value != null && value.IsEvaluatable()) {
					values.Add(value.Evaluate().GetValueAsString(null));
				}
			}
		}
	}
}
