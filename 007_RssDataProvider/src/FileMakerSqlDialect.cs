/*
 * Adapts the shared SQL dialect base to a FileMaker source. It narrows the connection keys to
 * Database and Server, reports no catalogs or schemas, and reads column metadata by querying the
 * FileMaker_Fields table. Select statements are built by SqlBuilder, then OFFSET ... ROWS and
 * FETCH FIRST ... ROWS ONLY clauses are appended. The rebuild options turn off limit and offset
 * and use ? for parameters. When results are read, driver field types become numeric codes, code 1
 * is the fallback, and code-1 values are streamed in 4096-byte chunks.
 */
using System;
using System.Data;
using System.Text;
using System.IO;
using EvdeFen.Sql;
using Microsoft.Win32;

namespace RssDataProvider
{
	internal class FileMakerSqlDialect : SqlDialectBase {
		public override IConnectionSettings GetConnectionKeys() {
			// The base settings are stored in atj, and settings refers to that same object. Its l
			// member is set to the two keys, and atj itself is returned.
			atj = base.GetConnectionKeys();
			IConnectionSettings settings = atj;
			settings.l = new string[] {"Database", "Server"};
			return atj;
		}
		/// <summary>
		/// Returns an empty array rather than null, so callers can iterate without a null check.
		/// </summary>
		public override CatalogInfo[] GetCatalogs() {
			return new CatalogInfo[0];
		}
		public override SchemaInfo[] GetSchemas(string catalog) {
			return new SchemaInfo[0];
		}
		public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			// ISREADONLY is 1 for the Summary and Calculated field classes and 0 for any other
			// class.
			string query = "SELECT ROWID, TableName as TABLE_NAME, FieldName as COLUMN_NAME, FieldType as DATA_TYPE, CASE FieldClass WHEN 'Summary' THEN 1 WHEN 'Calculated' THEN 1 ELSE 0 END AS ISREADONLY FROM FileMaker_Fields";
			if(table != null) {
				// Single quotes are doubled before the name is spliced into the literal, so O'Neil
				// becomes 'O''Neil'. When table is null, no WHERE clause is added and fields of
				// all tables are read.
				query += " WHERE TableName = '" + table.Replace("'", "''") + "'";
			}
			// The query runs with an empty parameter collection. Its rows go to E with an empty
			// string list and the requested names.
			IRecordSource source = o(query, new QueryParameterCollection());
			return E(source, new ItemList<string>(), catalog, schema, table);
		}
		public override string RenderStatement(SqlStatement statement) {
			if(statement is SqlSelectStatement) {
				SqlSelectStatement select = statement as SqlSelectStatement;
				SqlBuilder builder = SqlBuilder.CreateBuilder(aub.mg());
				builder.SetBuildOptions(aua);
				builder.SetStatement(select);
				string sql = builder.Build();
				// With limit 10 and offset 20, the built text ends in " OFFSET 20 ROWS FETCH FIRST
				// 10 ROWS ONLY". Each branch tests the expression but prints the GetLimit or
				// GetOffset value.
				if(select.GetLimitExpr() != null && select.GetOffsetExpr() != null) {
					return JsonText.Format("{0} OFFSET {1} ROWS FETCH FIRST {2} ROWS ONLY", sql, select.GetOffset().ToString(), select.GetLimit().ToString());
				}
				if(select.GetLimitExpr() != null) {
					return JsonText.Format("{0} FETCH FIRST {1} ROWS ONLY", sql, select.GetLimit().ToString());
				}
				if(select.GetOffsetExpr() != null) {
					return JsonText.Format("{0} OFFSET {1} ROWS", sql, select.GetOffset().ToString());
				}
			}
			// Non-select statements, and selects that have neither limit nor offset, are rendered
			// by the base class. The builder text produced above is not used in that case.
			return base.RenderStatement(statement);
		}
		public override IResultSetFlags AdjustResultSetFlags(IResultSet resultSet, SqlTable table, IResultMetadata metadata) {
			IResultMetadata flags = metadata.L();
			// Only when h(1) holds and bit 32 is set is bit 32 cleared: Q = 33 becomes 1. The
			// disabled-alteration message is then passed to b, and the object from L() goes on to
			// the base.
			if(flags.h(1)) {
				if(flags.j(32)) {
					flags.Q &= ~32;
					b(ate, "", "The column data type alteration is disabled.", null);
				}
			}
			return base.AdjustResultSetFlags(resultSet, table, flags);
		}
		protected internal override ItemList<MetaInfo> ReadMetaInfos(IDataReader reader, SqlStatement statement) {
			int fieldCount = reader.FieldCount;
			ItemList<MetaInfo> metaInfos = new ItemList<MetaInfo>();
			for(int i = 0; i < fieldCount; i++) {
				int index = i;
				string catalog = null;
				string schema = null;
				string tableName = null;
				string tableAlias = null;
				// Table details are taken only when the statement's column count equals the
				// reader's field count, so column i pairs with statement column i. Otherwise
				// tableName and tableAlias stay null.
				if(statement != null && statement.GetColumns() != null && statement.GetColumns().Size() == fieldCount) {
					SqlTable table = gC(statement, i);
					if(table != null) {
						catalog = table.GetCatalog();
						schema = table.GetSchema();
						tableName = table.GetName();
						tableAlias = tableName;
					}
				}
				string columnName = reader.GetName(index);
				int dataType;
				// If the field type cannot be read or mapped, the column falls back to type code
				// 1.
				try {
					Type fieldType = reader.GetFieldType(index);
					dataType = DataTypeMapper.GetDataType(fieldType);
				} catch(Exception) {
					dataType = 1;
				}
				metaInfos.Add(new MetaInfo(-1, "", "", tableName, tableAlias, columnName, columnName, dataType, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null));
			}
			return metaInfos;
		}
		protected internal override int MapTypeCode(string typeName) {
			// Matching ignores case. Any name starting with varchar, such as VARCHAR(255), maps to
			// 16, and unrecognised names also fall back to 16.
			if(JsonText.StartsWith(typeName, "varchar", true)) {
				return 16;
			} else if(JsonText.EqualsIgnoreCase("decimal", typeName)) {
				return 8;
			} else if(JsonText.EqualsIgnoreCase("date", typeName)) {
				return 5;
			} else if(JsonText.EqualsIgnoreCase("time", typeName)) {
				return 17;
			} else if(JsonText.EqualsIgnoreCase("timestamp", typeName)) {
				return 6;
			} else if(JsonText.EqualsIgnoreCase("binary", typeName) || JsonText.EqualsIgnoreCase("container", typeName)) {
				return 1;
			} else {
				return 16;
			}
		}
		protected internal override string GetProductName() {
			return "FileMaker";
		}
		protected internal override ITypeAdapter CreateTypeAdapter(string typeName, string nativeType, ColumnMap<string, string> properties) {
			return ITypeAdapter.M(G);
		}
		protected internal override ColumnDescriptor CreateDescriptor() {
			return new ColumnDescriptor(this, false, false);
		}
		protected internal override object ReadBinaryValue(IDataReader reader, int ordinal, int dataType) {
			// Only code 1 is read here. The field offset advances by each chunk's length until
			// GetBytes returns 0, so a 10000-byte value takes reads of 4096, 4096 and 1808, then a
			// final 0.
			if(dataType == 1) {
				try {
					MemoryStream memoryStream = new MemoryStream();
					byte[] array = new byte[4096];
					long num = 0L;
					long num2 = 0L;
					num2 = reader.GetBytes(ordinal, num, array, 0, 4096);
					while(num2 > 0) {
						memoryStream.Write(array, 0, (int)num2);
						num += num2;
						num2 = reader.GetBytes(ordinal, num, array, 0, 4096);
					}
					return memoryStream.ToArray();
				} catch(Exception) {
					// A failure on a null field returns null. Any other failure falls through to
					// the base reader.
					if(reader.IsDBNull(ordinal)) {
						return null;
					}
				}
			}
			return base.ReadBinaryValue(reader, ordinal, dataType);
		}
		protected internal override string GetTableSuffix(ColumnMap<string, string> properties) {
			return null;
		}
		protected internal override object ConvertValue(object value, int size, int dataType) {
			// Values are returned unchanged, whatever their size and type code.
			return value;
		}
		protected internal override RebuildOptions CreateRebuildOptions() {
			RebuildOptions options = base.CreateRebuildOptions();
			options.SetParaNamePattern("?");
			options.SetUseLimit(false);
			options.SetUseOffset(false);
			return options;
		}
	}
}
