using System;
using EvdeFen.Sql;
using SharePointProvider;

namespace SharePointProvider
{
	internal sealed class SelectIntoCommand : QueryCommand
	{
		private SqlTable targetTable;

		private string targetDatabase;

		private string urlScheme;

		private string urlPath;

		protected internal override void PrepareStatement()
		{
			// The URL source falls back in order from the INTO database to the table's catalog,
			// then schema, then name, moving to the next one each time StringUtil.kn is true for
			// the current choice.
			SqlSelectIntoStatement selectInto = i.GetSelectInto();
			targetTable = selectInto.GetSelectIntoTable();
			targetDatabase = selectInto.GetSelectIntoDatabase();
			string left = targetDatabase;
			SqlTable selectIntoTable = targetTable;
			if (StringUtil.kn(left))
			{
				left = selectIntoTable.GetCatalog();
			}
			if (StringUtil.kn(left))
			{
				left = selectIntoTable.GetSchema();
			}
			if (StringUtil.kn(left))
			{
				left = selectIntoTable.GetName();
			}
			string[] array = SplitUrl(left);
			// Scheme and path are set only when the text contains "://"; otherwise both keep their
			// earlier values.
			if (array != null && array.Length == 2)
			{
				urlScheme = array[0];
				urlPath = array[1];
			}
			if (StringUtil.kn(urlScheme))
			{
				if (!AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.SupportSQLSelectInto))
				{
					string v = "";
					string w = "Invalid database URL: '{0}'";
					object[] r = new object[] { left };
					throw new ProviderException(v, ExceptionFactory.O(w, r));
				}
			}
			else
			{
				// The inner SELECT is rebuilt with the builder for the configured dialect and
				// reparsed, so the base preparation sees a plain query.
				SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder(AppConfig.ConfigReader.GetConfigAsString(DbOptions.Dialect));
				i = SqlParser.Parse(sqlBuilder.Build(selectInto.GetSelectStatement()));
			}
			// The base preparation runs last, on whichever statement i holds by now.
			base.PrepareStatement();
		}

		protected internal override IResultSet OpenResultSet()
		{
			IResultSet iResultSet = base.OpenResultSet();
			// When StringUtil.kn is true for the scheme, the query result is returned without any
			// export.
			if (StringUtil.kn(urlScheme))
			{
				return iResultSet;
			}
			IDataAccess dataAccess = CreateExportDataAccess(urlScheme, urlPath);
			dataAccess.Connect();
			// The CREATE TABLE, the INSERT and the parameters are all built from this one metadata
			// array, so column order matches across them.
			ColumnInfo[] metadata = iResultSet.GetMetadata();
			SqlParser sqlStatement = SqlParser.Parse(BuildCreateTableSql(targetTable, metadata));
			dataAccess.ExecuteQuery(new SQLQuery(sqlStatement, 1), null, 0);
			SqlParser sqlStatement2 = SqlParser.Parse(BuildInsertSql(targetTable, metadata));
			SQLQuery sQLQuery = new SQLQuery(sqlStatement2, 1);
			dataAccess.PrepareQuery(sQLQuery);
			ItemList<QueryParameter> parameterCollection = BuildParameters(metadata);
			int num = 0;
			// Parameters are filled by position: parameter i takes column i of the current row,
			// for each index below parameterCollection.e(); each row runs the prepared INSERT and
			// adds its affected count to num.
			while (iResultSet.Next())
			{
				for (int i = 0; i < parameterCollection.e(); i++)
				{
					parameterCollection.cf(i).SetValue(iResultSet.GetValue(i));
				}
				IResultSet resultSet = dataAccess.ExecuteQuery(sQLQuery, parameterCollection, 0);
				num += resultSet.GetRowsAffected();
			}
			// The export connection is closed after the last row, and only the summed count goes
			// back to the caller.
			dataAccess.Disconnect();
			return new EmptyResultSet(num);
		}

