/*
 * Wraps a data-access layer so that a failing call can reconnect and run once more, and keeps
 * typed collections of column descriptions with case-insensitive name lookup, filtering and
 * sorting. RetryingDataAccess forwards every IDataAccess and IRelationalDataAccess call to an
 * inner layer and asks its ConnectionRecovery whether a failure calls for a reconnect.
 * ColumnCollection holds items in a SimpleList plus an upper-cased name-to-position index that is
 * built lazily and cleared by the calls that replace or remove items. Subclasses supply the key
 * name, the sort order and field lookup. ColumnInfoCollection does this for ColumnInfo and adds
 * per-column accessors, alias-aware lookup and visibility filtering.
 */
using System;
using EvdeFen.Sql;


namespace GoogleCalendarProvider
{
	/// <summary>
	/// Wraps another IDataAccess. When recovery is set, each call that fails with an exception that
	/// recovery.Q accepts is retried exactly once after a Disconnect and Connect (CommitTransaction
	/// reconnects but is not retried). The retry is not guarded, so a second failure reaches the
	/// caller. When recovery is null, calls pass straight through. The relational calls return
	/// null when the inner layer is not an IRelationalDataAccess.
	/// </summary>
	internal class RetryingDataAccess : IDataAccess, IRelationalDataAccess
	{
		/// <summary>
		/// The layer every call is forwarded to. GetDbOption, p, Disconnect, Reset and the
		/// relational calls cope with a null inner; the other methods dereference it directly.
		/// </summary>
		private IDataAccess inner;

		private ConnectionRecovery recovery;

		/// <summary>
		/// Always creates a ConnectionRecovery, so an instance built here starts on the retry path
		/// rather than the pass-through branches.
		/// </summary>
		public RetryingDataAccess(IDataConnection connection, IDataAccess inner)
		{
			this.inner = inner;
			this.recovery = new ConnectionRecovery();
		}

		public DbOption GetDbOption()
		{
			return this.inner != null ? this.inner.GetDbOption() : null;
		}

		public IDataAccess GetNext()
		{
			return this.inner;
		}

		/// <summary>Renews the inner layer's connection (Reconnector.p); with no inner layer there is nothing to renew.</summary>
		public void p(ReconnectMode mode)
		{
			if (this.inner != null)
			{
				this.inner.Disconnect();
				this.inner.Connect();
			}
		}

