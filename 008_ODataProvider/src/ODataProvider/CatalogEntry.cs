/*
 * Caches the schemas of one catalog and passes each table, view or procedure request on to the
 * matching schema entry. Schema names go through SchemaCache.NormalizeKey, so lookups ignore case
 * and treat null like an empty name. StoreItem fills the cache and creates schema entries on
 * demand. QueryItems gathers results from one schema or from all of them, and returns null
 * whenever the cached data cannot answer the request.
 */
namespace ODataProvider
{
	using System;
	using System.Collections;

	using EvdeFen.Sql;

	internal sealed class CatalogEntry
	{
		private CatalogInfo catalogInfo;

		/// <summary>
		/// QueryItems reads this when listing schemas; SchemaCache.SetSchemasState leaves it
		/// unchanged once it is lock_Renamed.
		/// </summary>
		public CacheEnums.CacheState State;
		private StringDictionary<string, SchemaEntry> schemas;

		public CatalogEntry(CatalogInfo info)
		{
			catalogInfo = info;
			this.State = CacheEnums.CacheState.live;
			schemas = new StringDictionary<string, SchemaEntry>();
		}

		public CatalogInfo GetCatalogInfo()
		{
			return catalogInfo;
		}

		/// <summary>
		/// Returns null when no schema is cached under the normalized name; "dbo" and "DBO" find
		/// the same entry.
		/// </summary>
		public SchemaEntry FindSchema(string schema)
		{
			SchemaEntry retVal = null;
			string inx = SchemaCache.NormalizeKey(schema);
			if (schemas.ContainsKey(inx))
			{
				retVal = (SchemaEntry)schemas.e(inx);
			}
			return retVal;
		}

		public ValueList<SchemaEntry> GetSchemaEntries()
		{
			ValueList<SchemaEntry> retVal = new ValueList<SchemaEntry>();
			KeyEnumerator itor = schemas.b();
			while (itor.Dn())
			{
				string key = (string)itor.DS();
				retVal.Add((SchemaEntry)schemas.e(key));
			}
			return retVal;
		}

		public void SetTableState(string schema, CacheEnums.CacheState state)
		{
			SetSchemaStates(CacheEnums.ObjectKind.tables, state, schema);
		}

		public void SetViewState(string schema, CacheEnums.CacheState state)
		{
			SetSchemaStates(CacheEnums.ObjectKind.views, state, schema);
		}

		public void SetProcedureState(string schema, CacheEnums.CacheState state)
		{
			SetSchemaStates(CacheEnums.ObjectKind.sps, state, schema);
		}

		/// <summary>
		/// For the schemas kind, the name is the schema name and item must be a SchemaInfo. A fresh
		/// SchemaEntry is built even when the key already exists, so nothing a previous entry held
		/// is copied over.
		/// </summary>
		public void StoreItem(CacheEnums.ObjectKind kind, string schema, string name, object item)
		{
			if (CacheEnums.ObjectKind.schemas == kind)
			{
				string inx = SchemaCache.NormalizeKey(name);
				if (!schemas.ContainsKey(inx))
				{
					schemas.O(inx, new SchemaEntry((SchemaInfo)item));
				}
				else
				{
					schemas.h(inx);
					schemas.O(inx, new SchemaEntry((SchemaInfo)item));
				}
			}
			else
			{
				SchemaEntry unlockSchCacheN = null;
				String inx = SchemaCache.NormalizeKey(schema);
				if (schemas.ContainsKey(inx))
				{
					unlockSchCacheN = (SchemaEntry)schemas.e(inx);
				}
				else
				{
					// A schema not seen before gets a placeholder SchemaInfo made from this
					// catalog's name (or null) and the schema name, so the item has an entry to go
					// into.
					unlockSchCacheN = new SchemaEntry(new SchemaInfo(catalogInfo == null ? null : catalogInfo.GetCatalogName(), schema, (Hashtable)null));
					schemas.O(inx, unlockSchCacheN);
				}
				unlockSchCacheN.StoreEntry(kind, name, item);
			}
		}

		/// <summary>
		/// A null schema covers every cached schema. A null result means the cache cannot answer; a
		/// list, even an empty one, is an answer.
		/// </summary>
		public ValueList<object> QueryItems(CacheEnums.ObjectKind kind, string schema, string name)
		{
			ValueList<SchemaEntry> collectedSch = new ValueList<SchemaEntry>();
			SchemaEntry schInx;
			if (schema == null)
			{
				collectedSch.W(GetSchemaEntries());
			}
			else
			{
				schInx = FindSchema(schema);
				if (schInx != null)
				{
					collectedSch.Add(schInx);
				}
			}
			if (CacheEnums.ObjectKind.schemas == kind)
			{
				// Listing all schemas, or matching none, is answered only when State is
				// lock_Renamed.
				if ((schema == null) && (State != CacheEnums.CacheState.lock_Renamed))
				{
					return null;
				}
				if ((collectedSch.G() == 0) && (State != CacheEnums.CacheState.lock_Renamed))
				{
					return null;
				}
				ValueList<object> retVal = new ValueList<object>();
				using (ColumnEnumerator<SchemaEntry> iter = collectedSch.b())
				{
					while (iter.MoveNext())
					{
						schInx = iter.Current;
						retVal.Add(schInx.GetSchemaInfo());
					}
				}
				return retVal;
			}
			else
			{
				if ((schema == null) && (State != CacheEnums.CacheState.lock_Renamed))
				{
					return null;
				}
				if (collectedSch.G() == 0)
				{
					return null;
				}
				ValueList<object> retVal = new ValueList<object>();
				using (ColumnEnumerator<SchemaEntry> iter = collectedSch.b())
				{
					while (iter.MoveNext())
					{
						schInx = iter.Current;
						ValueList<object> tableInx = schInx.GetEntries(kind, name);
						// One schema that cannot answer makes the whole result null, so no partial
						// list is returned.
						if (tableInx == null)
						{
							return null;
						}
						retVal.W(tableInx);
					}
				}
				return retVal;
			}
		}

		private void SetSchemaStates(CacheEnums.ObjectKind kind, CacheEnums.CacheState state, string schema)
		{
			if (schema == null)
			{
				using (ColumnEnumerator<SchemaEntry> iter = GetSchemaEntries().b())
				{
					while (iter.MoveNext())
					{
						SchemaEntry sch = iter.Current;
						sch.SetState(kind, state);
					}
				}
			}
			else
			{
				SchemaEntry sch = FindSchema(schema);
				if (sch != null)
				{
					sch.SetState(kind, state);
				}
			}
		}
	}
}