		/// <summary>
		/// Column definitions use each column's alias as the name; size and scale are turned into
		/// text by string concatenation, and a null type name becomes an empty string.
		/// </summary>
		private static string BuildCreateTableSql(SqlTable sqlTable, ColumnInfo[] columnInfo)
		{
			SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
			sqlBuilder.SetCreateStatement(new SqlCreateTableStatement(null));
			sqlBuilder.SetTable(sqlTable);
			SqlCollection<SqlColumnDefinition> sqlCollection = new SqlCollection<SqlColumnDefinition>();
			for (int i = 0; i < columnInfo.Length; i++)
			{
				ColumnInfo columnInfo2 = columnInfo[i];
				SqlColumnDefinition sqlColumnDefinition = new SqlColumnDefinition();
				sqlColumnDefinition.ColumnName = columnInfo2.GetColumnAlias();
				sqlColumnDefinition.ColumnSize = columnInfo2.GetColumnSize() + "";
				sqlColumnDefinition.Scale = columnInfo2.GetScale() + "";
				sqlColumnDefinition.DataType = columnInfo2.GetDataTypeName() ?? "";
				sqlColumnDefinition.IsKey = columnInfo2.GetIsKey();
				sqlCollection.Add(sqlColumnDefinition);
			}
			sqlBuilder.SetCreateColumns(sqlCollection);
			return sqlBuilder.Build();
		}

		private static string BuildInsertSql(SqlTable sqlTable, ColumnInfo[] columnInfo)
		{
			SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
			sqlBuilder.SetStatement(new SqlInsertStatement(null));
			sqlBuilder.SetTable(sqlTable);
			SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
			for (int i = 0; i < columnInfo.Length; i++)
			{
				ColumnInfo columnInfo2 = columnInfo[i];
				// One collection serves both the column list and the value list; each entry pairs
				// a column alias with a "?" placeholder, which BuildParameters fills in the same
				// order.
				sqlCollection.Add(new SqlGeneralColumn(columnInfo2.GetColumnAlias(), new SqlValueExpression("?")));
			}
			sqlBuilder.SetColumns(sqlCollection);
			sqlBuilder.SetValues(sqlCollection);
			return sqlBuilder.Build();
		}

		private static ItemList<QueryParameter> BuildParameters(ColumnInfo[] columnInfo)
		{
			ItemList<QueryParameter> parameterCollection = new ItemList<QueryParameter>();
			for (int i = 0; i < columnInfo.Length; i++)
			{
				ColumnInfo columnInfo2 = columnInfo[i];
				// One parameter per column, named by the alias and typed from the metadata,
				// starting with a null value that is set for each row.
				parameterCollection.Add(new QueryParameter(columnInfo2.GetColumnAlias(), columnInfo2.GetDataType(), null));
			}
			return parameterCollection;
		}

		private static IDataAccess CreateExportDataAccess(string left, string database)
		{
			IDataAccess dataAccess;
			// Only a scheme that StringHelper.Compare2 matches against "csv" is accepted; any
			// other scheme is rejected with the same invalid-URL message.
			if (!StringHelper.Compare2(left, "csv"))
			{
				string v = "";
				string w = "Invalid database URL: '{0}'";
				object[] r = new object[] { left };
				throw new ProviderException(v, ExceptionFactory.O(w, r));
			}
			dataAccess = new CsvDataAccess(null);
			SharePointConnection2 connection = new ExportConnection("Data Export Provider");
			// The full path is stored under "_connection", and then each pair read from the path
			// is set as its own property.
			connection.SetConnectionProperty("_connection", database);
			ConnectionStringReader reader = new ConnectionStringReader(database);
			// Reading stops when reader.X returns null; an exception also ends the loop, and the
			// pairs set before it are kept.
			while (true)
			{
				try
				{
					ConnectionStringPair pair = reader.X();
					if (pair == null)
					{
						break;
					}
					connection.SetConnectionProperty(pair.A, pair.u);
					continue;
				}
				catch (System.Exception)
				{
				}
				break;
			}
			dataAccess.SetConnection(connection);
			return dataAccess;
		}

		private static string[] SplitUrl(string urlConnection)
		{
			if (urlConnection != null)
			{
				string text = urlConnection.ToLower();
				int num = text.IndexOf("://");
				if (num > -1)
				{
					return new string[]
					{
						StringHelper.k(urlConnection, 0, num),
						StringHelper.k(urlConnection, num + 3, urlConnection.Length)
					};
				}
			}
			return null;
		}
	}
}
