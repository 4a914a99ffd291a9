/*
 * Forms the top level of the metadata cache: one CatalogEntry per normalized catalog name, plus
 * the creation time that drives expiry. SchemaCache stores items through StoreChild, which creates
 * a catalog entry on demand. It reads them back through QueryChildren, which fans out to one
 * catalog or all of them and returns null when the cache cannot answer. State controls whether the
 * catalog list itself is served from the cache.
 */
namespace ODataProvider
{
	using EvdeFen.Sql;

	internal sealed class CatalogRegistry
	{
		/// <summary>
		/// Creation time in milliseconds; IsExpired measures the registry's age from it.
		/// </summary>
		private long createdAt;
		private StringDictionary<string, CatalogEntry> catalogs;
		public CacheEnums.CacheState State;

		public CatalogRegistry()
		{
			createdAt = ArrayHelper.CurrentTimeMillis();
			this.State = CacheEnums.CacheState.live;
			catalogs = new StringDictionary<string, CatalogEntry>();
		}
		/// <summary>
		/// A new CatalogEntry is built in both branches, so schemas held by an earlier entry under
		/// the same normalized name are not carried over.
		/// </summary>
		public void StoreCatalogs(CatalogInfo[] infos)
		{
			for (int i = 0; i < infos.Length; i++)
			{
				string key = SchemaCache.NormalizeKey(infos[i].GetCatalogName());
				if (!catalogs.ContainsKey(key))
				{
					catalogs.O(key, new CatalogEntry(infos[i]));
				}
				else
				{
					catalogs.h(key);
					catalogs.O(key, new CatalogEntry(infos[i]));
				}
			}
		}
		public CatalogEntry FindCatalog(string catalog)
		{
			CatalogEntry retVal = null;
			string key = SchemaCache.NormalizeKey(catalog);
			if (catalogs.ContainsKey(key))
			{
				retVal = (CatalogEntry)catalogs.e(key);
			}
			return retVal;
		}
		public ValueList<CatalogEntry> GetAllCatalogs()
		{
			ValueList<CatalogEntry> retVal = new ValueList<CatalogEntry>();
			KeyEnumerator itor = catalogs.b();
			while (itor.Dn())
			{
				string key = (string)itor.DS();
				retVal.Add((CatalogEntry)catalogs.e(key));
			}
			return retVal;
		}
		public void StoreChild(CacheEnums.ObjectKind kind, string catalog, string schema, string name, object item)
		{
			string key = SchemaCache.NormalizeKey(catalog);
			CatalogEntry pnew;
			if (!catalogs.ContainsKey(key))
			{
				// A catalog first seen through a child item gets a CatalogInfo that carries only
				// its name.
				pnew = new CatalogEntry(new CatalogInfo(catalog, null));
				catalogs.O(key, pnew);
			}
			else
			{
				pnew = (CatalogEntry)catalogs.e(key);
			}
			pnew.StoreItem(kind, schema, name, item);
		}
		public ValueList<object> QueryChildren(CacheEnums.ObjectKind kind, string catalog, string schema, string name)
		{
			ValueList<CatalogEntry> collectedCats = new ValueList<CatalogEntry>();
			CatalogEntry catInx;
			if (catalog == null)
			{
				collectedCats.W(GetAllCatalogs());
			}
			else
			{
				catInx = FindCatalog(catalog);
				if (catInx != null)
				{
					collectedCats.Add(catInx);
				}
			}
			if (CacheEnums.ObjectKind.catalogs == kind)
			{
				// With a null catalog, the full list is served only when State is lock_Renamed, so
				// SchemaCache.GetCatalogs gets null until then. For child kinds, finding no
				// catalog always yields null.
				if (catalog == null && (State != CacheEnums.CacheState.lock_Renamed))
				{
					return null;
				}
				if (collectedCats.G() == 0 && (State != CacheEnums.CacheState.lock_Renamed))
				{
					return null;
				}
				ValueList<object> retVal = new ValueList<object>();
				using (ColumnEnumerator<CatalogEntry> iter = collectedCats.b())
				{
					while (iter.MoveNext())
					{
						catInx = iter.Current;
						retVal.Add(catInx.GetCatalogInfo());
					}
				}
				return retVal;
			}
			else
			{
				if (catalog == null && (State != CacheEnums.CacheState.lock_Renamed))
				{
					return null;
				}
				if (collectedCats.G() == 0)
				{
					return null;
				}
				ValueList<object> retVal = new ValueList<object>();
				using (ColumnEnumerator<CatalogEntry> iter = collectedCats.b())
				{
					while (iter.MoveNext())
					{
						catInx = iter.Current;
						ValueList<object> schemaInx = catInx.QueryItems(kind, schema, name);
						// A null from any catalog aborts the whole query instead of returning a
						// partial list.
						if (schemaInx == null)
						{
							return null;
						}
						retVal.W(schemaInx);
					}
				}
				return retVal;
			}
		}
		/// <summary>
		/// Age strictly above intervalSecs seconds counts as expired, and a negative creation time
		/// never expires. With intervalSecs 60, an age of 60001 ms gives 60001 &gt; 60000, which is
		/// true; at exactly 60000 ms the result is still false.
		/// </summary>
		public bool IsExpired(int intervalSecs)
		{
			if (createdAt < 0)
			{
				return false;
			}
			long inx = ArrayHelper.CurrentTimeMillis() - createdAt;
			return inx > intervalSecs * 1000;
		}
	}
}
