using System;
using EvdeFen.Sql;
using SharePointProvider;

namespace SharePointProvider
{
	internal class ReadOnlyQueryCommand : Command
	{
		protected internal override IResultSet ExecuteReadOnly()
		{
			// The exception is raised only when the "readonly" property is true and
			// ShouldSkipParsing returns false.
			if (base.P.GetBooleanProperty("readonly", false) && !base.P.ShouldSkipParsing())
			{
				throw ExceptionFactory.S("ExecuteException", "The read-only data source supports only SELECT queries.", new object[0]);
			}
			IDataAccess dataAccess = base.P.GetDataAccess();
			IResultSet resultSet;
			// When g is set it is executed as given; otherwise b is refreshed from I() and i is
			// sent with F as its command type.
			if (g != null)
			{
				resultSet = dataAccess.ExecuteQuery(g, N, l);
			}
			else
			{
				base.b = I();
				SQLQuery sqlQuery = new SQLQuery(i, F);
				resultSet = dataAccess.ExecuteQuery(sqlQuery, N, l);
			}
			// A null result counts as zero rows affected; the count is taken before the rows are
			// read.
			rowsAffected = ((resultSet == null) ? 0 : resultSet.GetRowsAffected());
			// b is read here, so in the path without g it is the value just assigned from I().
			InvalidateQueryCache();
			IResultSet result;
			try
			{
				// Rows are copied before the source is closed; the finally block closes the source
				// even if copying throws, and errors from Close are ignored.
				result = new EmptyResultSet((resultSet == null) ? new ItemList<IDataNode2>() : CollectRows(resultSet), rowsAffected);
			}
			finally
			{
				try
				{
					resultSet.Close();
				}
				catch (System.Exception)
				{
				}
			}
			return result;
		}

		protected internal override void PrepareReadOnly()
		{
			ReadFromCache();
			if (RewriteReadOnlyStatement())
			{
				base.b = I();
			}
		}

		protected internal override void ValidateReadOnly()
		{
			base.ValidateReadOnly();
		}

		protected internal override IResultSet CacheReadOnlyResult(IResultSet iResultSet)
		{
			iResultSet = base.CacheReadOnlyResult(iResultSet);
			TableCache issueCollectionManager = new TableCache(base.P, base.b.GetName(), i);
			// An INSERT … SELECT that returned an EmptyResultSet has its rows replaced by the
			// entries stored under "LastResultInfo", when that key is present, while its affected
			// count is kept.
			if (HasInsertSelect() && iResultSet is EmptyResultSet)
			{
				ResultCache value = base.P.GetConnectionContext();
				if (value.F("LastResultInfo"))
				{
					ItemList<IDataNode2> items = new ItemList<IDataNode2>();
					IDataNode2[] array = base.P.GetConnectionContext().v("LastResultInfo");
					if (array != null)
					{
						IDataNode2[] array2 = array;
						foreach (IDataNode2 item in array2)
						{
							items.Add(item);
						}
					}
					iResultSet = new EmptyResultSet(items, iResultSet.GetRowsAffected());
				}
			}
			// Only an EmptyResultSet is copied into the TableCache, but the new cache becomes the
			// transaction context either way.
			if (iResultSet is EmptyResultSet)
			{
				issueCollectionManager.v(new EmptyResultSet((EmptyResultSet)iResultSet));
			}
			base.P.SetTransactionContext(issueCollectionManager);
			return iResultSet;
		}

		public override bool RewriteReadOnlyStatement()
		{
			// u is built once from I() and kept for later calls.
			if (null == u)
			{
				u = base.P.BuildColumnMap(I(), null, null);
			}
			// When StatementModifier reports a change, i is passed to G before the base rewrite
			// runs.
			bool flag = new StatementModifier(base.P).Modify(i);
			if (flag)
			{
				G(i);
			}
			bool result = base.RewriteReadOnlyStatement();
			return result;
		}

		protected internal virtual bool HasInsertSelect()
		{
			bool result = i != null && i.GetInsert() != null && i.GetInsert().GetSelect() != null;
			return result;
		}

		private ItemList<IDataNode2> CollectRows(IResultSet iResultSet)
		{
			// A PagedResultSet2 hands over its own row list; any other result is read row by row.
			if (iResultSet is PagedResultSet2)
			{
				return ((PagedResultSet2)iResultSet).GetRows();
			}
			ItemList<IDataNode2> items = new ItemList<IDataNode2>();
			while (iResultSet.Next())
			{
				IDataNode2 item = DataRowFactory.C();
				ColumnInfo[] metadata = iResultSet.GetMetadata();
				for (int i = 0; i < metadata.Length; i++)
				{
					ColumnInfo columnInfo = metadata[i];
					// Each value is read by the column's own ordinal and turned into a string; for
					// example, 42 becomes "42", while a null value stays null rather than becoming
					// an empty string.
					object value = iResultSet.GetValue(columnInfo.GetOrdinal());
					string columnName = columnInfo.GetColumnName();
					string v = null;
					if (value != null)
					{
						v = value + "";
					}
					item.AddEntry(columnName, v);
				}
				items.Add(item);
			}
			return items;
		}

		private void InvalidateQueryCache()
		{
			CacheManager2 iD = base.P.GetMetadataCache();
			if (iD.queryCache != null)
			{
				iD.queryCache.n(base.b.GetName());
			}
		}

		private int rowsAffected = 0;
	}
}
