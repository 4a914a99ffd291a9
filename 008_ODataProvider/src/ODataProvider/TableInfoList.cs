namespace ODataProvider
{
	using System;
	
	/// <summary>
	/// Contains a list of table instances. 
	/// </summary>
	internal class TableInfoList : ObjectListBase<EvdeFen.Sql.TableInfo>
	{
		// Constructors
		/// <summary>Construct with the specified tables.</summary>
		public TableInfoList(EvdeFen.Sql.TableInfo[] tables) : base(tables) {}
		
		/// <summary>Construct the empty collection.</summary>
		public TableInfoList() : base(new EvdeFen.Sql.TableInfo[0]) {}
		
		// Accessors
		/// <summary>Get the TableInfo at the specified index.</summary>
		public EvdeFen.Sql.TableInfo GetTableInfo(int index)
		{
			return base.h(index);
		}
		
		public EvdeFen.Sql.TableInfo GetTableInfoByName(string tableName)
		{
			return this.q(tableName);
		}
		
		/// <summary>Get the Catalog Name at the specified index.</summary>
		public string GetCatalogNameAt(int index)
		{
			return base.h(index).GetCatalogName();
		}
		
		/// <summary>Get the Schema Name at the specified index.</summary>
		public string GetSchemaNameAt(int index)
		{
			return base.h(index).GetSchemaName();
		}
		
		/// <summary>Get the Table Name at the specified index.</summary>
		public string GetTableNameAt(int index)
		{
			return base.h(index).GetTableName();
		}
		
		/// <summary>Get the list of tables.</summary>
		public EvdeFen.Sql.TableInfo[] ToArray()
		{
			return g.O();
		}
		
		/// <summary>Get the index of the matching table in the list.</summary>
		/// <returns>Index of the table, or -1 if the table was not found.</returns>
		public int IndexOf(string catalogName, string schemaName, string tableName)
		{
			// The probe carries only the three name parts, so the match ignores every other field
			// of the listed tables.
			int   count = this.e();
			EvdeFen.Sql.TableInfo table = new EvdeFen.Sql.TableInfo(catalogName, schemaName, tableName, null, null, null, false, null);
			
			for (int ndx = 0; ndx < count; ndx++)
			{
				// A table that throws while being read or compared is skipped, so the scan goes on
				// to the next index.
				try
				{
					// get the table from the list
					EvdeFen.Sql.TableInfo tableInList = GetTableInfo(ndx);
					
					// if it matches what we're looking for, return the index
					if (CompareTables(table, tableInList) == 0)
					{
						return ndx;
					}
				}
				catch (Exception)
				{
				}
			}
			
			// -1 means no table matched all three names, and also covers an empty list.
			return -1;
		}
		
		public override string GetExtraInfo7(int index, string propertyName)
		{
			return base.h(index).GetExtraInfo(propertyName);
		}
		
		public override string GetExtraInfo6(string nameString, string propertyName)
		{
			return this.q(nameString).GetExtraInfo(propertyName);
		}
		
		public override string[] ListExtraInfoNames6(int index, string propertyName)
		{
			return base.h(index).ListExtraInfoNames();
		}
		
		public override string[] ListExtraInfoNamesByName(string nameString)
		{
			return this.q(nameString).ListExtraInfoNames();
		}
		
		/// <summary>
		/// Orders by catalog, then schema, then table name; the first part that differs decides the
		/// result.
		/// </summary>
		public override int CompareTables(EvdeFen.Sql.TableInfo one, EvdeFen.Sql.TableInfo other)
		{
			// A null on either side counts as equal, so IndexOf returns the index of a null entry
			// in the list.
			if (one == null || other == null)
			{
				return 0;
			}
			
			// compare the catalog names
			int cmp = V(one.GetCatalogName(), other.GetCatalogName());
			if (cmp != 0)
			{
				return cmp;
			}
			
			// compare the schema names
			cmp = V(one.GetSchemaName(), other.GetSchemaName());
			if (cmp != 0)
			{
				return cmp;
			}
			
			// and finally compare the table names
			return V(one.GetTableName(), other.GetTableName());
		}
		
		protected internal override string GetTableNameOf(EvdeFen.Sql.TableInfo ti)
		{
			return ti.GetTableName();
		}
		
		/// <summary>
		/// An unknown component falls back to the table name, so a caller never gets an error for a
		/// bad component name.
		/// </summary>
		protected internal override string GetFieldValue(EvdeFen.Sql.TableInfo ti, string nameComponent)
		{
			if(StringHelper.EqualsIgnoreCase("CatalogName", nameComponent)) {
				return ti.GetCatalogName();
			} else if(StringHelper.EqualsIgnoreCase("SchemaName", nameComponent)) {
				return ti.GetSchemaName();
			} else if(StringHelper.EqualsIgnoreCase("TableName", nameComponent)) {
				return ti.GetTableName();
			} else if(StringHelper.EqualsIgnoreCase("InternalTableName", nameComponent)) {
				// InternalTableName is read from the extra info rather than from a fixed field.
				return ti.GetExtraInfo("InternalTableName");
			}

			return ti.GetTableName();
		}
		
		protected internal override bool IsVisible(EvdeFen.Sql.TableInfo ti, int context, string where, string propertyName)
		{
			
			// In context 1001 only the hidden flag decides visibility; the where clause and
			// property are not consulted.
			if(context == 1001) {
				return !ti.GetIsHidden();
			}
			
			// A TableName filter also matches on a non-empty internal name, so a table can be
			// found under either name.
			if(propertyName != null && propertyName.Equals("TableName")) {
				string internalTableName = ti.GetExtraInfo("InternalTableName");
				if(internalTableName != null && internalTableName.Length > 0) {
					if(base.IsVisible(ti, context, where, "InternalTableName")) {
						return true;
					}
				}
			}
			

			return base.IsVisible(ti, context, where, propertyName);
		}
		
		protected internal override void ThrowInvalidIndex(int index)
		{
			throw new CompileException("SqlException", ErrorFactory2.Format("Invalid table index [{0}].", new object[] { index }));
		}
		
		protected internal override void ThrowInvalidTableName(string name)
		{
			throw new CompileException("SqlException", ErrorFactory2.Format("Invalid table name '{0}'", new object[] { name }));
		}
	}
}
