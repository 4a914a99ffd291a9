/*
 * Serves a select marked as from-last out of rows held in azl.EE()'s metadata store. EM finds the
 * table's ColumnResolver by lower-cased name and checks the first cached row. If any selected
 * column is absent from that row, EM rebuilds the select with a WHERE clause matching that row's
 * values, clears the from-last flag and passes the reparsed statement to a. EB then answers from
 * the cached rows through ResultSetAdapter, or defers to the base class when nothing was rebuilt.
 * columnsMissing carries that decision from EM to EB, so EM must run first.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// SelectFromLastOperation
	/// </summary>
	internal sealed class FilteredSelectCommand : CachedCommand
	{
		/// <summary>
		/// Stays false unless a from-last select finds at least one selected column missing from
		/// the first cached row.
		/// </summary>
		private bool columnsMissing = false;
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			base.EM();
			Ep();
			ColumnResolver resolver = null;
			string name = E == null ? null : E.GetName();
			if (azn != null && name != null)
			{
				// The name is lower-cased before lookup, so table names match regardless of case.
				string key = name.ToLower();
				if (azn.ContainsKey(key))
				{
					resolver = azn.e(key);
				}
			}
			SqlQueryStatement select = t.GetSelect();
			if (select != null && select.GetFromLast())
			{
				ValueList<BuilderState> rows = GetCachedRows();
				// No store, a null list or an empty list leaves the statement unchanged and
				// columnsMissing false.
				if (rows != null && (rows.G() > 0))
				{
					BuilderState lastRow = rows.Cy(0);
					// A missing resolver raises "table not found".
					if (resolver != null)
					{
						foreach (SqlColumn column in t.GetSelect().GetColumns())
						{
							// The scan stops at the first missing column, since one miss is enough
							// to trigger the rebuild.
							if (lastRow.Dk(column.GetColumnName()) == null)
							{
								columnsMissing = true;
								break;
							}
						}
						if (columnsMissing)
						{
							SqlParser parser = BuildLastSelect(name, resolver, lastRow);
							SqlBuilder builder = SqlBuilder.CreateBuilder();
							// From-last is cleared before building, so the rebuilt text is an
							// ordinary select carrying the new criteria.
							select.SetFromLast(false);
							builder.SetStatement(select);
							builder.SetCriteria(parser.GetSelect().GetCriteria());
							a(SqlParser.Parse(builder.Build()));
						}
					}
					else
					{
						throw new CompileException("", ErrorFactory2.Format("The table '{0}' was not found in the metadata database.", new object[]{name}));
					}
				}
			}
		}
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			if (columnsMissing == false)
			{
				// When nothing was rebuilt, the base class produces the result unchanged.
				return base.EB();
			}
			MetadataStore store = azl.EE();
			ValueList<BuilderState> rows;
			if (store != null)
			{
				rows = GetCachedRows();
			}
			else
			{
				// Without a store, the adapter still gets the rebuilt statement but receives zero
				// rows.
				rows = new ValueList<BuilderState>();
			}
			SqlParser parser = base.a();
			return new ResultSetAdapter(rows, parser.GetStatement(), azl, this);
		}
		private ValueList<BuilderState> GetCachedRows()
		{
			string tableName = this.E == null ? null : this.E.GetName();
			MetadataStore store = azl.EE();
			if (store == null)
			{
				return null;
			}
			// When E is set and StringHelper.GD(tableName) is false, rows are fetched by table
			// name; otherwise store.W() supplies them.
			if (this.E != null && !StringHelper.GD(tableName))
			{
				ValueList<BuilderState> rows  = store.G(tableName);
				return rows ;
			}
			return store.W();
		}
		/// <summary>
		/// GetLastSelectStatement
		/// </summary>
		private static SqlParser BuildLastSelect(string tableName, ColumnResolver resolver, BuilderState row)
		{
			CamlStringBuilder sql = new CamlStringBuilder();
			// Example: table T, with Id flagged (type code 2, value 5) and Name flagged (value
			// O'Brien), gives SELECT * FROM [T] WHERE [Id] = 5 AND [Name] = 'O''Brien'.
			sql.vQ("SELECT * FROM [").vQ(tableName).vQ("] WHERE ");
			bool first = true;
			for (int i = 0; i < resolver.e(); i++)
			{
				// Only positions where resolver.gi(i) is true add a condition; first keeps AND
				// from appearing before the first one.
				if (resolver.gi(i))
				{
					if (!first)
					{
						sql.vQ(" AND ");
					}
					string name = resolver.i(i);
					sql.vQ("[").vQ(name).vQ(row.Dk(name) == null ? "] IS NULL" : "] = ");
					bool quoted;
					// The listed type codes are written bare; every other code is wrapped in
					// single quotes and escaped.
					switch (resolver.ge(i))
					{
					case 2:
					case 3:
					case 7:
					case 8:
					case 10:
					case 11:
					case 12:
					case 15:
						quoted = false;
						break;
					default:
						quoted = true;
						break;
					}
					if (!quoted || row.Dk(name) == null)
					{
						sql.vQ(row.Dk(name));
					}
					else
					{
						sql.vQ("'").vQ(EscapeLiteral(row.Dk(name))).vQ("'");
					}
					first = false;
				}
			}
			SqlParser parser = SqlParser.Parse(sql.ToString());
			return parser;
		}
		private static string EscapeLiteral(object value)
		{
			// Doubling each quote keeps a value such as O'Brien a single literal, O''Brien. A null
			// value yields null.
			return value == null ? null : value.ToString().Replace("'", "''");
		}
	}
}
