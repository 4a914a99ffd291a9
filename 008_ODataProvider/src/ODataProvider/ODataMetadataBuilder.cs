/*
 * Builds column metadata rows for OData entity sets, single entity types and navigation-property
 * views from the service's metadata model, and pushes each row through the context. PopulateSchema
 * reads connection options and sends the metadata request, then loads table renames and picks what
 * to describe from NavigationName and RelationName. The Process methods walk the model's caches
 * and call AddColumns, which emits base types before derived ones. Column builders fill a list
 * that SaveColumnMetadata writes out one row at a time. UsedNames is shared state that keeps
 * column names unique within one table and must be cleared between tables.
 */
using System;
using System.IO;
namespace ODataProvider {
class ODataMetadataBuilder : ODataRequestBuilder, ConnectionCommandBase {
	/// <summary>
	/// Initialize runs before PopulateSchema, which relies on Connection, Context and RequestData
	/// being ready.
	/// </summary>
	public void Execute(CommandArguments args) {
		Initialize(args);
		PopulateSchema(args);
	}
	public void PopulateSchema(CommandArguments args) {
		TableName=args.GetVariable("tablename");
		bool allowResourceUrl;
		EvdeFen.Sql.TableInfo table;
		SessionOperation operation;
		bool isNavigationTable;
		string tableHref, parentName;
		EvdeFen.Sql.TableInfo[] tables;
		EvdeFen.Sql.TableInfo tableInfo;
		QueryNode model;
		// An empty EntitySetName falls back to the table name. IncludeLinkedColumns is only read
		// from the connection while it is still true, so the property can turn linked columns off
		// but cannot turn them on once the field is false.
		if(EntitySetName.Equals(""))EntitySetName=TableName;ResultRows.Clear();allowResourceUrl=Connection.GetBoolProperty("AllowResourceUrl",false);if(IncludeLinkedColumns)IncludeLinkedColumns=Connection.GetBoolProperty("IncludeLinkedColumns",IncludeLinkedColumns);
		RequestData.PutValue("allowresourceurl",allowResourceUrl?"true":"false");table=null;
		// If the first property leaves NavigationAsViews false, a second, differently spelled
		// property name is read as a fallback that can still turn it on.
		NavigationAsViews=Connection.GetBoolProperty("NavigationPropertiesAsViews",NavigationAsViews);SupportsExpand=Connection.GetBoolProperty("SupportsExpand",SupportsExpand);if(!NavigationAsViews)NavigationAsViews=Connection.GetBoolProperty("NavigationProperitesAsViews",false);
		// Table info is looked up only when there is a table name and either navigation views or
		// resource URLs are enabled. Otherwise table stays null and the entity-set branch below
		// runs with no resource-URL data from the table.
		if(!(StringHelper.IsNullOrEmpty(TableName)||(!NavigationAsViews&&!allowResourceUrl)))table=ColumnProvider.Y(args,args.GetVariable("tablename"),true);operation=new SessionOperation();isNavigationTable=false;
		// Navigation tables are marked by a TableKind of navigation_set or navigation_single,
		// compared without case. For them the request is sent as it stands and the entity-specific
		// dispatch below is skipped.
		if(table!=null&&(StringHelper.EqualsIgnoreCase(table.GetExtraInfo("other:TableKind"),"navigation_set")||StringHelper.EqualsIgnoreCase(table.GetExtraInfo("other:TableKind"),"navigation_single"))) {
			isNavigationTable=true;tableHref=table.GetExtraInfo("other:TableHref");parentName=TextHelper.Substring(tableHref,0,tableHref.LastIndexOf('/'));parentName=TextHelper.Substring(parentName,parentName.LastIndexOf('/')+1);args.CallWithInput(operation,RequestData);
		} else {
			// The entity set is only added to the request when it differs from the table name, so
			// a plain table request carries no extra entityset value.
			if(TableName!=null&&!TableName.Equals(EntitySetName))RequestData.PutValue("entityset",EntitySetName);
			// The service URL is copied only when resource URLs are allowed. Feed data is attached
			// only if the table itself is flagged IsResourceURL, and is removed otherwise so a
			// value from an earlier call does not leak into this request.
			if(allowResourceUrl) {RequestData.PutValue("_odataserviceurl",Connection.GetConnectionProperty("_odataserviceurl"));isResourceUrl=table!=null&&StringHelper.ToBool(table.GetExtraInfo("other:IsResourceURL"),false);if(isResourceUrl)RequestData.PutValue("_odatatablefeeddata",Connection.GetConnectionProperty("_odatatablefeeddata"));else RequestData.Remove("_odatatablefeeddata");}
			args.CallWithInput(operation,RequestData);
		}
		// The size settings must be read here, before any column is built, because CreateColumn
		// passes them into GetColumnSize.
		columnSize=Connection.GetConnectionProperty("ColumnSize");defaultColumnSize=Connection.GetConnectionProperty("DefaultColumnSize");if(!StringHelper.IsNullOrEmpty(TableName))LoadTableRenames();
		// Builds ColumnRenames from every table whose TableRealName differs from its exposed name,
		// ignoring case. Any failure here is swallowed, so a failed table listing just leaves the
		// renames empty.
		try {tables=Connection.GetTables(Context.GetVariable("catalogname"),Context.GetVariable("schemaname"),null);
		foreach(EvdeFen.Sql.TableInfo current in tables) { tableInfo=current;
			if(!(StringHelper.IsNullOrEmpty(tableInfo.GetExtraInfo("other:TableRealName"))||StringHelper.EqualsIgnoreCase(tableInfo.GetExtraInfo("other:TableRealName"),tableInfo.GetTableName())))ColumnRenames.O(tableInfo.GetExtraInfo("other:TableRealName"),tableInfo.GetTableName());
		}
		} catch(System.Exception) { }
		// The session model is only read after the request has been sent by CallWithInput above.
		Context.GetWorkItem().SetReadOnly(true);model=operation.GetSession();
		// Dispatch: with neither name set, every entity set is described. With both names set on a
		// non-navigation table, a single entity type is described. With only RelationName set, a
		// single entity set is described. NavigationName without RelationName matches none of
		// these branches.
		if(StringHelper.IsNullOrEmpty(NavigationName) && StringHelper.IsNullOrEmpty(RelationName))ProcessEntitySets(model, args);
		else if(!(isNavigationTable||StringHelper.IsNullOrEmpty(NavigationName)||StringHelper.IsNullOrEmpty(RelationName)))ProcessEntity(model, args, NavigationName, RelationName, null);
		else if(!(isNavigationTable||StringHelper.IsNullOrEmpty(RelationName)))ProcessEntitySet(model, args, RelationName);
		// Navigation-property views are emitted in addition to whatever the dispatch above
		// produced, whenever NavigationAsViews is on.
		if(NavigationAsViews)BuildEntityColumns(model, args);
		// The detected OData version is stored once, from the model's Rank, and later calls keep
		// the first value.
		if(StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("_DetectedODataVersion")))Connection.SetConnectionProperty("_DetectedODataVersion", ""+(model.Rank));
	}
	/// <summary>
	/// Maps the last path segment of each table's href to the table name. For example "svc/Orders/"
	/// loses its trailing slash to become "svc/Orders", and then "Orders" is mapped to the table's
	/// name. Unlike the rename pass in PopulateSchema, errors here are rethrown wrapped in a
	/// ClientException.
	/// </summary>
	private void LoadTableRenames() {
		try {EvdeFen.Sql.TableInfo[] tables=Connection.GetTables(Connection.GetCatalogName(),Connection.GetSchemaName(),null);
		foreach(EvdeFen.Sql.TableInfo table in tables) {
				string href=table.GetExtraInfo("other:TableHref");
			
				if(!StringHelper.IsNullOrEmpty(href)) {
					// The trailing slash is stripped first so that the segment taken on the next
					// line is not empty.
					if(href.LastIndexOf('/')==href.Length-1)href=TextHelper.Substring(href,0,href.Length-1);
					if(href.LastIndexOf('/')>-1&&href.LastIndexOf('/')!=href.Length-1)href=TextHelper.Substring(href,href.LastIndexOf('/')+1);
					TableRenames.O(href,table.GetTableName());
				}
			}
		
		} catch(System.Exception ex) {throw new ClientException(ex);
		}
	}
	/// <summary>
	/// Emits one table per association set in each cache, using the set's Parent as the entity
	/// type. The Id and Etag columns are saved ahead of the type's own columns so they claim those
	/// names first. UsedNames is cleared after each set so names only need to be unique within one
	/// table.
	/// </summary>
	protected internal virtual void ProcessEntitySets(QueryNode model, CommandArguments args) {
		if(model==null)return;
		foreach(MetadataCache cache in model.Items) {
			foreach(ColumnInfo3 entitySet in 				cache.AssociationSets) {
				if(UseIdUrl)AddIdColumn(entitySet.Parent.Name, entitySet.Name, entitySet.Parent.Description);
				if(UseETags)AddEtagColumn(entitySet.Parent.Name, entitySet.Name, entitySet.Parent.Description);
				AddColumns(model,args, entitySet.Name, entitySet.Parent, cache, entitySet, entitySet.Parent.Name);
				UsedNames.Clear();
			}
		}
	}
	/// <summary>
	/// Looks up the entity type by its bare name, then by its name qualified with the cache
	/// namespace. The first cache that matches is used and the search stops, so later caches are
	/// never consulted.
	/// </summary>
	private void ProcessEntity(QueryNode model, CommandArguments args, string navigationName, string relationName, ColumnInfo3 entitySetInfo) {
		if(model==null)return;
		foreach(MetadataCache cache in model.Items) {
			TableSchema schema=null;
			if(cache.Entities.ContainsKey(navigationName))schema = cache.Entities.e(navigationName);
			else if(cache.Entities.ContainsKey(cache.Namespace+"."+navigationName))schema = cache.Entities.e(cache.Namespace+"."+navigationName);
			if(schema != null) {
				if(UseIdUrl)AddIdColumn(navigationName, relationName, schema.Description);
				if(UseETags)AddEtagColumn(navigationName, relationName, schema.Description);
				AddColumns(model, args, relationName, schema, cache, entitySetInfo, schema.Name);
				UsedNames.Clear();
				break;
			}
		}
	}
	/// <summary>
	/// Finds the first association set whose name equals relationName, ignoring case. It then uses
	/// that set's Caption as the entity name for the Id, Etag and regular columns.
	/// </summary>
	private void ProcessEntitySet(QueryNode model, CommandArguments args, string relationName) {
		if(model==null)return;
		foreach(MetadataCache cache in model.Items) {
			ColumnInfo3 match = null;
			foreach(ColumnInfo3 entitySet in cache.AssociationSets) {
				if(StringHelper.EqualsIgnoreCase(entitySet.Name, relationName)) {
					match = entitySet;
					break;
				}
			}
			if(match!=null) {
				if(UseIdUrl)AddIdColumn(match.Caption, relationName, match.Parent.Description);
				if(UseETags)AddEtagColumn(match.Caption, relationName, match.Parent.Description);
				AddColumns(model, args, relationName, match.Parent, cache, match, match.Caption);
				UsedNames.Clear();
				break;
			}
		}
	}
	/// <summary>
	/// When the type has a base (Path), the first cache that resolves it is used and AddColumns
	/// recurses into it. Inherited columns are therefore emitted before the derived type's own
	/// columns, and every level shares the same UsedNames.
	/// </summary>
	protected internal virtual void AddColumns(QueryNode model, CommandArguments args, string entitySet, TableSchema schema, MetadataCache cache, ColumnInfo3 entitySetInfo, string entityName) {
			if(!(StringHelper.IsNullOrEmpty(schema.Path))) {
				foreach(MetadataCache item in model.Items) {
					TableSchema baseSchema=ODataRequestBuilder.ResolveEntityDefinition(item, schema.Path);
					if(baseSchema!=null) {
						AddColumns(model, args, entitySet, baseSchema, cache, entitySetInfo, entityName);
						break;
					}
				}
			}
			AddColumnSet(model, entitySet, schema, cache, entitySetInfo, entityName);
		}
	/// <summary>
	/// Each top-level property gets a fresh visited map, so a complex type can be expanded again
	/// under a different property. Columns are collected in a list first and saved afterwards so
	/// that key columns can be placed by InsertColumn.
	/// </summary>
	protected internal virtual void AddColumnSet(QueryNode model, string entitySet, TableSchema schema, MetadataCache cache, ColumnInfo3 entitySetInfo, string entityName) {
		ValueList<ColumnMetadata> columns = new ValueList<ColumnMetadata>();
		foreach(SortInfo property in schema.Columns)AddNestedProperty(columns, model, entitySet, schema, property, "", "", true, ResolveTableName(ODataRequestBuilder.TruncateToMaxLength(entitySet)), new StringDictionary<string, bool>(), entityName);
		if(IncludeLinkedColumns)foreach(SortableEntry relation in schema.Relations)AddEntityColumn(columns, model, relation, entitySet, schema, entitySetInfo);
		ColumnEnumerator<ColumnMetadata> columnEnumerator=columns.b();
		try {while(columnEnumerator.MoveNext())SaveColumnMetadata(columnEnumerator.Current);}
		finally {if(columnEnumerator!=null)((IDisposable)columnEnumerator).Dispose();}
		// This runs at each inheritance level through AddColumns. The UsedNames checks in
		// AddPseudoColumns keep the pseudo columns from being emitted twice for one table.
		AddPseudoColumns(StripNamespace(entityName),cache.Namespace,entitySet);
	}
	/// <summary>
	/// Emits one view per relation of every entity set, named after the set and the relation. For
	/// example, set "Customers" with relation "Orders" gives "Customers_Orders", which is then
	/// truncated and, with UseSimpleNames, passed through the connection's name conversion.
	/// </summary>
	protected internal virtual void BuildEntityColumns(QueryNode model, CommandArguments args) {
		bool useSimpleNames=Connection.GetBoolProperty("UseSimpleNames",false);
		foreach(MetadataCache cache in model.Items) {
			foreach(ColumnInfo3 entitySet in 			cache.AssociationSets) {
				foreach(SortableEntry relation in entitySet.Parent.Relations) {
					string viewName=ResolveTableName(entitySet.Name)+"_"+relation.SortName;
					viewName=ODataRequestBuilder.TruncateToMaxLength(useSimpleNames?StringHelper.bf(viewName):viewName);ValueList<ColumnMetadata> columns=new ValueList<ColumnMetadata>();
					// The target type is resolved with the relation's Category as its namespace,
					// falling back to the parent's namespace, and the relation is skipped if no
					// type is found. Base-type columns are collected before the target's own
					// properties.
					TableSchema target=FindEntityType(model,relation,!StringHelper.IsNullOrEmpty(relation.Category)?relation.Category:entitySet.Parent.Description);if(target==null)continue;CollectNestedColumns(columns, model,entitySet.Name, target, null, "", "", true, viewName, new StringDictionary<string, bool>(), target.Name);
					foreach(SortInfo property in target.Columns)AddNestedProperty(columns, model, entitySet.Name, target, property, "", "", true, viewName, new StringDictionary<string, bool>(), target.Name);
					// Hidden entity sets get no parent key or link columns in their views.
					if(!entitySet.IsHidden)AddNavigationLinks(model, entitySet.Name, target, viewName, columns, entitySet.Parent);
					ColumnEnumerator<ColumnMetadata> columnEnumerator=columns.b();
					try {while(columnEnumerator.MoveNext())SaveColumnMetadata(columnEnumerator.Current);}
					finally {if(columnEnumerator!=null)((IDisposable)columnEnumerator).Dispose();}
					UsedNames.Clear();
				}
			}
		}
	}
	/// <summary>
	/// Adds the parent entity's properties to a navigation view, starting with the parent's base
	/// type when it has one. Internal key properties become key columns named after the parent set,
	/// for example "Customers_CustomerID" with reference "[Customers].[CustomerID]". Other
	/// properties are added only when SupportsExpand is on, and carry no reference.
	/// </summary>
	protected internal void AddNavigationLinks(QueryNode model, string parentSet, TableSchema target, string viewName, ValueList<ColumnMetadata> columns, TableSchema parent) {
		if(!(StringHelper.IsNullOrEmpty(parent.Path)))foreach(MetadataCache cache in model.Items) {
				if(cache.Entities.ContainsKey(parent.Path)) {AddNavigationLinks(model, parentSet, target, viewName, columns, cache.Entities.e(parent.Path));break;}
			}
		
		foreach(SortInfo property in parent.Columns) {
			ColumnMetadata column = CreateColumn(model, parentSet, target, property, "", "", viewName, target.Name);
			if(column.IsInternalKey) {
				column.IsKey=true;column.ParentEntitySet=parentSet;column.Name=MakeUniqueName(parentSet+"_"+column.InternalColumnName);column.Reference="["+parentSet+"].["+column.InternalColumnName+"]";CopyAnnotations(column, property.Aliases);InsertColumn(column, columns);
			} else if(SupportsExpand) {
				column.IsKey=false;column.ParentEntitySet=parentSet;column.Name=MakeUniqueName(parentSet+"_"+column.InternalColumnName);CopyAnnotations(column, property.Aliases);InsertColumn(column, columns);
			}
		}
	}
	/// <summary>
	/// The target dictionary is created only when there is at least one annotation to copy, so a
	/// column with no annotations keeps a null Annotations.
	/// </summary>
	private void CopyAnnotations(ColumnMetadata column, StringDictionary<string, string> annotations) {
		KeyEnumerator keys=annotations.b();
		while(keys.Dn()) {
			string key=(string)keys.DS();
			if(column.Annotations == null) {
				column.Annotations=new StringDictionary<string, string>();
			}
			column.Annotations.O(key, annotations.e(key));
		}
	}
	/// <summary>
	/// Only acts when the schema has a base type. It recurses to the deepest base first and then
	/// adds that base's properties, so columns come out ordered from base to derived.
	/// </summary>
	protected internal void CollectNestedColumns(ValueList<ColumnMetadata> columns, QueryNode model, string entitySet, TableSchema schema, SortInfo property, string prefix, string typePrefix, bool checkVisited, string tableName, StringDictionary<string, bool> visited, string entityName) {
		if(!(StringHelper.IsNullOrEmpty(schema.Path)))foreach(MetadataCache cache in model.Items) {
				TableSchema baseSchema=ODataRequestBuilder.ResolveEntityDefinition(cache, schema.Path);
				if(baseSchema!=null) {CollectNestedColumns(columns, model, entitySet, baseSchema, null, "", "", checkVisited, tableName, visited, entityName);foreach(SortInfo baseProperty in baseSchema.Columns)AddNestedProperty(columns, model, entitySet, baseSchema, baseProperty, "", "", checkVisited, tableName, visited, entityName);break;}
			}
		
	}
	/// <summary>
	/// A property whose Target is a complex type (not a collection, not an enum) is flattened into
	/// its child properties. Prefix grows by SortKey plus "." and typePrefix by Name plus "|". The
	/// visited key of schema and name stops a type from being expanded again inside its own
	/// expansion, which ends self-referencing types. Scalar, enum and collection properties each
	/// become one column.
	/// </summary>
	public void AddNestedProperty(ValueList<ColumnMetadata> columns, QueryNode model, string entitySet, TableSchema schema, SortInfo property, string prefix, string typePrefix, bool checkVisited, string tableName, StringDictionary<string, bool> visited, string entityName) {
		if(!(property.Target == null || property.IsDescending || property.Target is Int32ColumnDefinition)) {
			string typeKey=property.Target.Schema + "."+property.Target.Name;
			if(checkVisited&&!visited.ContainsKey(typeKey)) {
				visited.O(typeKey, true);foreach(SortInfo child in property.Target.Columns)this.AddNestedProperty(columns, model, entitySet, schema, child, prefix+property.SortKey+".", typePrefix+property.Name+"|", checkVisited, tableName, visited, entityName);
			}
		} else {
			ColumnMetadata column = this.CreateColumn(model, entitySet, schema, property, prefix, typePrefix, tableName, entityName);
			CopyAnnotations(column, property.Aliases);
			this.InsertColumn(column, columns);
		}
	}
	/// <summary>
	/// Key columns take a different path from plain Add once the list already has entries. The
	/// first column into an empty list is always added normally.
	/// </summary>
	private void InsertColumn(ColumnMetadata column, ValueList<ColumnMetadata> columns) {
		if(column.IsKey&&columns.G()>0)columns.e(0,column);
		else {columns.Add(column);}
	}
	/// <summary>
	/// Builds one column from a property. For prefix "Address." and SortKey "City",
	/// InternalColumnName is "Address.City" and Name is "Address_City", truncated and then made
	/// unique.
	/// </summary>
	protected internal virtual ColumnMetadata CreateColumn(QueryNode model, string entitySet, TableSchema schema, SortInfo property, string prefix, string typePrefix, string tableName, string entityName) {
		ColumnMetadata column = new ColumnMetadata();
		column.InternalColumnName=prefix+property.SortKey;
		column.Name=MakeUniqueName(ODataRequestBuilder.TruncateToMaxLength((prefix.IndexOf('.')>-1?prefix.Replace(".", "_"): prefix)+property.SortKey));
		column.TableName=tableName;
		// When the synthetic Id column is in use, the real key is not reported as a key. It is
		// still recorded as an internal key on the next line.
		column.IsKey=!UseIdUrl&&property.IsHidden;
		column.IsInternalKey=property.IsHidden;
		column.IsNullable=property.Ascending;
		column.Alias=entitySet;
		column.IsCollection=property.IsDescending;
		// Enum types lacking "Edm." get ".Edm.String" appended. For example "NS.Color" becomes
		// "NS.Color.Edm.String".
		if(property.Target != null&&property.Target is Int32ColumnDefinition)column.InternalDataType=typePrefix+property.Name+(property.Name.IndexOf("Edm.") == - 1 ? ".Edm.String" : "");
		else column.InternalDataType=typePrefix+property.Name;
		column.DataType=EdmTypeMapper.MapEdmNameToTypeCode(property.Name);column.IsNavigation=false;column.Description=null;
		column.Size=GetColumnSize(column.InternalDataType, columnSize, defaultColumnSize, property.Prefix);
		column.IsRequired=property.IsKey;
		column.Position=property.Limit;
		column.Index=property.Offset;
		column.EntityName=!StringHelper.IsNullOrEmpty(entityName) ? StripNamespace(entityName) : (StripNamespace(schema.Name));
		column.SchemaNamespace=schema.Description;
		column.ChildColumns=property.Children;
		if(property.Target != null&&property.Target is Int32ColumnDefinition)column.IsEnumeration=true;
		// Reference links are only looked for on flattened complex-type properties, meaning those
		// with a prefix. Top-level properties never get a Reference here.
		if(!StringHelper.IsNullOrEmpty(prefix)) {
			for(int relationIndex=0;relationIndex<schema.Relations.r();relationIndex++) {
				SortableEntry relation=schema.Relations.K(relationIndex); 
				if(relation.Children == null) continue;
				for(int partIndex=0;partIndex<relation.Children.r();partIndex++) {
					QueryPart part=relation.Children.K(partIndex);
					string text=part.Text;
					// The part must name this column, and must not point back at this same alias
					// and column name. The inner loop stops after the first such part, whether or
					// not a referenced set is found.
					if(!StringHelper.IsNullOrEmpty(text)&&text.Equals(column.InternalColumnName)&&!(part.Namespace.Equals(column.Alias)&&part.Prefix.Equals(column.Name))) {
						ResponseEnvelope envelope = part.Request;
						// The association name comes from the first envelope entry whose Source
						// matches the part's namespace. Without one, the lookup loop below does
						// not run and no reference is set.
						string referencedSet = null;string associationName = null; foreach(NameValueEntry entry in envelope.Entries)if(entry.Source.Equals(part.Namespace)) {associationName = entry.Name;break;}
						for(int itemIndex=0;itemIndex<model.Items.r()&&referencedSet==null&&associationName!=null;itemIndex++) {
							if(model.Items.K(itemIndex).Associations.ContainsKey(associationName))referencedSet = model.Items.K(itemIndex).Associations.e(associationName).Name;
						}
						if(referencedSet != null) {
							// When the column already carries a navigation property, the new
							// relation and set are appended after a comma rather than replacing
							// the earlier ones.
							column.Reference="["+referencedSet+"].["+part.Prefix+"]";if(column.Remarks.Length > 0) {
								column.Remarks+=","+relation.SortName;
								column.NavigationEntitySet+=","+referencedSet;
								column.NavigationIsCollection+=","+referencedSet;
							}
							else {
								column.Remarks=relation.SortName;
								column.NavigationEntitySet=referencedSet;
								column.NavigationIsCollection=referencedSet;
							}
						}
						break;
					}
					// A second way to link: the part's Name matches the column, and the target set
					// is found by FindEntitySet. The reference then uses the part's Path.
					if(!(StringHelper.IsNullOrEmpty(part.Name)||!column.InternalColumnName.Equals(part.Name))) {
						ColumnInfo3 targetSet=FindEntitySet(model, relation, schema.Description);
						if(targetSet!=null) {
							column.Reference="["+targetSet.Name+"].["+part.Path+"]";if(column.Remarks.Length > 0) {
								column.Remarks+=","+relation.SortName;
								column.NavigationEntitySet+=","+targetSet.Name;
								column.NavigationIsCollection+=","+relation.IsSelected;
							}
							else {
								column.Remarks=relation.SortName;
								column.NavigationEntitySet=targetSet.Name;
								column.NavigationIsCollection=relation.IsSelected?"true":"false";
							}
							break;
						}
					}
				}
			}
		}
		return column;
	}
	/// <summary>
	/// Adds a navigation column named LinkedPrefix plus the relation name, for example
	/// "LinkedOrders". It has data type code 16 and size "5000".
	/// </summary>
	public void AddEntityColumn(ValueList<ColumnMetadata> columns, QueryNode model, SortableEntry relation, string entitySet, TableSchema schema, ColumnInfo3 entitySetInfo) {
		ColumnMetadata column = new ColumnMetadata();
		column.InternalColumnName=relation.SortName;
		column.TableName=ResolveTableName(ODataRequestBuilder.TruncateToMaxLength(entitySet));
		column.Name=MakeUniqueName(ODataRequestBuilder.TruncateToMaxLength(LinkedPrefix+relation.SortName));
		
		column.IsKey=false;
		column.IsNullable=relation.IsEnabled;
		column.Alias=entitySet;column.IsNavigation=true;
		column.NavigationIsCollection=relation.IsSelected?"true":"false";
		column.InternalDataType=relation.Description;column.DataType=16;column.Description=null;column.Size="5000";column.NavigationEntitySet=relation.Label;
		bool resolved=false;
		// When the relation has no Label, the entity set's attribute map keyed by relation name is
		// tried. A non-empty value there counts as resolved.
		if(StringHelper.IsNullOrEmpty(column.NavigationEntitySet)&&entitySetInfo!=null&&entitySetInfo.Attributes.ContainsKey(relation.SortName)) {
			column.NavigationEntitySet=entitySetInfo.Attributes.e(relation.SortName);
			if(!StringHelper.IsNullOrEmpty(column.NavigationEntitySet)){resolved = true;}
		}
		column.EntityName=StripNamespace(schema.Name);
		column.SchemaNamespace=schema.Description;
		column.IsCollection=relation.IsSelected;
		// A Label alone is not treated as resolved, so FindEntitySet is still tried and may
		// replace it. If that lookup fails, the Label is kept but no reference table is set, and
		// SaveColumnMetadata then writes childtable as "NOTEXPOSED".
		if(StringHelper.IsNullOrEmpty(column.NavigationEntitySet) || !resolved) {
			ColumnInfo3 targetSet=FindEntitySet(model, relation, column.SchemaNamespace);
			if(targetSet!=null) {
				column.NavigationEntitySet=targetSet.Name;
				resolved=true;
			}
		}
		if(!StringHelper.IsNullOrEmpty(column.NavigationEntitySet)&&resolved) {
			column.NavigationReferenceTable=column.NavigationEntitySet;
		}
		columns.Add(column);
	}
	/// <summary>
	/// Splits a qualified type name at its last dot. For example "NS.Order" gives namespace "NS"
	/// and type "Order"; a name starting with a dot is not split. Caches matching the namespace or
	/// service version try the bare name, then Namespace- and ServiceVersion-qualified names. Other
	/// caches only try the namespace-qualified name, and the first hit wins.
	/// </summary>
	private ColumnInfo3 FindEntitySet(QueryNode model, SortableEntry relation, string schemaNamespace) {
			ColumnInfo3 result = null;
			if(result == null && !StringHelper.IsNullOrEmpty(relation.Description)) {
				string typeName=relation.Description;
				if(relation.Description.IndexOf('.') > 0) {schemaNamespace=TextHelper.Substring(typeName, 0, typeName.LastIndexOf('.'));typeName=TextHelper.Substring(typeName, typeName.LastIndexOf('.')+1
			);
				}
				foreach(MetadataCache cache in model.Items) {
					if(cache.Namespace.Equals(schemaNamespace) || cache.ServiceVersion.Equals(schemaNamespace)) {
						if(cache.Associations.ContainsKey(typeName)) {
							result = cache.Associations.e(typeName);
						}
						else if(cache.Associations.ContainsKey(cache.Namespace+"."+typeName)) {
							result = cache.Associations.e(cache.Namespace+"."+typeName);
						}
						else if(cache.Associations.ContainsKey(cache.ServiceVersion+"."+typeName)) {
							result = cache.Associations.e(cache.ServiceVersion+"."+typeName);
						}
					}
					else {
						if(cache.Associations.ContainsKey(schemaNamespace+"."+typeName)) {
							result = cache.Associations.e(schemaNamespace+"."+typeName);
						} 
					}
					if(result != null)break;
				}
			}
			return result;
		}
	/// <summary>
	/// Searches entity types only in caches whose namespace or service version matches. It tries
	/// the full description, then the namespace-prefixed description, then names qualified by the
	/// cache's Namespace and ServiceVersion. A cache with no hit is skipped by continue, and the
	/// first hit ends the search.
	/// </summary>
	private TableSchema FindEntityType(QueryNode model, SortableEntry relation, string schemaNamespace) {
			TableSchema result = null;
			if(!StringHelper.IsNullOrEmpty(relation.Description)) {
				string typeName=relation.Description;
				if(relation.Description.IndexOf('.') > 0) {schemaNamespace=TextHelper.Substring(typeName, 0, typeName.LastIndexOf('.'));typeName=TextHelper.Substring(typeName, typeName.LastIndexOf('.')+1);}
				foreach(MetadataCache cache in model.Items) {
					if(cache.Namespace.Equals(schemaNamespace) || cache.ServiceVersion.Equals(schemaNamespace)) {
						if(cache.Entities.ContainsKey(relation.Description))result = cache.Entities.e(relation.Description);
						else if(cache.Entities.ContainsKey(schemaNamespace+"."+relation.Description))result = cache.Entities.e(schemaNamespace+"."+relation.Description);
						else if(cache.Entities.ContainsKey(cache.Namespace+"."+typeName))result = cache.Entities.e(cache.Namespace+"."+typeName);
						else if(cache.Entities.ContainsKey(cache.ServiceVersion+"."+typeName))result = cache.Entities.e(cache.ServiceVersion+"."+typeName);
						else continue;
						break;
					}
				}
			}
			return result;
		}
	/// <summary>
	/// Removes everything up to the first dot, so "NS.Sub.Type" becomes "Sub.Type". Names with no
	/// dot, or a leading dot, are returned unchanged.
	/// </summary>
	private string StripNamespace(string name) {
		string result;
		if(name.IndexOf('.')>0)result=TextHelper.Substring(name,name.IndexOf('.')+1);
		else result=name;
		return result;
	}
	protected internal virtual void OnRowsLoaded(ValueList<BuilderState> rows, string name) {
	}
	/// <summary>
	/// Reserves "id" in UsedNames, so an entity property also named Id is emitted as "Id2".
	/// </summary>
	private void AddIdColumn(string entityName, string entitySet, string schemaNamespace) {
		ColumnMetadata column = new ColumnMetadata();
		column.InternalColumnName="EvdeFen.Id";column.IsNullable=false;column.Name="Id";column.IsKey=true;column.DataType=16;column.InternalDataType="Edm.String";column.IsReadonly=true;column.Description=GetDescription("The Id of the Entity.");column.EntityName=StripNamespace(entityName);column.TableName=ResolveTableName(column.Alias=entitySet);column.SchemaNamespace=schemaNamespace;
		UsedNames.Add("id");SaveColumnMetadata(column);
	}
	/// <summary>
	/// Reserves "etag" the same way. SaveColumnMetadata marks this column usable in WHERE clauses
	/// when UseETags is on.
	/// </summary>
	private void AddEtagColumn(string entityName, string entitySet, string schemaNamespace) {
		ColumnMetadata column = new ColumnMetadata();
		column.InternalColumnName="EvdeFen.Etag";column.Name="Etag";column.DataType=16;column.InternalDataType="Edm.String";column.IsReadonly=true;column.Description=GetDescription("The Etag of the Entity.");column.EntityName=StripNamespace(entityName);column.TableName=ResolveTableName(column.Alias=entitySet);column.SchemaNamespace=schemaNamespace;
		UsedNames.Add("etag");SaveColumnMetadata(column);
	}
	/// <summary>
	/// Precedence: the connection's ColumnSize override, then the property's length if it is
	/// non-empty and passes the check, then fixed sizes for time types ("60") and Guid ("36"), and
	/// otherwise DefaultColumnSize or "". For example, an "Edm.Guid" with no override and no length
	/// gives "36".
	/// </summary>
	private string GetColumnSize(string dataType, string overrideSize, string defaultSize, string maxLength) {
		string size=StringHelper.IsNullOrEmpty(defaultSize)?"":defaultSize;
		if(!StringHelper.IsNullOrEmpty(overrideSize))size=overrideSize;
		else if(!StringHelper.IsNullOrEmpty(maxLength)&&StringHelper.Gk(maxLength))size=maxLength;
		else if(dataType.EndsWith("Edm.Time")||dataType.EndsWith("Edm.TimeOfDay"))size="60";
		else if(dataType.EndsWith("Edm.Guid"))size="36";
		string result;
		result=size;
		return result;
	}
	protected internal virtual void AddPseudoColumns(string entityName, string schemaNamespace, string entitySet) {
		string pseudoColumns=Connection.GetConnectionProperty("pseudocolumns");
		// Pseudo columns are only added when the pseudocolumns property contains "*". Each one is
		// skipped if its lowercase name is already used in this table.
		if(!StringHelper.IsNullOrEmpty(pseudoColumns))
		if(pseudoColumns.Contains("*")) {
			if(!UsedNames.Contains("filter")) {ColumnMetadata column=CreatePseudoColumn("Filter", entityName, schemaNamespace);column.Description=GetDescription("An optional custom filter that can be used instead of the one generated from the Query. Only used when selecting data.");column.IsPseudoColumn=true;column.TableName=ResolveTableName(column.Alias=entitySet);UsedNames.Add("filter");SaveColumnMetadata(column);}
			if(!UsedNames.Contains("directurl")) {ColumnMetadata column=CreatePseudoColumn("DirectURL", entityName, schemaNamespace);column.Description=GetDescription("A direct URL to get data from. Overrides all other inputs and gets data from this URL during a SELECT.");column.IsPseudoColumn=true;column.TableName=ResolveTableName(column.Alias=entitySet);UsedNames.Add("directurl");SaveColumnMetadata(column);}
			if(!UsedNames.Contains("httpmethod")) {ColumnMetadata column=CreatePseudoColumn("HTTPMethod", entityName, schemaNamespace);column.Description=GetDescription("The http method to use when executing this request. It is an override for unique circumstances and should not normally need to be set.");column.IsPseudoColumn=true;column.TableName=ResolveTableName(column.Alias=entitySet);UsedNames.Add("httpmethod");SaveColumnMetadata(column);}
			if(!UsedNames.Contains("urltype")) {ColumnMetadata column=CreatePseudoColumn("URLType", entityName, schemaNamespace);column.Description=GetDescription("The type of url being submitted when specifying the directurl. In general this should never be specified.");column.IsPseudoColumn=true;column.TableName=ResolveTableName(column.Alias=entitySet);UsedNames.Add("urltype");SaveColumnMetadata(column);}
		}
	}
	/// <summary>
	/// Names are compared in lowercase, but the original casing is returned. If "Name" is already
	/// used, suffixes 2, 3 and so on are tried, and the first free one gives "Name2". The chosen
	/// name is then reserved.
	/// </summary>
	protected internal virtual string MakeUniqueName(string name) {
		string key=name.ToLower();
		if(UsedNames.Contains(key)) {
			for(int suffix=2;true;suffix++)
			if(!UsedNames.Contains(key+suffix)) {name+=suffix;break;}
		}
		UsedNames.Add(name.ToLower());
		string result;
		result=name;
		return result;
	}
	private ColumnMetadata CreatePseudoColumn(string name, string entityName, string schemaNamespace) {
		ColumnMetadata column = new ColumnMetadata();
		column.InternalColumnName="EvdeFen."+name;column.Name=name;column.InternalDataType="String";column.DataType=16;column.IsReadonly=true;column.EntityName=entityName;column.SchemaNamespace=schemaNamespace;column.Size="";
		ColumnMetadata result;
		result=column;
		return result;
	}
	private string ResolveTableName(string name) {
		return TableRenames.ContainsKey(name)?TableRenames.e(name):name;
	}
	/// <summary>
	/// Writes one metadata row into the context and pushes it, after mapping the table name through
	/// ColumnRenames. Each call produces exactly one result row.
	/// </summary>
	protected internal virtual void SaveColumnMetadata(ColumnMetadata column) {
		if(ColumnRenames.ContainsKey(column.TableName))column.TableName=ColumnRenames.e(column.TableName);
		if(UseETags&&StringHelper.EqualsIgnoreCase(column.Name,"etag"))Context.SetProperty("other:IsValidInWhere","true");
		Context.SetProperty("ColumnName",ODataRequestBuilder.TruncateToMaxLength(column.Name));
		Context.SetProperty("IsKey",column.IsKey?"true":"false");
		if(!column.IsNullable)Context.SetProperty("IsNullable","false");
		// Collection-valued columns are always reported as "string", whatever their element type.
		if(!column.IsCollection)
		Context.SetProperty("DataTypeName",ODataRequestBuilder.GetDataTypeLabel(column.DataType));
		else Context.SetProperty("DataTypeName","string");
		Context.SetProperty("IsReadOnly",column.IsReadonly?"true":"false");
		Context.SetProperty("ColumnSize",column.Size??"");
		// Scale and precision are only written when positive, so zero leaves them unset.
		if(column.Position>0)Context.SetProperty("NumericScale",""+(column.Position));
		if(column.Index>0)Context.SetProperty("NumericPrecision",""+(column.Index));
		// With NullDescriptions on (its default), GetDescription returns null here too, so the
		// description stays null.
		if(column.Description==null)column.Description=GetDescription("This field is dynamic and maps to the OData column with the same name.");
		Context.SetProperty("Description",column.Description);
		Context.SetProperty("References",column.Reference);
		string tableName=ODataRequestBuilder.TruncateToMaxLength(column.TableName);
		Context.SetProperty("TableName",tableName);
		Context.SetProperty("required",column.IsRequired?"true":"false");
		// Entity name and namespace are only written when the alias differs from the previously
		// saved column's. This relies on lastEntityAlias carrying over between calls.
		if(!lastEntityAlias.Equals(column.Alias))
		{
			Context.SetProperty("other:entityname",column.EntityName);
			Context.SetProperty("other:schemanamespace",column.SchemaNamespace);
			lastEntityAlias=column.Alias;
		}
		Context.SetProperty("other:internalcolumnname",column.InternalColumnName);
		Context.SetProperty("other:internaldatatype",column.InternalDataType);
		if(column.IsInternalKey)Context.SetProperty("other:internalkey","true");
		if(column.IsNavigation)Context.SetProperty("other:isnavigation","true");
		if(!StringHelper.IsNullOrEmpty(column.NavigationEntitySet))
		Context.SetProperty("other:navigationentityset",column.NavigationEntitySet);
		// A navigation set with a reference table reports that table as the child table. A set
		// that could not be resolved reports "NOTEXPOSED".
		if(!StringHelper.IsNullOrEmpty(column.NavigationReferenceTable)) {
			Context.SetProperty("other:navgationreftable",column.NavigationReferenceTable);
			Context.SetProperty("other:childtable",column.NavigationReferenceTable);
		}
		else if(!StringHelper.IsNullOrEmpty(column.NavigationEntitySet)) {
			Context.SetProperty("other:childtable","NOTEXPOSED");
		}
		// The collection flag is written unless it equals "false", ignoring case.
		if(!StringHelper.EqualsIgnoreCase(column.NavigationIsCollection,"false"))
		Context.SetProperty("other:naviscollection",column.NavigationIsCollection);
		if(column.IsEnumeration)Context.SetProperty("other:isenumeration","true");
		if(column.IsCollection)Context.SetProperty("other:iscollection","true");
		if(column.IsPseudoColumn)Context.SetProperty("ispseudocolumn","true");
		if(column.L)Context.SetProperty("other:reflectvalue","true");
		if(!StringHelper.IsNullOrEmpty(column.ParentEntitySet))
		Context.SetProperty("other:parententityset",column.ParentEntitySet);
		if(!StringHelper.IsNullOrEmpty(column.Remarks))
		Context.SetProperty("other:navproperty",column.Remarks);
		Context.PushResult();
	}
	/// <summary>
	/// Returns null unless the NullDescriptions property is explicitly false.
	/// </summary>
	private string GetDescription(string description) {
		return Connection.GetBoolProperty("NullDescriptions",true)?null:description;
	}
	public string GetDefaultValue() {
		return "";
	}
	protected internal string LinkedPrefix="Linked";
	protected internal string TableName="";
	protected internal string EntitySetName="";
	protected internal string RelationName="";
	protected internal string NavigationName="";
	protected internal ValueList<BuilderState> ResultRows=new ValueList<BuilderState>();
	/// <summary>
	/// Lowercase column names already taken in the table currently being built. It is cleared after
	/// each table or view.
	/// </summary>
	protected internal ValueList<string> UsedNames=new ValueList<string>();
	/// <summary>
	/// Maps the last href segment of a table to its exposed table name, filled by LoadTableRenames.
	/// </summary>
	protected internal StringDictionary<string, string> TableRenames=new StringDictionary<string, string>();
	protected internal bool NavigationAsViews=true;
	protected internal bool SupportsExpand=true;
	protected internal bool IncludeLinkedColumns=true;
	private string columnSize="";
	private string defaultColumnSize="";
	private bool isResourceUrl=false;
	/// <summary>
	/// Alias of the last saved column, used to write entity-level properties only once per run of
	/// columns with the same alias.
	/// </summary>
	private string lastEntityAlias="";
	/// <summary>
	/// Maps a table's real name to its exposed name, and is applied to every saved column's table
	/// name.
	/// </summary>
	protected internal StringDictionary<string, string> ColumnRenames=new StringDictionary<string, string>();
}
}
