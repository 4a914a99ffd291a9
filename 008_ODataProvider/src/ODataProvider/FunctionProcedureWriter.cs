/*
 * Turns the functions and actions in OData service metadata into procedure parameter rows, each
 * pushed through CommandArguments. After a session call made with the getfunctions entry, each
 * schema's functions are grouped by name. ProcessFunctionGroup then walks every overload of a name
 * and fills two shared collections: names, keyed by parameter name so a repeated name reuses its
 * model, and models, the ordered list that gets written. Structured parameter types are flattened
 * into one model per property through ExpandStructuredParameter and AddParameterModel.
 * WriteInputParameters writes the models as IN rows, and WriteResultColumn recursively flattens
 * the return type into RESULT_COLUMN rows.
 */
using System;
namespace ODataProvider
{
	internal class FunctionProcedureWriter : ODataProvider.ODataRequestBuilder , ConnectionCommandBase
	{
		#region ConnectionCommandBase Members

		/// <summary>
		/// Initialize must run first, because WriteFunctions reads Connection and RequestData,
		/// which this class inherits from ODataRequestBuilder.
		/// </summary>
		public void  Run(ODataProvider.CommandArguments args)
		{
			this.Initialize(args);

			this.WriteFunctions(args);
		}
        public void WriteFunctions(ODataProvider.CommandArguments args)
        {
            // Nothing is written unless the connection's UseDynamicStoredProcedures property is
            // true; false is passed as the fallback.
            bool useDynamicProcedures = ( bool ) this.Connection.GetBoolProperty("UseDynamicStoredProcedures",false);
            if ( ! useDynamicProcedures )
            {
                return ;
            }

            // RequestData gets the getfunctions entry before CallWithInput hands it to the
            // SessionOperation. The QueryNode read back afterwards supplies the schemas that are
            // walked below.
            this.RequestData.PutValue("getfunctions","true");
            SessionOperation operation = new SessionOperation();
            args.CallWithInput(operation,this.RequestData);
            QueryNode node = operation.GetSession();
            FunctionProcedureWriter.WriteProcedures(node,args);

        }
        private static void WriteProcedures(QueryNode node, ODataProvider.CommandArguments args)
        {
            // The foreach casts each Items entry to MetadataCache. Schemas whose Functions list is
            // null are skipped.
            foreach (MetadataCache schema in node.Items)
            {
                if (schema.Functions == null)
                    continue;

                StringDictionary<string, ValueList<TableInfo2>> groups = FunctionProcedureWriter.GroupOverloadsByName(schema);
                KeyEnumerator keys = groups.b();
                // names and models are created once per schema and cleared for every name group.
                // This keeps parameters of different function names apart, while overloads of one
                // name still merge.
                StringDictionary<string, ConnectionOption> names = new StringDictionary<string, ConnectionOption>();
                ItemCollection<ConnectionOption> models = new ItemCollection<ConnectionOption>();
                while (keys.Dn())
                {
                    string key = (System.String)keys.DS();
                    ValueList<TableInfo2> overloads = groups.e(key);
                    names.Clear();
                    models.Clear();
                    // A group that fails ProcessFunctionGroup writes no rows at all, neither
                    // inputs nor results.
                    if (! FunctionProcedureWriter.ProcessFunctionGroup(schema,names,models,overloads))
                        continue;

                    ODataProvider.TableInfo2 function = overloads.Cy(0);

                    // Catalog holds the return type. Functions returning a primitive type such as
                    // "Edm.Int32" are skipped here. "Collection(Edm.Int32)" is not skipped,
                    // because it does not start with "Edm.".
                    if (function.Catalog.StartsWith("Edm."))
                        continue;

                    FunctionProcedureWriter.WriteInputParameters(args, schema, function.Name, function.Catalog, models);

                    // isCollectionResult is true only for a collection of a non-Edm type:
                    // "Collection(NS.Order)" qualifies, "Collection(Edm.String)" does not.
                    // columnName is null, so a primitive result becomes a single column named
                    // "output". The final true lets WriteEntityTypeColumns expand a single nested
                    // collection property.
                    FunctionProcedureWriter.WriteResultColumn(args, schema, function.Name, function.Catalog, null, function.Catalog.StartsWith("Collection(") && !function.Catalog.StartsWith("Collection(Edm."), true);
                }
            }
        }

