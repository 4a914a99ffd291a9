/*
 * Pushes one row per function or action name found in OData metadata, describing how to call it:
 * HTTP method, name, schema namespace, and whether it returns a collection or a structured type.
 * It uses the same UseDynamicStoredProcedures gate and getfunctions session call as
 * FunctionProcedureWriter. It also reuses that class's grouping and validation, so a name is
 * listed only when its parameters can be written as procedure columns. writtenProcedures keeps
 * names already written, so a name repeated in a later schema or a later run on the same instance
 * is skipped.
 */
using System;
namespace ODataProvider
{
	internal class ServiceOperationWriter : ODataProvider.ODataRequestBuilder , ConnectionCommandBase
	{
		#region Public Members

		public void  Run(ODataProvider.CommandArguments args)
		{
			this.Initialize(args);
			this.WriteServiceOperations(args);
        }
		public void  WriteServiceOperations(ODataProvider.CommandArguments args)
		{
            // Nothing is written unless UseDynamicStoredProcedures is true; false is the fallback.
            bool useDynamicProcedures = (bool)this.Connection.GetBoolProperty("UseDynamicStoredProcedures", false);
            if (!useDynamicProcedures)
            {
                return;
            }

            this.RequestData.PutValue("getfunctions", "true");
            ODataProvider.SessionOperation operation = new ODataProvider.SessionOperation();
            args.CallWithInput(operation, this.RequestData);
            ODataProvider.QueryNode node = operation.GetSession();
            this.WriteOperations(node, args);
		}

        private void WriteOperations(ODataProvider.QueryNode node, ODataProvider.CommandArguments args)
        {
            // names and models serve only ProcessFunctionGroup's validation and the
            // first-parameter lookup below, and they are cleared for every group.
            ODataProvider.StringDictionary<string, ODataProvider.ConnectionOption> names = new ODataProvider.StringDictionary<string, ODataProvider.ConnectionOption>();
            ODataProvider.ItemCollection<ODataProvider.ConnectionOption> models = new ODataProvider.ItemCollection<ODataProvider.ConnectionOption>();

            foreach (ODataProvider.MetadataCache schema in node.Items)
            {
                if( schema.Functions != null )
                {
                    ODataProvider.StringDictionary<string, ValueList<ODataProvider.TableInfo2>> groups = ODataProvider.FunctionProcedureWriter.GroupOverloadsByName(schema);
                    ODataProvider.KeyEnumerator keys = groups.b();
                    while (keys.Dn())
                    {
                        string key = (System.String)keys.DS();
                        ODataProvider.ValueList<ODataProvider.TableInfo2> overloads = groups.e(key);
                        if (overloads.G() < 1)
                            continue;

                        names.Clear();
                        models.Clear();
                        ODataProvider.TableInfo2 function = overloads.Cy(0);

                        // The && short-circuits, so groups returning a primitive Edm type are
                        // rejected without running ProcessFunctionGroup.
                        bool valid = !function.Catalog.StartsWith("Edm.") && ODataProvider.FunctionProcedureWriter.ProcessFunctionGroup(schema, names, models, overloads);

                        if (!(writtenProcedures.Contains(function.Name) || !valid))
                        {
                            bool returnsComplexType = false;
                            bool returnsCollection = false;
                            string returnType = function.Catalog;
                            // A return type like "Collection(NS.Order)" sets returnsCollection,
                            // and returnType is then stripped of the 11-character "Collection("
                            // prefix and its closing parenthesis.
                            if (!ODataProvider.StringHelper.IsNullOrEmpty(function.Catalog) && function.Catalog.StartsWith("Collection("))
                            {
                                returnsCollection = true;
                            }

                            if (returnsCollection)
                            {
                                returnType = ODataProvider.TextHelper.Substring(returnType, 11, returnType.Length - 1);
                            }

                            string collectionProperty = "";
                            // Only a single-valued return type is looked up, and only as an
                            // association. When found, the result is flagged complex, and
                            // collectionProperty gets the SortKey of its one non-Edm collection
                            // property. It stays empty when there is no such property or more than
                            // one. For example, Items: Collection(NS.Item) and Tags:
                            // Collection(Edm.String) give "Items".
                            if (!returnsCollection && !ODataProvider.StringHelper.IsNullOrEmpty(returnType))
                            {
                                ODataProvider.TableDefinition navigation = ODataProvider.ODataRequestBuilder.ResolveAssociationDefinition(schema, returnType);
                                if (navigation != null)
                                {
                                    returnsComplexType = true;
                                    if (!returnsCollection)
                                    {
                                        foreach (ODataProvider.SortInfo nav in navigation.Columns)
                                        {
                                            if (ODataProvider.StringHelper.IsNullOrEmpty(collectionProperty) && nav.Name.StartsWith("Collection(") && nav.Name.StartsWith("Collection(Edm.") == false)
                                            {
                                                collectionProperty = nav.SortKey;
                                            }
                                            else if (!ODataProvider.StringHelper.IsNullOrEmpty(collectionProperty) && nav.Name.StartsWith("Collection(") && nav.Name.StartsWith("Collection(Edm.") == false)
                                            {
                                                collectionProperty = "";
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                            // write is collection
                            // write is complex return type or enitity return type
                            if (function.IsReadOnly && function.Columns.r() > 0 && names.ContainsKey(function.Columns.K(0).Name))
                            {
                                ODataProvider.ConnectionOption vModel = names.e(function.Columns.K(0).Name);
                                if (vModel.IsCollection && vModel.IsKey && vModel.Scopes.G() == 1)
                                {
                                    Context.SetProperty("other:associatedtable", vModel.Scopes.Cy(0));
                                }
                            }
                            string method = null;
                            // A non-empty Schema value is used as the method. Otherwise actions
                            // (IsSystem) use POST and functions use GET.
                            if (!ODataProvider.StringHelper.IsNullOrEmpty(function.Schema))
                            {
                                method = function.Schema;
                            }
                            else
                            {
                                method = function.IsSystem ? "POST" : "GET";
                            }
                            Context.SetProperty("", method);
                            Context.SetProperty("ProcedureName", function.Name);
                            Context.SetProperty("other:schemanamespace", schema.Namespace);
                            if (returnsCollection)
                            {
                                Context.SetProperty("other:returnscollection", "true");
                            }
                            if (returnsComplexType)
                            {
                                Context.SetProperty("other:returnscomplextype", "true");
                                Context.SetProperty("", collectionProperty);
                            }
                            // _DetectedODataVersion is set from node.Rank only while the
                            // connection has no value, so the first written operation fixes it.
                            if (ODataProvider.StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("_DetectedODataVersion")))
                            {
                                Connection.SetConnectionProperty("_DetectedODataVersion", "" + node.Rank);
                            }
                            // The row is built and pushed on the inherited Context, not on args.
                            Context.PushResult();

                            writtenProcedures.Add(function.Name);
                        }
                    }
                }
            }
        }

		public string  GetName()
		{
			System.String message = "";
			return message;
		}

        #endregion

        /// <summary>
        /// This set lives as long as the instance and is not cleared here, so written names stay
        /// suppressed across calls.
        /// </summary>
        private ODataProvider.ValueList<string> writtenProcedures = new ODataProvider.ValueList<string>();
	}
}
