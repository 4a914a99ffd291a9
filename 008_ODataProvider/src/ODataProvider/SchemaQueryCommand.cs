/*
 * Answers metadata-only queries. When ConnectionModes.a(Q) is true and SupportSchemaOnlyQuery is
 * off, which is the default, EB returns an adapter with no rows. Its statement is a select of the
 * table's key columns, described through a new FormulaRegistry and MetadataVisitor, or the
 * original t when there is no table or no key column. In every other case ExecuteDefault runs t
 * through h().ExecuteQuery.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// MetadataQueryOperation
	/// </summary>
	internal sealed class SchemaQueryCommand : SelectExecutor
	{
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			Z();
		}
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			if (ConnectionModes.a(Q) && !ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportSchemaOnlyQuery, false))
			{
				SqlParser parser = t;
				SqlTable table = Jv();
				if (table != null && table.GetName() != null)
				{
					ColumnQueryOptions options = new ColumnQueryOptions();
					options.X = false;
					options.e = false;
					options.v = false;
					options.B = false;
					ColumnInfo[] columnInfos = azl.O(table.GetCatalog(), table.GetSchema(), table.GetName(), options);
					SqlCollection<SqlColumn> keyColumns = new SqlCollection<SqlColumn>();
					for (int i = 0; i < columnInfos.Length; i++)
					{
						// Only key columns are kept: a table with Id as its key plus Name and Date
						// yields a select of Id alone.
						if (columnInfos[i].GetIsKey())
						{
							keyColumns.Add(new SqlGeneralColumn(columnInfos[i].GetColumnName()));
						}
					}
					// With no key column, parser stays t and the original statement shapes the
					// empty result.
					if (keyColumns.Size() > 0)
					{
						SqlSelectStatement select = new SqlSelectStatement();
						select.SetColumns(keyColumns);
						select.SetTable(this.E);
						parser = new SqlParser(select);
						StringDictionary<string, ColumnResolver> resolvers = new StringDictionary<string, ColumnResolver>();
						// The resolver map is keyed by the lower-cased table name and holds every
						// column, not only the keys.
						resolvers.O(table.GetName().ToLower(), new ColumnResolver(columnInfos));
						FormulaRegistry formulas = new FormulaRegistry(azl);
						formulas.SetResolverName(null);
						formulas.BuildFromParser(parser, resolvers);
						MetadataVisitor visitor = new MetadataVisitor(azl, formulas, table.GetCatalog(), table.GetSchema(), table.GetName(), resolvers);
						parser.GetStatement().Accept(visitor);
					}
				}
				// No rows are ever returned here; the caller only receives the statement's shape.
				return new ResultSetAdapter(new ValueList<BuilderState>(), parser.GetStatement(), azl, this);
			}
			return ExecuteDefault();
		}
		/// <summary>
		/// GetMetadataQuery
		/// </summary>
		public override void Initialize(SqlParser parser)
		{
			// nothing
		}
		/// <summary>
		/// GetCachedResultSet
		/// </summary>
		protected internal override IResultSet ExecuteDefault()
		{
			IDataAccess dataAccess = h();
			// The command type and behavior come from GetCommandType and GetBehavior rather than
			// from H and Q.
			SQLQuery query = new SQLQuery(t, GetCommandType(), null, null);
			IResultSet result = dataAccess.ExecuteQuery(query, w, GetBehavior());
			return result;
		}
	}
}