        /// <summary>
        /// Groups the functions of a schema by their name, so that overloads end up in the same list.
        /// </summary>
        public static StringDictionary<string, ValueList<ODataProvider.TableInfo2>> GroupOverloadsByName(ODataProvider.MetadataCache schema)
        {
	        // A name's list is created the first time the name appears and is reused afterwards.
	        // Each distinct name therefore gets one list, and functions keep their schema order
	        // within it.
	        StringDictionary<string, ValueList<TableInfo2>> functiongroup = new StringDictionary<string, ValueList<TableInfo2>>();
	        foreach (ODataProvider.TableInfo2 function in schema.Functions)
	        {
	            ValueList<TableInfo2> overloads = null;
	            if (functiongroup.ContainsKey(function.Name))
	            {
	                overloads = functiongroup.e(function.Name);
	            }
	            else
	            {
	                overloads = new ValueList<TableInfo2>();
	                functiongroup.O(function.Name, overloads);
	            }
	            
                overloads.Add(function);
	        }
	        return functiongroup;
	    }

        /// <summary>
        /// Collects the parameter models of all overloads of a function group.
        /// </summary>
        public static bool ProcessFunctionGroup(ODataProvider.MetadataCache schema, StringDictionary<string, ODataProvider.ConnectionOption> names, ItemCollection<ODataProvider.ConnectionOption> models, ValueList<ODataProvider.TableInfo2> mlist)
        {
	        bool valid = true;
            // isAction (from IsSystem) and isBound (from IsReadOnly) are read from the overload at
            // index 0 only, then applied to every overload. The loop stops at the first overload
            // that fails; an empty list returns true.
            bool isAction = false;
	        bool isBound = false;
	        for (int index = 0; (valid && index < mlist.G()); index++)
	        {
	            ODataProvider.TableInfo2 function = mlist.Cy(index);
                if (index == 0)
                {
                    isAction = function.IsSystem;
                    isBound = function.IsReadOnly;
                }

	            // All overloads share names and models, so parameters with the same name across
	            // overloads end up in one model.
	            valid = ODataProvider.FunctionProcedureWriter.ProcessOverloads(function,valid, schema, names, models, isBound, isAction);
	        }

            return valid;
	    }

        /// <summary>
        /// This method just parses the single method and can be added to the method tree.
        /// </summary>
        public static bool ProcessOverloads(ODataProvider.TableInfo2 function, bool valid, ODataProvider.MetadataCache schema, StringDictionary<string, ODataProvider.ConnectionOption> names, ItemCollection<ODataProvider.ConnectionOption> models, bool isBound, bool isAction)
        {
            string typeName = null;
            // Parameters are checked in order, and the loop ends at the first one that is
            // rejected. A function with no parameters returns valid unchanged.
            for (int index = 0; valid && index < function.Columns.r(); index++)
            {
                bool isCollection = false;
                ODataProvider.ColumnMetadata2 parameter = function.Columns.K(index);
                typeName = parameter.Kind;
                // The 11 is the length of "Collection(". The next two lines remove that prefix and
                // the closing parenthesis, so "Collection(Edm.Int32)" becomes "Edm.Int32" while
                // isCollection remembers the wrapper.
                if (typeName.StartsWith("Collection("))
                {
                    isCollection = true;
                    typeName = ODataProvider.TextHelper.Substring(typeName, 11);
                    typeName = ODataProvider.TextHelper.Substring(typeName, 0, typeName.Length - 1);
                    // A collection is allowed only if its element is an Edm type or the function
                    // is bound, and in a bound function only at index 0. Traces: unbound with
                    // Collection(NS.Item) returns false; bound with Collection(NS.Item) at index 0
                    // passes; bound with Collection(Edm.String) at index 1 returns false.
                    if (!((typeName.StartsWith("Edm.") || isBound) && (!isBound || !(index > 0))))
                        return false;
                }

                valid = ODataProvider.FunctionProcedureWriter.ProcessParameter(schema,names,models,parameter,index,typeName,isBound,isCollection,isAction);
            }

            return valid;
        }