		public int GetIsolationLevel()
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetIsolationLevel();
				}
				catch (Exception ex)
				{
					// Q gets the exception and the inner layer and decides whether reconnecting is
					// worth trying. On false the original exception is rethrown; on true the inner
					// layer is disconnected, reconnected and asked again. The metadata and query
					// methods below follow this same shape.
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetIsolationLevel();
					}
					throw ex;
				}
			}
			return this.inner.GetIsolationLevel();
		}

		public bool GetAutoCommit()
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetAutoCommit();
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetAutoCommit();
					}
					throw ex;
				}
			}
			return this.inner.GetAutoCommit();
		}

		public CatalogInfo[] GetCatalogs()
		{
			if (this.recovery != null)
			{
				try
				{
					// Catalog, schema, table, view, column, index and procedure lookups only read,
					// so repeating them after a reconnect returns a fresh answer from the new
					// connection.
					return this.inner.GetCatalogs();
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetCatalogs();
					}
					throw ex;
				}
			}
			return this.inner.GetCatalogs();
		}

		public SchemaInfo[] GetSchemas(string catalog)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetSchemas(catalog);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetSchemas(catalog);
					}
					throw ex;
				}
			}
			return this.inner.GetSchemas(catalog);
		}

		public TableInfo[] GetTables(string catalog, string schema, string table)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetTables(catalog, schema, table);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetTables(catalog, schema, table);
					}
					throw ex;
				}
			}
			return this.inner.GetTables(catalog, schema, table);
		}

		public TableInfo[] GetViews(string catalog, string schema, string view)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetViews(catalog, schema, view);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetViews(catalog, schema, view);
					}
					throw ex;
				}
			}
			return this.inner.GetViews(catalog, schema, view);
		}

		public ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetColumns(catalog, schema, table);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetColumns(catalog, schema, table);
					}
					throw ex;
				}
			}
			return this.inner.GetColumns(catalog, schema, table);
		}

		public IndexInfo[] GetIndexes(string catalog, string schema, string table)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetIndexes(catalog, schema, table);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetIndexes(catalog, schema, table);
					}
					throw ex;
				}
			}
			return this.inner.GetIndexes(catalog, schema, table);
		}

		public SpInfo[] GetProcedures(string catalog, string schema, string proc)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetProcedures(catalog, schema, proc);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetProcedures(catalog, schema, proc);
					}
					throw ex;
				}
			}
			return this.inner.GetProcedures(catalog, schema, proc);
		}

		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string proc)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.GetProcedureParameters(catalog, schema, proc);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.GetProcedureParameters(catalog, schema, proc);
					}
					throw ex;
				}
			}
			return this.inner.GetProcedureParameters(catalog, schema, proc);
		}

		/// <summary>
		/// The query is prepared again from scratch after a reconnect, so a result set from the
		/// failed attempt is never handed back.
		/// </summary>
		public IResultSet PrepareQuery(SQLQuery query)
		{
			if (this.recovery != null)
			{
				try
				{
					return this.inner.PrepareQuery(query);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.PrepareQuery(query);
					}
					throw ex;
				}
			}
			return this.inner.PrepareQuery(query);
		}

		public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection qParams, int queryTimeout)
		{
			if (this.recovery != null)
			{
				try
				{
					// If Q accepts the failure, the same query, parameters and timeout are sent a
					// second time. A statement that changes data is therefore issued twice when
					// the first attempt failed this way.
					return this.inner.ExecuteQuery(query, qParams, queryTimeout);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (flag)
					{
						this.inner.Disconnect();
						this.inner.Connect();
						return this.inner.ExecuteQuery(query, qParams, queryTimeout);
					}
					throw ex;
				}
			}
			return this.inner.ExecuteQuery(query, qParams, queryTimeout);
		}

		public void TestConnection()
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.TestConnection();
				}
				catch (Exception ex)
				{
					// Unlike the other retries, this path only disconnects before testing again
					// and does not call Connect first.
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					this.inner.Disconnect();
					this.inner.TestConnection();
				}
			}
			else
			{
				this.inner.TestConnection();
			}
		}

		public void Connect()
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.Connect();
				}
				catch (Exception ex)
				{
					// A failed Connect is handled by disconnecting and connecting again, so
					// whatever the first attempt left open is closed first.
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					this.inner.Disconnect();
					this.inner.Connect();
				}
			}
			else
			{
				this.inner.Connect();
			}
		}

		/// <summary>
		/// Passes straight through with no recovery, because disconnecting is part of recovery
		/// itself.
		/// </summary>
		public void Disconnect()
		{
			if (this.inner != null)
			{
				this.inner.Disconnect();
			}
		}

		public void Reset()
		{
			if (this.inner != null)
			{
				this.inner.Reset();
			}
		}

		public void SetAutoCommit(bool autoCommit)
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.SetAutoCommit(autoCommit);
				}
				catch (Exception ex)
				{
					// Only this call is repeated after the reconnect. The wrapper keeps no record
					// of settings made through earlier calls and does not re-apply them.
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					this.inner.Disconnect();
					this.inner.Connect();
					this.inner.SetAutoCommit(autoCommit);
				}
			}
			else
			{
				this.inner.SetAutoCommit(autoCommit);
			}
		}

		public void BeginTransaction()
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.BeginTransaction();
				}
				catch (Exception ex)
				{
					// A transaction begun after the reconnect runs on the new connection, so
					// earlier work on the old one is not inside it.
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					this.inner.Disconnect();
					this.inner.Connect();
					this.inner.BeginTransaction();
				}
			}
			else
			{
				this.inner.BeginTransaction();
			}
		}

		public void CommitTransaction()
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.CommitTransaction();
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					// The connection is renewed, but any transaction state the old connection
					// held is not carried over, so the failure is passed to the caller.
					this.inner.Disconnect();
					this.inner.Connect();
					throw ex;
				}
			}
			else
			{
				this.inner.CommitTransaction();
			}
		}

		public void RollbackTransaction()
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.RollbackTransaction();
				}
				catch (Exception ex)
				{
					// The rollback is sent again on the new connection after a reconnect.
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					this.inner.Disconnect();
					this.inner.Connect();
					this.inner.RollbackTransaction();
				}
			}
			else
			{
				this.inner.RollbackTransaction();
			}
		}

		public void SetIsolationLevel(int level)
		{
			if (this.recovery != null)
			{
				try
				{
					this.inner.SetIsolationLevel(level);
				}
				catch (Exception ex)
				{
					bool flag = this.recovery.Q(ex, this.inner);
					if (!flag)
					{
						throw ex;
					}
					this.inner.Disconnect();
					this.inner.Connect();
					this.inner.SetIsolationLevel(level);
				}
			}
			else
			{
				this.inner.SetIsolationLevel(level);
			}
		}

		public IResultSet GetRelationalCatalogs(string name)
		{
			// A type test followed by a cast. With no relational inner layer, including a null
			// one, the result is null rather than an exception.
			return !(this.inner is IRelationalDataAccess) ? null : ((IRelationalDataAccess)this.inner).GetRelationalCatalogs(name);
		}

		public IResultSet GetRelationalUsers(string name)
		{
			return !(this.inner is IRelationalDataAccess) ? null : ((IRelationalDataAccess)this.inner).GetRelationalUsers(name);
		}

		public ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int type)
		{
			return !(this.inner is IRelationalDataAccess) ? null : ((IRelationalDataAccess)this.inner).GetForeignKeys(catalog, schema, table, type);
		}
	}

	/// <summary>
	/// Base for name-indexed collections. Items holds the order used by positions, and indexByKey
	/// maps upper-cased key names to positions in Items.
	/// </summary>
	internal abstract class ColumnCollection<tv>
	{
		protected internal SimpleList<tv> Items;

		/// <summary>
		/// Null means "rebuild on next lookup". EnsureIndex fills it, and RetainMatching,
		/// RemoveMatchingWithExtra, AddRange, Remove and InvalidateIndex clear it.
		/// </summary>
		private KeyedRows<string, int> indexByKey;

		/// <summary>
		/// Copies the array element by element into a new list, so later changes to the array do
		/// not reach the collection. A null array throws when it is enumerated.
		/// </summary>
		protected internal ColumnCollection(tv[] l)
		{
			this.Items = new SimpleList<tv>();
			foreach (tv item in l)
			{
				this.Items.Add(item);
			}
		}

		public abstract int Compare(tv t1, tv t2);

		protected internal abstract string GetKeyName(tv t);

		public int Count()
		{
			return this.Items.K();
		}

		/// <summary>
		/// One-letter aliases: g returns Count(), p() returns IsEmpty(), and p(int, string, string)
		/// forwards to RemoveMatchingWithExtra.
		/// </summary>
		public int g() { return this.Count(); }

		public bool p() { return this.IsEmpty(); }

		public void p(int matchType, string matchVal, string refColumnName) { this.RemoveMatchingWithExtra(matchType, matchVal, refColumnName); }

		/// <summary>
		/// Reorders Items in place but leaves indexByKey alone, so a name lookup after sorting can
		/// give a position from before the sort.
		/// </summary>
		public void Sort()
		{
			this.Items.Sort(new Comparison<tv>(this.Compare));
		}

		/// <summary>
		/// Keeps an item only if it passes every rule: a single failing rule drops it. A null or
		/// empty rule list leaves the collection unchanged.
		/// </summary>
		public void RetainMatching(SimpleList<FilterRule> list)
		{
			if (list != null && list.K() > 0)
			{
				SimpleList<tv> list2 = new SimpleList<tv>();
				using (ItemEnumerator<tv> enumerator = this.Items.L())
				{
					while (enumerator.MoveNext())
					{
						tv current = enumerator.Current;
						bool flag = true;
						using (ItemEnumerator<FilterRule> enumerator2 = list.L())
						{
							while (enumerator2.MoveNext())
							{
								FilterRule current2 = enumerator2.Current;
								if (!this.MatchesFilter(current, current2.G, current2.g, current2.m))
								{
									flag = false;
									break;
								}
							}
						}
						if (flag)
						{
							list2.Add(current);
						}
					}
				}
				// Items is replaced and the index cleared only when something was dropped. Same
				// count means every item was kept in its original order.
				if (list2.K() != this.Items.K())
				{
					this.Items = list2;
					this.InvalidateIndex();
				}
			}
		}

		public void RemoveMatching(int matchType, string matchVal)
		{
			this.RemoveMatchingWithExtra(matchType, matchVal, null);
		}

		/// <summary>
		/// Despite its name this keeps the items that match and drops the rest. For example,
		/// matchType 1 with "ID" keeps only items whose key equals "id" ignoring case, and
		/// matchType 6 with "ID" keeps every other item.
		/// </summary>
		public void RemoveMatchingWithExtra(int matchType, string matchVal, string refColumnName)
		{
			if (matchVal == null)
			{
				// A null match value is treated as the empty string, so the comparisons below
				// never receive null for it.
				matchVal = "";
			}
			SimpleList<tv> list = new SimpleList<tv>();
			using (ItemEnumerator<tv> enumerator = this.Items.L())
			{
				while (enumerator.MoveNext())
				{
					tv current = enumerator.Current;
					if (this.MatchesFilter(current, matchType, matchVal, refColumnName))
					{
						list.Add(current);
					}
				}
			}
			if (list.K() != this.Items.K())
			{
				this.Items = list;
				this.InvalidateIndex();
			}
		}

		public void AddRange(tv[] l)
		{
			if (l != null && l.Length > 0)
			{
				tv[] array = l;
				foreach (tv item in array)
				{
					this.Items.Add(item);
				}
			}
			// Cleared even when nothing was added. Add and SetAt do not clear it, so the
			// index can fall out of date after those calls.
			this.indexByKey = null;
		}

		public void Add(tv t)
		{
			this.Items.Add(t);
		}

		/// <summary>
		/// Clearing the index is needed here because every later position shifts down by one.
		/// </summary>
		public void Remove(tv t)
		{
			this.Items.Remove(t);
			this.indexByKey = null;
		}

		public virtual string GetExtraInfo3(int index, string key)
		{
			throw MessageFormatter.CreateError("ColumnCollection", "ExtraInfo is not implemented on ColumnCollection", new object[0]);
		}

		public virtual string GetExtraInfo2(string name, string key)
		{
			throw MessageFormatter.CreateError("ColumnCollection", "ExtraInfo is not implemented on ColumnCollection", new object[0]);
		}

		public virtual string[] ListExtraInfoNames2(int index, string key)
		{
			throw MessageFormatter.CreateError("ColumnCollection", "ExtraInfo is not implemented on ColumnCollection", new object[0]);
		}

		public virtual string[] ListExtraInfoNames3(string name)
		{
			throw MessageFormatter.CreateError("ColumnCollection", "ExtraInfo is not implemented on ColumnCollection", new object[0]);
		}

		/// <summary>
		/// Any failure while building the index or looking up counts as "not present". A null name
		/// becomes "", which is never indexed, so it yields false.
		/// </summary>
		public bool ContainsName(string name)
		{
			try
			{
				this.EnsureIndex();
				string text = (name != null) ? name.ToUpper() : "";
				return this.indexByKey.ContainsKey(text);
			}
			catch (Exception)
			{
				return false;
			}
		}

		public void InvalidateIndex()
		{
			this.indexByKey = null;
		}

		/// <summary>
		/// A null Items list counts as empty as well as a list with no elements.
		/// </summary>
		public bool IsEmpty()
		{
			return !(this.Items != null && this.Items.K() > 0);
		}

		/// <summary>
		/// Valid positions are 0 to Count()-1. The default(tv) return is reached only if an
		/// override of ThrowIndexOutOfRange returns instead of throwing.
		/// </summary>
		public tv GetAt(int index)
		{
			if (index > -1 && index < this.Items.K())
			{
				return this.Items.yO(index);
			}
			this.ThrowIndexOutOfRange(index);
			return default(tv);
		}

		public void SetAt(int index, tv t)
		{
			if (index > -1 && index < this.Items.K())
			{
				this.Items.e(index, t);
			}
			else
			{
				this.ThrowIndexOutOfRange(index);
			}
		}

		public int IndexOf(tv t)
		{
			return this.Items.IndexOf(t);
		}

		internal SimpleList<tv> GetInnerList()
		{
			return this.Items;
		}

		protected internal virtual void ThrowIndexOutOfRange(int index)
		{
			throw MessageFormatter.CreateError("Collection", "The {0} {1} out of range", new object[]
			{
				"index",
				index
			});
		}

		protected internal virtual void ThrowKeyNotFound(string key)
		{
			throw MessageFormatter.CreateError("Collection", "The key [{0}] does not exist.", new object[]
			{
				key
			});
		}

		/// <summary>
		/// Base hook for matching on a named field instead of the key. Returning null here makes
		/// type 1 fail, and type 6 succeed, whenever a field name is given.
		/// </summary>
		protected internal virtual string GetFieldValue(tv t, string matchVal)
		{
			return null;
		}

		/// <summary>
		/// Looks up by upper-cased name through the index, then reads the item at the stored
		/// position. Missing names, including null and "", go to ThrowKeyNotFound.
		/// </summary>
		protected internal tv GetByName(string name)
		{
			this.EnsureIndex();
			string text = (name != null) ? name.ToUpper() : "";
			if (this.indexByKey.ContainsKey(text))
			{
				int index = this.indexByKey.getValue(text);
				return this.Items.yO(index);
			}
			this.ThrowKeyNotFound(name);
			return default(tv);
		}

		/// <summary>
		/// Compares lower-cased names, and null sorts before any non-null name. For example,
		/// ("Orders", "items") compares "orders" with "items" and gives a positive result, while
		/// (null, "a") gives -1.
		/// </summary>
		protected internal int CompareNames(string key1, string key2)
		{
			key1 = ((key1 != null) ? key1.ToLower() : null);
			key2 = ((key2 != null) ? key2.ToLower() : null);
			int result;
			if (key1 != null)
			{
				if (key2 == null)
				{
					result = 1;
				}
				else
				{
					result = key1.CompareTo(key2);
				}
			}
			else if (key2 == null)
			{
				result = 0;
			}
			else
			{
				result = -1;
			}
			return result;
		}

		protected internal virtual bool MatchesFilter(tv t, int matchType, string matchVal, string refColumnName)
		{
			// Each case takes the value from a named field when refColumnName is given and from
			// the key name otherwise. Type 0 accepts everything, type 1 needs a case-insensitive
			// equal non-null value, type 6 accepts null or unequal values, and unknown types
			// accept nothing.
			switch (matchType)
			{
			case 0:
				return true;
			case 1:
			{
				string key3 = (refColumnName != null) ? this.GetFieldValue(t, refColumnName) : this.GetKeyName(t);
				return key3 != null && StringHelper2.EqualsIgnoreCase(key3, matchVal);
			}
			case 2:
			{
				string key2 = (refColumnName != null) ? this.GetFieldValue(t, refColumnName) : this.GetKeyName(t);
				return ConnectionStringUtil.p(key2, matchVal, true);
			}
			case 3:
			{
				string key4 = (refColumnName != null) ? this.GetFieldValue(t, refColumnName) : this.GetKeyName(t);
				return ConnectionStringUtil.r(key4, matchVal, true);
			}
			case 4:
			{
				string key5 = (refColumnName != null) ? this.GetFieldValue(t, refColumnName) : this.GetKeyName(t);
				return ConnectionStringUtil.z(key5, matchVal, true);
			}
			case 5:
			{
				string key = (refColumnName != null) ? this.GetFieldValue(t, refColumnName) : this.GetKeyName(t);
				// The argument order is reversed here: the match value goes first and the item's
				// value second.
				return ConnectionStringUtil.MW(matchVal, key);
			}
			case 6:
			{
				string key6 = (refColumnName != null) ? this.GetFieldValue(t, refColumnName) : this.GetKeyName(t);
				return key6 == null || !StringHelper2.EqualsIgnoreCase(key6, matchVal);
			}
			default:
				return false;
			}
		}

		/// <summary>
		/// Builds the name-to-position index on first use. Names are upper-cased so that lookups
		/// ignore case. Items with a null or empty name are not indexed. Every position counts,
		/// so the stored positions stay aligned with Items. Any change to Items must clear
		/// indexByKey, or stale positions will be returned.
		/// </summary>
		private void EnsureIndex()
		{
			if (this.indexByKey == null)
			{
				this.indexByKey = new KeyedRows<string, int>();
				int num = -1;
				using (ItemEnumerator<tv> enumerator = this.Items.L())
				{
					while (enumerator.MoveNext())
					{
						tv current = enumerator.Current;
						num++;
						string text = this.GetKeyName(current);
						if (!ConnectionStringUtil.IsNullOrEmpty(text))
						{
							string key = text.ToUpper();
							this.indexByKey.Put(key, num);
						}
					}
				}
			}
		}
	}

	/// <summary>
	/// ColumnInfo collection keyed by column name and sorted by catalog, schema, table and column.
	/// Lookup failures become KeywordException with SqlException messages.
	/// </summary>
	internal class ColumnInfoCollection : ColumnCollection<ColumnInfo>
	{
		public ColumnInfoCollection(ColumnInfo[] p1)
			: base(p1)
		{
		}

		public ColumnInfoCollection()
			: base(new ColumnInfo[0])
		{
		}

		public ColumnInfo GetColumnAt(int index)
		{
			return this.GetAt(index);
		}

		/// <summary>
		/// Hides the base bool ContainsName. Through this type it returns the column or throws for
		/// an unknown name; through a ColumnCollection reference it still returns true or false.
		/// </summary>
		public new ColumnInfo ContainsName(string name)
		{
			return this.GetByName(name);
		}

		public int GetOrdinalAt(int index)
		{
			return this.GetAt(index).GetOrdinal();
		}

		public int GetOrdinalByName(string name)
		{
			return this.GetByName(name).GetOrdinal();
		}

		public string GetCatalogNameAt(int index)
		{
			return this.GetAt(index).GetCatalogName();
		}

		public string GetSchemaNameAt(int index)
		{
			return this.GetAt(index).GetSchemaName();
		}

		public string GetTableNameAt(int index)
		{
			return this.GetAt(index).GetTableName();
		}

		/// <summary>
		/// Returns the column name at the position and adds nothing.
		/// </summary>
		public string Add(int index)
		{
			return this.GetAt(index).GetColumnName();
		}

		public string GetColumnNameByName(string name)
		{
			return this.GetByName(name).GetColumnName();
		}

		public string GetColumnAliasAt(int index)
		{
			return this.GetAt(index).GetColumnAlias();
		}

		public int GetDataTypeAt(int index)
		{
			return this.GetAt(index).GetDataType();
		}

		public int GetDataTypeByName(string name)
		{
			return this.GetByName(name).GetDataType();
		}

		public bool IsDbGeneratedAt(int index)
		{
			return this.GetAt(index).GetIsDbGenerated();
		}

		/// <summary>
		/// Returns GetIsOwnedByDB of the column at the position and removes nothing.
		/// </summary>
		public bool Remove(int index)
		{
			return this.GetAt(index).GetIsOwnedByDB();
		}

		public bool IsNullableAt(int index)
		{
			return this.GetAt(index).GetIsNullable();
		}

		public bool IsReadonlyAt(int index)
		{
			return this.GetAt(index).GetIsReadonly();
		}

		public bool IsReadonlyByName(string name)
		{
			return this.GetByName(name).GetIsReadonly();
		}

		public bool IsKeyAt(int index)
		{
			return this.GetAt(index).GetIsKey();
		}

		public bool IsKeyByName(string name)
		{
			return this.GetByName(name).GetIsKey();
		}

		public bool HasColumn(string key1, string key2)
		{
			return this.FindColumn(key1, key2) != null;
		}

		/// <summary>
		/// The second argument is a field name, matched ignoring case. Any name other than the four
		/// listed falls back to the table name, so "ColumnAlias" would compare table names.
		/// </summary>
		protected internal override string GetFieldValue(ColumnInfo item, string matchVal)
		{
			if (ConnectionStringUtil.EqualsIgnoreCase("CatalogName", matchVal))
			{
				return item.GetCatalogName();
			}
			if (ConnectionStringUtil.EqualsIgnoreCase("SchemaName", matchVal))
			{
				return item.GetSchemaName();
			}
			if (ConnectionStringUtil.EqualsIgnoreCase("TableName", matchVal))
			{
				return item.GetTableName();
			}
			if (ConnectionStringUtil.EqualsIgnoreCase("ColumnName", matchVal))
			{
				return item.GetColumnName();
			}
			return item.GetTableName();
		}

		public ColumnInfo FindColumn(string columnName, string refColumnName)
		{
			int num = this.FindColumnIndex(columnName, refColumnName);
			// A negative index means no match. The guarded GetAt also turns an out-of-range throw
			// into null.
			if (num <= -1)
			{
				return null;
			}
			try
			{
				return this.GetAt(num);
			}
			catch (KeywordException)
			{
				return null;
			}
		}

		public int FindColumnIndex(string columnName, string refColumnName)
		{
			return this.FindColumnIndexByAlias(null, columnName, refColumnName);
		}

		public int FindColumnIndexByAlias(string tableRefName, string columnName, string refColumnName)
		{
			try
			{
				// When a reference name is given and differs from the column name, matching is on
				// column alias; otherwise it is on column name. For example, ("ID", "CustID")
				// finds the column aliased "CustID", while ("ID", "id") finds the column named
				// "ID".
				bool flag = !ConnectionStringUtil.IsNullOrEmpty(refColumnName) && !StringHelper2.EqualsIgnoreCase(refColumnName, columnName);
				for (int i = 0; i < this.Count(); i++)
				{
					ColumnInfo columnInfo = this.GetAt(i);
					// An empty table reference matches every column; otherwise only columns whose
					// table alias equals it, ignoring case, are considered. The first match in
					// position order wins.
					if (ConnectionStringUtil.IsNullOrEmpty(tableRefName) || StringHelper2.EqualsIgnoreCase(tableRefName, columnInfo.GetTableAlias()))
					{
						if (flag)
						{
							if (StringHelper2.EqualsIgnoreCase(refColumnName, columnInfo.GetColumnAlias()))
							{
								return i;
							}
						}
						else if (columnName != null && StringHelper2.EqualsIgnoreCase(columnName, columnInfo.GetColumnName()))
						{
							return i;
						}
					}
				}
			}
			catch (Exception)
			{
			}
			// Any exception during the scan is swallowed, so -1 means either "not found" or
			// "lookup failed".
			return -1;
		}

		public ColumnInfo[] ToArray()
		{
			return this.Items.ToArray();
		}

		/// <summary>
		/// Returns a new collection and leaves this one untouched. Pseudo-columns are kept only
		/// when ColumnFilter.a accepts them for their table, and hidden columns are dropped unless
		/// showHidden is set.
		/// </summary>
		public ColumnInfoCollection FilterVisible(string tableAlias, bool showHidden, string removeExtPseudoCols)
		{
			if (tableAlias == null)
			{
				tableAlias = "";
			}
			SimpleList<ColumnInfo> list = new SimpleList<ColumnInfo>();
			try
			{
				KeyedRows<string, SimpleList<ColumnKey>> dictionary = new KeyedRows<string, SimpleList<ColumnKey>>();
				using (ItemEnumerator<ColumnInfo> enumerator = this.Items.L())
				{
					while (enumerator.MoveNext())
					{
						ColumnInfo current = enumerator.Current;
						if (ConnectionStringUtil.ParseBool(current.GetExtraInfo("IsPseudoColumn"), false))
						{
							// A pseudo-column with no table name is grouped under the alias passed
							// in, which is "" when none was given.
							string text = (current.GetTableName() != null) ? current.GetTableName() : tableAlias;
							SimpleList<ColumnKey> list2;
							// The ColumnFilter.p result is cached per upper-cased table name, so
							// it is computed once per table rather than once per column.
							if (dictionary.ContainsKey(text.ToUpper()))
							{
								list2 = dictionary.getValue(text.ToUpper());
							}
							else
							{
								list2 = ColumnFilter.p(removeExtPseudoCols, text);
								dictionary.Put(text.ToUpper(), list2);
							}
							if (!ColumnFilter.a(list2, current.GetColumnName()))
							{
								continue;
							}
						}
						if (!showHidden && current.GetIsHidden())
						{
							continue;
						}
						list.Add(current);
					}
				}
			}
			catch (Exception ex)
			{
				// Any failure while filtering, including a bad IsPseudoColumn value, is rethrown
				// as a ConnectionException carrying the original message.
				throw new KeywordException("ConnectionException", ExceptionMessages.MessageOf(ex), ex);
			}
			return new ColumnInfoCollection(list.p(typeof(ColumnInfo)));
		}

		public override string GetExtraInfo3(int index, string key)
		{
			return this.GetAt(index).GetExtraInfo(key);
		}

		public override string GetExtraInfo2(string name, string key)
		{
			return this.GetByName(name).GetExtraInfo(key);
		}

		/// <summary>
		/// The key argument is ignored; all extra-info names of the column are returned.
		/// </summary>
		public override string[] ListExtraInfoNames2(int index, string key)
		{
			return this.GetAt(index).ListExtraInfoNames();
		}

		public override string[] ListExtraInfoNames3(string name)
		{
			return this.GetByName(name).ListExtraInfoNames();
		}

		public override int Compare(ColumnInfo t1, ColumnInfo t2)
		{
			// If either side is null the two compare as equal, so null entries keep no fixed place
			// when sorting.
			if (t1 == null || t2 == null)
			{
				return 0;
			}
			int result = this.CompareNames(t1.GetCatalogName(), t2.GetCatalogName());
			if (result != 0)
			{
				return result;
			}
			result = this.CompareNames(t1.GetSchemaName(), t2.GetSchemaName());
			if (result != 0)
			{
				return result;
			}
			result = this.CompareNames(t1.GetTableName(), t2.GetTableName());
			if (result != 0)
			{
				return result;
			}
			return this.CompareNames(t1.GetColumnName(), t2.GetColumnName());
		}

		protected internal override string GetKeyName(ColumnInfo t)
		{
			return t.GetColumnName();
		}

		protected internal override void ThrowIndexOutOfRange(int index)
		{
			// With at least one column, the message names the table of the first column, which
			// GetTableNameAt(0) can safely read because position 0 exists.
			if (this.Count() > 0)
			{
				throw new KeywordException("SqlException", MessageFormatter.Format("Invalid column index [{0}] for table '{1}'.", new object[]
				{
					index,
					this.GetTableNameAt(0)
				}));
			}
			throw new KeywordException("SqlException", MessageFormatter.Format("Invalid column index [{0}]", new object[]
			{
				index
			}));
		}

		protected internal override void ThrowKeyNotFound(string key)
		{
			if (this.Count() > 0)
			{
				throw new KeywordException("SqlException", MessageFormatter.Format("Invalid column name '{0}' for table '{1}'.", new object[]
				{
					key,
					this.GetTableNameAt(0)
				}));
			}
			throw new KeywordException("SqlException", MessageFormatter.Format("Invalid column name '{0}'.", new object[]
			{
				key
			}));
		}

		protected internal override bool MatchesFilter(ColumnInfo t, int matchType, string matchVal, string refColumnName)
		{
			// Two extra match types: 1001 keeps visible columns and 1002 keeps columns that are
			// not pseudo-columns. All other types use the base rules.
			if (matchType == 1001)
			{
				return !t.GetIsHidden();
			}
			if (matchType != 1002)
			{
				return base.MatchesFilter(t, matchType, matchVal, refColumnName);
			}
			bool result;
			try
			{
				result = !ConnectionStringUtil.ParseBool(t.GetExtraInfo("IsPseudoColumn"), false);
			}
			catch (Exception)
			{
				// An IsPseudoColumn value that cannot be parsed makes the column fail type 1002
				// and so be dropped.
				result = false;
			}
			return result;
		}
	}

	/// <summary>
	/// Plain holder of a name, a value and a hint, all public and all null until set.
	/// </summary>
	internal class NameValueHint
	{
		public string Name;

		public string Value;

		public string Hint;

		public NameValueHint()
		{
		}
	}
}
