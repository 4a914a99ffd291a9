/*
 * Holds one schema's cached tables, views and procedures in three stores keyed by normalized name,
 * each with its own CacheState. StoreEntry files an item in the store for its kind. GetEntries
 * reads items back through Collect, whose answer depends on that kind's state. SetState changes a
 * state unless it is already lock_Renamed.
 */
namespace ODataProvider
{
	using EvdeFen.Sql;

	internal sealed class SchemaEntry
	{
		private CacheEnums.CacheState tableState;
		private CacheEnums.CacheState viewState;
		private CacheEnums.CacheState procedureState;
		private SchemaInfo schemaInfo;
		private StringDictionary<string, object> tables;
		private StringDictionary<string, object> views;
		private StringDictionary<string, object> procedures;

		internal SchemaEntry(SchemaInfo info)
		{
			this.schemaInfo = info;
			this.tableState = CacheEnums.CacheState.live;
			this.viewState = CacheEnums.CacheState.live;
			this.procedureState = CacheEnums.CacheState.live;
			tables = new StringDictionary<string, object>();
			views = new StringDictionary<string, object>();
			procedures = new StringDictionary<string, object>();
		}
		/// <summary>
		/// An existing key is removed before the store call, so the item is always added under a
		/// key that is absent at that moment.
		/// </summary>
		private static void Store(string name, object item, StringDictionary<string, object> store)
		{
			string key = SchemaCache.NormalizeKey(name);
			if (store.ContainsKey(key))
			{
				store.Remove(key);
				store.s(key, item);
			}
			else
			{
				store.s(key, item);
			}
		}
		/// <summary>
		/// A null name gathers every item, but that list is returned only when state is
		/// lock_Renamed. A named lookup that finds nothing yields null, unless the state is
		/// lock_Renamed, in which case an empty list comes back. Null tells callers the cache
		/// cannot answer.
		/// </summary>
		private static ValueList<object> Collect(CacheEnums.CacheState state, string name, StringDictionary<string, object> store)
		{
			ValueList<object> retVal = new ValueList<object>();
			if (name == null)
			{
				KeyEnumerator itor = store.i();
				while (itor.Dn())
				{
					retVal.Add(store.r(itor.DS()));
				}
			}
			else
			{
				string key = SchemaCache.NormalizeKey(name);
				if (store.ContainsKey(key))
				{
					retVal.Add(store.r(key));
				}
			}
			if (name == null && (state != CacheEnums.CacheState.lock_Renamed))
			{
				return null;
			}
			if (retVal.G() == 0 && (state != CacheEnums.CacheState.lock_Renamed))
			{
				return null;
			}
			return retVal;
		}
		public SchemaInfo GetSchemaInfo()
		{
			return this.schemaInfo;
		}
		/// <summary>
		/// lock_Renamed is final: once a kind is in it, further calls leave it unchanged. Kinds
		/// other than tables, views and sps are ignored.
		/// </summary>
		public void SetState(CacheEnums.ObjectKind kind, CacheEnums.CacheState state)
		{
			if (CacheEnums.ObjectKind.tables == kind)
			{
				if (this.tableState != CacheEnums.CacheState.lock_Renamed)
				{
					this.tableState = state;
				}
			}
			else if (CacheEnums.ObjectKind.views == kind)
			{
				if (this.viewState != CacheEnums.CacheState.lock_Renamed)
				{
					this.viewState = state;
				}
			}
			else if (CacheEnums.ObjectKind.sps == kind)
			{
				if (this.procedureState != CacheEnums.CacheState.lock_Renamed)
				{
					this.procedureState = state;
				}
			}
		}
		public void StoreEntry(CacheEnums.ObjectKind kind, string name, object item)
		{
			if (CacheEnums.ObjectKind.tables == kind)
			{
				Store(name, item, tables);
			}
			else if (CacheEnums.ObjectKind.views == kind)
			{
				Store(name, item, views);
			}
			else if (CacheEnums.ObjectKind.sps == kind)
			{
				Store(name, item, procedures);
			}
		}
		/// <summary>
		/// Any other kind, including schemas, returns null.
		/// </summary>
		public ValueList<object> GetEntries(CacheEnums.ObjectKind kind, string name)
		{
			if (CacheEnums.ObjectKind.tables == kind)
			{
				return Collect(this.tableState, name, tables);
			}
			else if (CacheEnums.ObjectKind.views == kind)
			{
				return Collect(this.viewState, name, views);
			}
			else if (CacheEnums.ObjectKind.sps == kind)
			{
				return Collect(this.procedureState, name, procedures);
			}
			return null;
		}
	}
}