        /// <summary>
        /// Decides whether one parameter can be expressed as procedure inputs and adds its models.
        /// A non-Edm type is resolved against the schema as a complex definition, then an entity,
        /// then an association, each lookup running only when the earlier ones found nothing. An
        /// Edm type becomes a single model.
        /// </summary>
        private static bool ProcessParameter(ODataProvider.MetadataCache schema, StringDictionary<string, ODataProvider.ConnectionOption> names, ItemCollection<ODataProvider.ConnectionOption> models, ODataProvider.ColumnMetadata2 parameter, int index, string typeName, bool isBound, bool isCollection, bool isAction)
        {
            bool result = false;
            if( !( typeName.StartsWith("Edm.") ) )
            {
                // The binding parameter of a bound function is expanded with both first-bound
                // flags true. ExpandStructuredParameter then keeps only its properties marked
                // IsHidden.
                if( isBound && index == 0 )
                {
                    if( isCollection )
                    {
                        // A bound collection adds at most one model, and only if typeName resolves
                        // as a complex definition. AddComplexParameter reports success either way.
                        result =ODataProvider.FunctionProcedureWriter.AddComplexParameter(schema,names,models,parameter,typeName,isCollection,true,false);
                    }
                    else
                    {
                        ODataProvider.ColumnInfo3 complex = ODataProvider.ODataRequestBuilder.ResolveComplexDefinition(schema,typeName);
                        ODataProvider.TableSchema entity = ( complex != null ) ?null:ODataProvider.ODataRequestBuilder.ResolveEntityDefinition(schema,typeName);
                        ODataProvider.TableDefinition association = ( ( entity != null || complex != null ) ?null:ODataProvider.ODataRequestBuilder.ResolveAssociationDefinition(schema,typeName));
                        if( complex != null )
                        {
                            // For a complex definition, its Parent is passed as the entity whose
                            // Columns are expanded. Names get the prefix parameter.Name plus a
                            // dot, for example "order.".
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,true,true, complex ,complex.Parent, (ODataProvider.TableDefinition) null,parameter.Name + ".",result);
                        }
                        else if ( association != null )
                        {
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,true,true, (ODataProvider.ColumnInfo3) null , (ODataProvider.TableSchema) null,association,parameter.Name + ".",result);
                        }
                        else if( entity != null )
                        {
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,true,true, (ODataProvider.ColumnInfo3) null ,entity, (ODataProvider.TableDefinition) null ,parameter.Name + ".",result);
                        }
                        else 
                        {
                            // A binding type that resolves to nothing rejects the whole group.
                            result = false;
                        }
                    }
                }
                else
                {
                    // Unbound action parameters expand all properties of the resolved type,
                    // because both first-bound flags are false.
                    if( isAction )
                    {
                        ODataProvider.ColumnInfo3 complex = ODataProvider.ODataRequestBuilder.ResolveComplexDefinition(schema,typeName);
                        ODataProvider.TableSchema entity = ( complex != null ) ?null:ODataProvider.ODataRequestBuilder.ResolveEntityDefinition(schema,typeName);
                        ODataProvider.TableDefinition association = ( ( entity != null || complex != null ) ?null:ODataProvider.ODataRequestBuilder.ResolveAssociationDefinition(schema,typeName));
                        if( complex != null )
                        {
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,false,false, complex ,complex.Parent, (ODataProvider.TableDefinition) null,parameter.Name + ".",result);
                        }
                        else if ( association != null )
                        {
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,false,false, (ODataProvider.ColumnInfo3) null , (ODataProvider.TableSchema) null,association,parameter.Name + ".",result);
                        }
                        else if( entity != null )
                        {
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,false,false, (ODataProvider.ColumnInfo3) null ,entity, (ODataProvider.TableDefinition) null ,parameter.Name + ".",result);
                        }
                        else 
                        {
                            result = false;
                        }
                    }
                    else
                    {
                        // Unbound function parameters of a non-Edm type are accepted only when the
                        // type resolves to an Int32ColumnDefinition. Any other structured type
                        // rejects the group.
                        ODataProvider.TableDefinition association = ODataProvider.ODataRequestBuilder.ResolveAssociationDefinition(schema,typeName);
                        if( association != null && (association is ODataProvider.Int32ColumnDefinition ))
                        {
                            result = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema,names,models,parameter,typeName,isCollection,false,false, (ODataProvider.ColumnInfo3) null , (ODataProvider.TableSchema) null,association,parameter.Name + ".",result);
                        }
                        else 
                        {
                            result = false;
                        }
                    }
                }
            }
            else 
            {
                // Edm-typed collections are accepted only for actions. typeName already holds the
                // element type here.
                if( !( isAction ) && isCollection )
                {
                    result = false;
                }
                else
                {
                    result = true;
                    // The model is keyed by parameter.Name. It is first-bound only at index 0 of a
                    // bound function.
                    FunctionProcedureWriter.AddParameterModel(parameter.Name, names, models, isCollection, isBound && index == 0, typeName, parameter.Name, (ColumnInfo3) null, parameter.Name, typeName, false);
                }
            }
            return result ;
        }

        private static bool AddComplexParameter(ODataProvider.MetadataCache schema, StringDictionary<string, ODataProvider.ConnectionOption> names, ItemCollection<ODataProvider.ConnectionOption> models, ODataProvider.ColumnMetadata2 parameter, string typeName, bool isCollection, bool isFirstBound, bool isEnumeration)
        {
            ColumnInfo3 complex = ODataRequestBuilder.ResolveComplexDefinition(schema, typeName);
            if (complex != null)
            {
                // The model is added as first-bound with a null property name, and complex.Name is
                // recorded as its scope.
                AddParameterModel(parameter.Name, names, models, isCollection, true, typeName, null, complex, parameter.Name, typeName, isEnumeration);
            }
            return true;
        }

        /// <summary>
        /// Flattens a structured type into one model per property, building dotted names from
        /// prefix, and returns whether anything was added. association is used when set; otherwise
        /// entity supplies the Columns and the base type name in Path. The base type is expanded
        /// first by recursion, so inherited properties come before declared ones. The base is
        /// resolved as an entity first and as an association otherwise.
        /// </summary>
        private static bool ExpandStructuredParameter(ODataProvider.MetadataCache schema, StringDictionary<string, ODataProvider.ConnectionOption> names, ItemCollection<ODataProvider.ConnectionOption> models, ODataProvider.ColumnMetadata2 parameter, string typeName, bool isCollection, bool isFirstBound, bool isBindingParameter, ODataProvider.ColumnInfo3 complex, ODataProvider.TableSchema entity, ODataProvider.TableDefinition association, string prefix, bool found)
        {
            bool baseFound = false;
            ODataProvider.ItemCollection<ODataProvider.SortInfo> properties = null;
            string baseType = null;
            if (association != null)
            {
                properties = association.Columns;
                baseType = association.Alias;
            }
            else
            {
                // An entity with IsReadOnly set and no columns returns false before any model is
                // added.
                if (entity.IsReadOnly && entity.Columns.r() == 0)
                    return false;
                baseType = entity.Path;
                properties = entity.Columns;
            }
            if (!(ODataProvider.StringHelper.IsNullOrEmpty(baseType)))
            {
                TableSchema baseEntity = ODataRequestBuilder.ResolveEntityDefinition(schema, baseType);
                if (baseEntity != null)
                {
                    baseFound = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema, names, models, parameter, typeName, isCollection, isFirstBound, isBindingParameter, complex, baseEntity, (TableDefinition)null, prefix, found);
                }
                else
                {
                    TableDefinition baseAssociation = ODataRequestBuilder.ResolveAssociationDefinition(schema, baseType);
                    if (baseAssociation != null)
                    {
                        baseFound = ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema, names, models, parameter, typeName, isCollection, isFirstBound, isBindingParameter, complex, (TableSchema)null, baseAssociation, prefix, found);
                    }
                }
            }
            // found only ever changes from false to true, so a match in a base type counts for the
            // derived type.
            if (!found && baseFound)
            {
                found = baseFound;
            }
            // An Int32ColumnDefinition becomes one Edm.String model flagged as an enumeration. Its
            // name is the prefix without the final dot, so "color." gives "color".
            bool isInt32 = association is Int32ColumnDefinition; 
            if (isInt32)
            {
                string odataType = typeName;
                // If typeName begins with the schema's ServiceVersion, that text is replaced by
                // Namespace in the recorded OData type.
                if (!StringHelper.IsNullOrEmpty(schema.ServiceVersion) && odataType.StartsWith(schema.ServiceVersion))
                {
                    odataType = odataType.Replace(schema.ServiceVersion, schema.Namespace);
                }
                ODataProvider.FunctionProcedureWriter.AddParameterModel(TextHelper.Substring(prefix, 0, prefix.Length - 1), names, models, isCollection, isFirstBound, "Edm.String", TextHelper.Substring(prefix, 0, prefix.Length - 1), complex, parameter.Name, odataType, true);
                found = true;
            }
            else
            {
                foreach (ODataProvider.SortInfo property in properties)
                {
                    // IsHidden properties are always added, and for a binding parameter they are
                    // the only ones that are.
                    if (property.IsHidden)
                    {
                        ODataProvider.FunctionProcedureWriter.AddParameterModel(prefix + property.SortKey, names, models, isCollection, isFirstBound, property.Name, property.SortKey, complex, parameter.Name, typeName, false);
                        found = true;
                    }
                    else if ((!(isBindingParameter) && !(isFirstBound)))
                    {
                        // For non-binding parameters, IsDescending properties of a non-Edm type
                        // are skipped.
                        if ( property.IsDescending && !property.Name.StartsWith("Edm."))
                        {
                            continue;
                        }
                        // Structured properties are expanded recursively when they resolve to an
                        // association, with the nested Name appended to the prefix, for example
                        // "order.address.". found is set whether or not the type resolved.
                        if ((!(property.Name.StartsWith("Edm.")) && !(property.Name.StartsWith("Collection(Edm."))))
                        {
                            ODataProvider.TableDefinition nested = ODataRequestBuilder.ResolveAssociationDefinition(schema, property.Name);
                            if (nested != null)
                            {
                                ODataProvider.FunctionProcedureWriter.ExpandStructuredParameter(schema, names, models, parameter, typeName, isCollection, isFirstBound, isBindingParameter, complex, (TableSchema)null, nested, prefix == null ? parameter.Name + "." : prefix + nested.Name + ".", found);
                            }
                            found = true;
                        }
                        else
                        {
                            // Edm and Collection(Edm.…) properties become models named prefix +
                            // SortKey, for example "order." + "Id" = "order.Id". The property's
                            // Name is used as the type.
                            ODataProvider.FunctionProcedureWriter.AddParameterModel(prefix + property.SortKey, names, models, isCollection, isFirstBound, property.Name, property.SortKey, complex, parameter.Name, typeName, false);
                            found = true;
                        }
                    }
                }
            }
            return found;
        }

        /// <summary>
        /// Adds a parameter model for a function parameter, keeping parameters of the same
        /// bound parameter together, and remembers the complex types it belongs to.
        /// </summary>
        private static void AddParameterModel(string name, StringDictionary<string, ConnectionOption> names, ItemCollection<ConnectionOption> models, bool isCollection, bool isFirstBound, string typeName, string propertyName, ColumnInfo3 complex, string parameterName, string odataType, bool isEnumeration )
        {
	        ConnectionOption vModel = null;
	        // An existing model under the same name is reused. Overloads sharing a parameter name
	        // therefore produce one model that only gains extra scopes.
	        if (names.ContainsKey(name))
	        {
	            vModel = names.e(name);
	        }
	        else
	        {
	            vModel = new ConnectionOption(isFirstBound, isCollection, typeName, name, parameterName, odataType, isEnumeration);
	            names.O(name, vModel);

	            bool addedMinMatch = false;
	            bool exactmatch = false;
	            // First-bound models are grouped by parameterName, compared with each entry's
	            // Namespace. The scan first finds an entry of that group, then stops at the first
	            // entry, that one included, whose Type sorts after name or whose Namespace
	            // differs. models.r(vModel, i) is called at that index and the trailing Add is
	            // skipped. If no such stop is found, the model is appended.
	            if (isFirstBound && models.r() > 0)
	            {
	                // Look for near match and insert before that
	                for (int i = 0; i < models.r(); i++)
	                {
	                    if (exactmatch == false && models.K(i).Namespace.Equals(parameterName))
	                    {
	                        exactmatch = true;
	                    }

                        if (exactmatch == true && (name.CompareTo(models.K(i).Type) < 0 || !models.K(i).Namespace.Equals(parameterName)))
	                    {
	                        models.r(vModel, i);
	                        addedMinMatch = true;
	                        break;
	                    }
	                }
	            }
	            if (!addedMinMatch)
	            {
	                models.Add(vModel);
	            }
	        }
	        // Scopes is created on first use, and each distinct complex.Name is recorded once. A
	        // parameter reached through two complex types ends with two scopes.
	        if (complex != null && (vModel.Scopes == null || !vModel.Scopes.Contains(complex.Name)))
	        {
	            if (vModel.Scopes == null)
	            {
	                vModel.Scopes = new ValueList<string>();
	            }
	            vModel.Scopes.Add(complex.Name);
	        }
	    }

        private static void WriteInputParameters(ODataProvider.CommandArguments args, ODataProvider.MetadataCache schema, string procedureName, string returnType, ItemCollection<ODataProvider.ConnectionOption> models)
        {
	        foreach (ConnectionOption model in models)
            {
	            // The rows depend on the scope count. With more than one scope, the plain IN row
	            // is written, then a second row whose type is Type + "_table" and whose values are
	            // the scope names joined by commas (scopes A and B give "A,B"). With exactly one
	            // scope, that scope is passed as the associated table. With none, only the plain
	            // row is written.
	            if( model.Scopes != null && model.Scopes.G() > 1)
	            {
                    WriteProcedureColumn(args, procedureName, model.Type, model.Name, "IN", null, null, model.Namespace, model.TableName, model.IsKey, model.IsCollection, model.IsNavigation);
                    CamlStringBuilder val = new CamlStringBuilder();
                    for (int i = 0; i < model.Scopes.G(); i++)
                    {
                        val.vQ(val.X() > 0 ? "," : "").vQ(model.Scopes.Cy(i));
                    }
                    WriteProcedureColumn(args, procedureName, model.Type + "_table", model.Name, "IN", null, val.ToString(), model.Namespace, model.TableName, model.IsKey, model.IsCollection, model.IsNavigation);
                }
                else if (model.Scopes != null && model.Scopes.G() == 1)
                {
                    WriteProcedureColumn(args, procedureName, model.Type, model.Name, "IN", model.Scopes.Cy(0), null, model.Namespace, model.TableName, model.IsKey, model.IsCollection, model.IsNavigation);
                }
                else
                {
                    WriteProcedureColumn(args, procedureName, model.Type, model.Name, "IN", null, null, model.Namespace, model.TableName, model.IsKey, model.IsCollection, model.IsNavigation);
                }
	        }
	    }

        private static void WriteResultColumn(ODataProvider.CommandArguments args, ODataProvider.MetadataCache schema, string procedureName, string typeName, string columnName, bool isCollectionResult, bool isBound)
        {/*This procedure will check that navigation property to determine whether to add or neglect.*/

            bool isCollection = false;

            // Collection( is unwrapped only at the top level, where columnName is empty. A nested
            // property typed "Collection(NS.Tag)" keeps its wrapper and falls through to the
            // single-column branch.
            if (typeName.StartsWith("Collection(") && ODataProvider.StringHelper.IsNullOrEmpty(columnName))
            {
                typeName = ODataProvider.TextHelper.Substring(typeName, 11, typeName.Length - 1);
                isCollection = true;
            }

            // Non-Edm types are resolved as an entity first, then as an association. A type
            // matching neither writes nothing.
            if (!(typeName.StartsWith("Edm.") || typeName.StartsWith("Collection(")))
            {
                TableSchema complex = ODataProvider.ODataRequestBuilder.ResolveEntityDefinition(schema, typeName);
                if (complex == null)
                {
                    ODataProvider.TableDefinition navigation = ODataProvider.ODataRequestBuilder.ResolveAssociationDefinition(schema, typeName);
                    if (navigation != null)
                    {
                        if (navigation is ODataProvider.Int32ColumnDefinition)
                        {
                            // Int32ColumnDefinition associations are written as one column instead
                            // of being expanded.
                            WriteProcedureColumn(args, procedureName, columnName, typeName, "RESULT_COLUMN", null, null, columnName, typeName, false, isCollection, false);
                        }
                        else
                        {
                            ODataProvider.FunctionProcedureWriter.WriteEntityTypeColumns(schema, args, navigation, procedureName, columnName, isCollectionResult, false, isBound);
                        }
                    }
                }
                else
                {
                    ODataProvider.FunctionProcedureWriter.WriteComplexTypeColumns(schema, args, complex, procedureName, columnName, isCollectionResult, false);
                }
            }
            else
            {
                if (isCollectionResult)
                {
                    // other:iscollection is set on args before the column row is written.
                    args.SetProperty("other:iscollection", "true");
                }
                // A null columnName at the top level becomes the parameter name "output" in
                // WriteProcedureColumn.
                ODataProvider.FunctionProcedureWriter.WriteProcedureColumn(args, procedureName, columnName, typeName, "RESULT_COLUMN", null, null, columnName, typeName, false, isCollection, false);
            }
        }

        /// <summary>
        /// Writes an entity's properties as result columns, base type (from Path) first and then
        /// recursively. Each property's SortKey is joined to a non-empty prefix with a dot, and
        /// each property goes through WriteResultColumn, which may expand it further.
        /// </summary>
        private static void WriteComplexTypeColumns(ODataProvider.MetadataCache schema, ODataProvider.CommandArguments args, ODataProvider.TableSchema type, string procedureName, string prefix, bool isCollectionResult, bool isBound)
        {
	        if (!ODataProvider.StringHelper.IsNullOrEmpty(type.Path)) // got to get the inherited properties
	        {
		        TableSchema baseProperty = ODataProvider.ODataRequestBuilder.ResolveEntityDefinition(schema, type.Path);
		        if (baseProperty != null)
                {
			        FunctionProcedureWriter.WriteComplexTypeColumns(schema, args, baseProperty, procedureName, prefix, isCollectionResult, isBound);
		        }
	        }
	        foreach (SortInfo tNProp in type.Columns)
	        {
		        FunctionProcedureWriter.WriteResultColumn(args, schema, procedureName, tNProp.Name, (!ODataProvider.StringHelper.IsNullOrEmpty(prefix)?prefix + "." : "" ) + tNProp.SortKey, isCollectionResult, false);
            }
        }

        private static void WriteEntityTypeColumns(ODataProvider.MetadataCache schema, ODataProvider.CommandArguments args, ODataProvider.TableDefinition type, string procedureName, string prefix, bool isCollectionResult, bool isBound, bool isBoundResult)
        {
	        // implement inheritance
	        if (!ODataProvider.StringHelper.IsNullOrEmpty(type.Alias)) // got to get the inherited properties
            {
                // The base is looked up only as an entity definition.
                TableSchema baseProperty = ODataProvider.ODataRequestBuilder.ResolveEntityDefinition(schema, type.Alias);
                if (baseProperty != null)
                {
                    FunctionProcedureWriter.WriteComplexTypeColumns(schema, args, baseProperty, procedureName, prefix, isCollectionResult, isBound);
                }
            }
            bool isCollection = false;
	        
	        // For a bound, non-collection result, isCollection ends true only if exactly one
	        // property is a collection of a non-Edm type. The first such property sets it; a
	        // second resets it and stops the scan.
	        if (isBoundResult && isCollectionResult == false)
            {
                foreach (SortInfo jprop in type.Columns)
                {
                    if (isCollection == false && jprop.Name.StartsWith("Collection(") && jprop.Name.StartsWith("Collection(Edm.") == false)
                    {
                        isCollection = true;
                        continue;
                    }
                    if (isCollection && jprop.Name.StartsWith("Collection(") && jprop.Name.StartsWith("Collection(Edm.") == false)
                    {
                        isCollection = false;
                        break;
                    }
                }
            }
	        foreach (ODataProvider.SortInfo jprop in type.Columns)
	        {
	            // That single collection property is unwrapped, so its element type is expanded
	            // into columns under the property's name instead of becoming one string column.
	            if (isCollection && jprop.Name.StartsWith("Collection(") && jprop.Name.StartsWith("Collection(Edm.") == false)
                {
                    string collectionname = jprop.Name;
                    collectionname = ODataProvider.TextHelper.Substring(collectionname, 11, collectionname.Length - 1);
                    ODataProvider.FunctionProcedureWriter.WriteResultColumn(args, schema, procedureName, collectionname, (!ODataProvider.StringHelper.IsNullOrEmpty(prefix) ? prefix + "." : "") + jprop.SortKey, isCollectionResult, false);
	            }
	            else
	            {
	                ODataProvider.FunctionProcedureWriter.WriteResultColumn(args, schema, procedureName, jprop.Name, ( !ODataProvider.StringHelper.IsNullOrEmpty(prefix)?prefix + "." : "" ) + jprop.SortKey, isCollectionResult, false);
	            }
	        }
        }

        private static void WriteProcedureColumn(ODataProvider.CommandArguments args, string procedureName, string parameterName, string typeName, string direction, string associatedTable, string values, string odataParamName, string odataParamType, bool isFirstBound, bool isCollection, bool isEnumeration)
        {
	        args.SetProperty("ProcedureName", procedureName);
            // Dots become underscores, so "order.Id" becomes "order_Id". A null or empty name
            // becomes "output".
            args.SetProperty("ParameterName", (parameterName != null && parameterName.Length > 0 ? parameterName.Replace('.', '_') : "output"));
	        // Collections are always typed "string". Otherwise the EDM name is turned into a code
	        // and passed to ColumnInfoFactory.K.
	        args.SetProperty("DataTypeName", (isCollection ? "string" : ColumnInfoFactory.K(ODataProvider.EdmTypeMapper.MapEdmNameToTypeCode(typeName))));
	        args.SetProperty("Direction", direction);
	        // The dotted name is kept in other:heirarchy when a dot appears after the first
	        // character.
	        if (parameterName != null && parameterName.IndexOf('.') > 0) {
		        args.SetProperty("other:heirarchy", parameterName);
	        }
	        if (!ODataProvider.StringHelper.IsNullOrEmpty(associatedTable)) {
		        args.SetProperty("other:associatedtable", associatedTable);
	        }
	        if (!ODataProvider.StringHelper.IsNullOrEmpty(values)) {
		        args.SetProperty("other:values", values);
	        }
	        // other:odataparamname is omitted when it equals the procedure name.
	        if (!ODataProvider.StringHelper.IsNullOrEmpty(odataParamName) && !procedureName.Equals(odataParamName) )
	        {
		        args.SetProperty("other:odataparamname", odataParamName);
	        }
	        if (isCollection)
	        {
		        args.SetProperty("other:odataparamtype", "Collection(" + odataParamType + ")");
            } else
            {
			    args.SetProperty("other:odataparamtype", odataParamType);
	        }
	        if (isEnumeration) {
		        args.SetProperty("other:isenumeration", "true");
	        }
	        if (isFirstBound)
            {
		        args.SetProperty("other:isfirstbound", "true");
            }

            // A first-bound collection that has an associated table and is not a _table row is not
            // pushed; Remove("*") is called on the work item instead. As a result, a bound
            // collection with exactly one scope writes no IN row. One with several scopes still
            // writes both its rows, because its plain row carries no associated table.
            if (isFirstBound && isCollection && !parameterName.EndsWith("_table") && !ODataProvider.StringHelper.IsNullOrEmpty(associatedTable))
            {
                args.GetWorkItem().Remove("*");
            }
            else
            {
                args.PushResult();
            }
        }

		public string  GetName()
		{
			System.String message = "";
			return message;
		}

		#endregion
	}
}
