/*
 * Builds the column schema of one SharePoint list. LoadListColumns looks up the list's internal
 * table name and base template. It then executes the statement with this loader as the node sink,
 * so each returned field lands in the inherited batchResults through Accept, key fields first, and
 * calls ProcessColumns. ProcessColumns filters the fields by connection properties and names and
 * types each one. It adds an integer _ID column for lookup, user and taxonomy fields, renames
 * clashing names and writes one output row per column. The internalcolumnname keys and _id data
 * types it writes are the ones CamlQueryBuilder reads.
 */
namespace SharePointProvider
{
    using System;

    internal class ListColumnLoader : ListOperationBase, IOperation, INodeSink
    {
        /// <summary>
        /// Parallel to TitleInternalNames: entry i of one pairs with entry i of the other, so
        /// TitleInternalNames must be at least as long.
        /// </summary>
        private static string[] TitleNames = new string[] { "title" };

        private static string[] TitleInternalNames = new string[] { "title" };

        public void LoadListColumns(ListQueryStatement statement)
        {
            Initialize(statement);

            string listName;
            listName = statement.GetInput("List");

            requestRow.AddEntry("List", statement.GetInput("List"));

            string baseTemplate;
            baseTemplate = "";

            ListMetadata metadata;
            bool skip;
            try
            {
                metadata = connection.GetListMetadata(null, null, listName);

                // For a known list the request targets its internal table name. An unknown list
                // leaves baseTemplate empty, so no DocumentLibrary handling applies later.
                skip = !metadata.Contains(listName);

                if (!skip)
                {
                    requestRow.AddEntry("list", metadata.GetValue(listName, "internaltablename"));
                    requestRow.AddEntry("query:table", metadata.GetValue(listName, "internaltablename"));
                    baseTemplate = metadata.GetValue(listName, "basetemplate");
                }
            }
            catch (Exception ex)
            {
                // Any metadata failure is rethrown as a SharePoint Exception that carries a
                // description of the original exception.
                throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(ex), new object[0]);
            }

            skip = !CamlHelpers.IsNullOrEmpty(listName);

            if (!skip)
            {
                requestRow.AddEntry("list", listName);
                requestRow.AddEntry("query:table", listName);
            }

            // batchResults is cleared first so fields from an earlier call don't mix in, and
            // ProcessColumns runs only after Execute has delivered every node.
            batchResults.Clear();
            ((IVisitableStatement)statement).Execute(new StatementWriter(), requestRow, this);
            ProcessColumns(listName, baseTemplate);
        }

        public void ProcessColumns(string listName, string baseTemplate)
        {
            ItemList<IDataNode2> columns;
            columns = new ItemList<IDataNode2>();

            TypedHashtable<string, ItemList<IDataNode2>> columnsByName;
            columnsByName = new TypedHashtable<string, ItemList<IDataNode2>>();

            bool showHiddenColumns;
            // Defaults: hidden columns off, predefined columns on, simple names off, lookup fields
            // on, display names off, schema normalization off, multi-lookup and other ID columns
            // on, appended internal names off.
            showHiddenColumns = CamlHelpers.ToBoolean(connection.GetConnectionProperty("showhiddencolumns"), false);

            bool showPredefinedColumns;
            showPredefinedColumns = CamlHelpers.ToBoolean(connection.GetConnectionProperty("showpredefinedcolumns"), true);

            bool useSimpleNames;
            useSimpleNames = CamlHelpers.ToBoolean(connection.GetConnectionProperty("usesimplenames"), false);

            bool getLookupFields;
            getLookupFields = CamlHelpers.ToBoolean(connection.GetConnectionProperty("getlookupfields"), true);

            bool useDisplayNames;
            useDisplayNames = CamlHelpers.ToBoolean(connection.GetConnectionProperty("usedisplaynames"), false);

            bool normalizeSchema;
            normalizeSchema = CamlHelpers.ToBoolean(connection.GetConnectionProperty("normalizeschema"), false);

            bool createMultiLookupIdColumns;
            createMultiLookupIdColumns = CamlHelpers.ToBoolean(connection.GetConnectionProperty("createmultilookupidcolumns"), true);

            bool createIdColumns;
            createIdColumns = CamlHelpers.ToBoolean(connection.GetConnectionProperty("createidcolumns"), true);

            bool appendInternalName;
            appendInternalName = CamlHelpers.ToBoolean(connection.GetConnectionProperty("appendInternalName"), false);

            bool flag;
            flag = !normalizeSchema;

            // Normalizing the schema turns off the main lookup and user columns, so those fields
            // appear only through their _ID columns, and only when ID columns are enabled.
            if (!flag)
            {
                getLookupFields = false;
            }

            string calculatedDataType;
            calculatedDataType = connection.GetConnectionProperty("calculateddatatype");

            for (int index = 0; index < batchResults.Count(); index++)
            {
                IDataNode2 field;
                field = (IDataNode2)batchResults.GetItem(index);

                bool isKey;
                isKey = CamlHelpers.ToBoolean(field.FindText("iskey"), false);

                bool isHidden;
                isHidden = CamlHelpers.ToBoolean(field.FindText("hidden"), false);

                bool fromBaseType;
                fromBaseType = CamlHelpers.ToBoolean(field.FindText("frombasetype"), false);

                int columnSize;
                // Defaults to 2000 when missing; it is written only for string-typed columns.
                columnSize = CamlHelpers.ToInt32(field.FindText("columnsize"), 2000);

                string displayName;
                displayName = field.FindText("displayname");

                string internalName;
                internalName = field.FindText("name");

                // Display names are used only when enabled and non-empty; otherwise the internal
                // name stands in.
                flag = CamlHelpers.IsNullOrEmpty(displayName) ? false : useDisplayNames;

                if (!flag)
                {
                    displayName = internalName;
                }

                // With display names on, this drops a field whose display name matches title but
                // whose internal name doesn't, so only the real Title field keeps that name. With
                // display names off it is always false.
                flag = useDisplayNames && (!useDisplayNames || IsTitleName(displayName) && (!IsTitleName(displayName) || !IsTitleMapping(displayName, internalName)));

                if (flag)
                {
                    continue;
                }

                // Key fields, and fileref in a document library, are never removed by the hidden
                // or predefined settings.
                flag = isKey || baseTemplate.Equals("DocumentLibrary") && displayName.ToLower().Equals("fileref");

                if (!flag)
                {
                    flag = !isHidden ? true : showHiddenColumns;
                    if (!flag)
                    {
                        continue;
                    }

                    flag = !fromBaseType ? true : showPredefinedColumns;
                    if (!flag)
                    {
                        continue;
                    }
                }

                flag = !useSimpleNames;
                if (!flag)
                {
                    displayName = CamlHelpers.ToSimpleName(displayName);
                }
                else
                {
                    displayName = CamlHelpers.ToColumnName(displayName);
                }

                string fieldType;
                fieldType = field.FindText("type").ToLower();

                IDataNode2 column;
                column = operationContext.CreateNode();

                // User and lookup fields get a main column only when getlookupfields holds; their
                // _ID column below is decided separately.
                flag = !fieldType.Equals("user") && !fieldType.Equals("lookup") ? true : getLookupFields;

                if (flag)
                {
                    column.AddEntry("hidden", CamlHelpers.FromBoolean(isHidden));
                    column.AddEntry("frombasetype", CamlHelpers.FromBoolean(fromBaseType));
                    column.AddEntry("datasourcedatatype", field.FindText("type"));
                    column.AddEntry("displayname", displayName);
                    // fileref in a document library is marked as key even when the source field
                    // isn't.
                    flag = !baseTemplate.Equals("DocumentLibrary") || !displayName.ToLower().Equals("fileref");

                    if (!flag)
                    {
                        column.AddEntry("iskey", "true");
                    }
                    else
                    {
                        column.AddEntry("iskey", CamlHelpers.FromBoolean(isKey));
                    }

                    column.AddEntry("isreadonly", CamlHelpers.FromBoolean(CamlHelpers.ToBoolean(field.FindText("readonly"), false)));
                    column.AddEntry("internalcolumnname", internalName);
                    column.AddEntry("columnname", displayName);
                    column.AddEntry("description", displayName + " of type " + field.FindText("type"));

                    // A configured calculateddatatype overrides the type of every calculated
                    // field. Otherwise known types map to double, int, boolean or datetime, and
                    // anything else becomes string with a columnsize.
                    flag = !fieldType.StartsWith("calculated") || CamlHelpers.IsNullOrEmpty(calculatedDataType);

                    if (!flag)
                    {
                        column.AddEntry("systemdatatype", calculatedDataType.ToLower());
                    }
                    else
                    {
                        flag = !fieldType.Equals("number") && !fieldType.Equals("calculated(number)") && !fieldType.Equals("currency") && !fieldType.Equals("calculated(currency)");

                        if (!flag)
                        {
                            column.AddEntry("systemdatatype", "double");
                        }
                        else
                        {
                            flag = !fieldType.Equals("integer") && !fieldType.Equals("counter");

                            if (!flag)
                            {
                                column.AddEntry("systemdatatype", "int");
                            }
                            else
                            {
                                flag = !fieldType.Equals("boolean");

                                if (!flag)
                                {
                                    column.AddEntry("systemdatatype", "boolean");
                                }
                                else
                                {
                                    flag = !fieldType.Equals("datetime") && !fieldType.Equals("calculated(datetime)");

                                    if (!flag)
                                    {
                                        column.AddEntry("systemdatatype", "datetime");
                                    }
                                    else
                                    {
                                        column.AddEntry("systemdatatype", "string");
                                        column.AddEntry("columnsize", CamlHelpers.FromInt32(columnSize));
                                    }
                                }
                            }
                        }
                    }

                    // Page content fields of a list named pages, matched by simple name, get a
                    // columnsize of 10000 whatever their type.
                    flag = !listName.ToLower().Equals("pages") || (!CamlHelpers.ToSimpleName(displayName).ToLower().Equals("page_content") && !CamlHelpers.ToSimpleName(displayName).ToLower().Equals("publishingpagecontent"));

                    if (!flag)
                    {
                        column.AddEntry("columnsize", "10000");
                    }

                    column.AddEntry("IsNullable", CamlHelpers.FromBoolean(!isKey));

                    columns.Add(column);

                    // Columns are grouped by final display name so clashes can be renamed once all
                    // fields are read.
                    flag = columnsByName.Get(displayName) == null;

                    if (!flag)
                    {
                        ItemList<IDataNode2> existing;
                        existing = columnsByName.Get(displayName);
                        existing.Add(column);
                    }
                    else
                    {
                        ItemList<IDataNode2> created;
                        created = new ItemList<IDataNode2>();
                        created.Add(column);
                        columnsByName.Put(column.FindText("DisplayName"), created);
                    }
                }

                // An _ID column is added when createidcolumns holds and the type is lookup, user
                // or taxonomyfieldtype, or lookupmulti with createmultilookupidcolumns also on.
                // This check runs even when the main column was skipped.
                flag = !createIdColumns || ((!fieldType.Equals("lookupmulti") || !createMultiLookupIdColumns) && !fieldType.Equals("lookup") && !fieldType.Equals("user")) && !fieldType.Equals("taxonomyfieldtype");

                if (!flag)
                {
                    column = operationContext.CreateNode();

                    // The _ID column keeps the base field's internal name and appends _id to its
                    // type, so a lookup field Owner yields Owner_ID with type lookup_id.
                    displayName = displayName + "_ID";
                    column.AddEntry("hidden", CamlHelpers.FromBoolean(isHidden));
                    column.AddEntry("frombasetype", CamlHelpers.FromBoolean(fromBaseType));
                    column.AddEntry("datasourcedatatype", field.FindText("type") + "_id");
                    column.AddEntry("displayname", displayName);
                    column.AddEntry("iskey", CamlHelpers.FromBoolean(isKey));
                    column.AddEntry("isreadonly", CamlHelpers.FromBoolean(CamlHelpers.ToBoolean(field.FindText("readonly"), false)));
                    column.AddEntry("internalcolumnname", internalName);
                    column.AddEntry("columnname", displayName);
                    column.AddEntry("description", "The id value of " + internalName + ".");
                    column.AddEntry("systemdatatype", "int");
                    column.AddEntry("IsNullable", CamlHelpers.FromBoolean(!isKey));

                    columns.Add(column);

                    flag = columnsByName.Get(displayName) == null;

                    if (!flag)
                    {
                        ItemList<IDataNode2> existing;
                        existing = columnsByName.Get(displayName);
                        existing.Add(column);
                    }
                    else
                    {
                        ItemList<IDataNode2> created;
                        created = new ItemList<IDataNode2>();
                        created.Add(column);
                        columnsByName.Put(column.FindText("DisplayName"), created);
                    }
                }
            }

            KeyEnumerator keys;
            keys = columnsByName.GetKeyList();

            while (keys.MoveNext())
            {
                string key;
                key = (string)keys.GetCurrent();

                // Only names shared by two or more columns are renamed.
                flag = columnsByName.Get(key).Count() <= 1;

                if (!flag)
                {
                    ItemList<IDataNode2> duplicates;
                    duplicates = columnsByName.Get(key);

                    for (int j = 0; j < duplicates.Count(); j++)
                    {
                        IDataNode2 column;
                        column = duplicates.Get(j);

                        string uniqueName;
                        uniqueName = column.FindText("displayname");

                        // With appendInternalName and display names both on, a predefined column
                        // gets an underscore and its internal name appended. Any other clashing
                        // column after the first gets its 1-based position, so three Status
                        // columns become Status, Status2, Status3.
                        flag = !appendInternalName || !useDisplayNames || !CamlHelpers.ToBoolean(column.FindText("frombasetype"), false);

                        if (!flag)
                        {
                            uniqueName = uniqueName + "_" + column.FindText("internalcolumnname");
                        }
                        else
                        {
                            flag = j <= 0;
                            if (!flag)
                            {
                                uniqueName = uniqueName + (j + 1);
                            }
                        }

                        // displayname and columnname are both rewritten so they stay equal.
                        column.AddEntry("displayname", uniqueName);
                        column.AddEntry("columnname", uniqueName);
                    }
                }
            }

            ItemEnumerator<IDataNode2> columnEnum;
            columnEnum = columns.GetItemEnumerator();
            try
            {
                while (columnEnum.MoveNext())
                {
                    IDataNode2 column;
                    column = columnEnum.Current;

                    IDataNode2 row;
                    row = operationContext.BeginRow();
                    // Rows are written in batchResults order, so key columns come first. The row's
                    // * entry is removed before the column node is attached.
                    row.RemoveEntry("*");
                    row.Attach(column);
                    operationContext.EndRow();
                }
            }
            finally
            {
                flag = columnEnum == null;
                if (!flag)
                {
                    ((IDisposable)columnEnum).Dispose();
                }
            }
        }

        /// <summary>
        /// Returns the fixed XML description of this operation's input and outputs.
        /// </summary>
        public string GetDescriptionXml()
        {
            SqlTextBuilder2 builder;
            builder = new SqlTextBuilder2();

            builder.Append("<mirorel:info                     desc='Executes a stored procedure.'>");
            builder.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
            builder.Append("<output name='iskey'             desc='Boolean indicating if the column is a key.' />");
            builder.Append("<output name='isreadonly'        desc='Boolean indicating if the column is read-only.' />");
            builder.Append("<output name='columnname'        desc='The column name.' />");
            builder.Append("<output name='description'       desc='Description of the column.' />");
            builder.Append("<output name='systemdatatype'    desc='Data type of the column.' />");
            builder.Append("<output name='hidden'            desc='Boolean indicating if the column is hidden.' />");
            builder.Append("</mirorel:info>");

            return builder.ToString();
        }

        /// <summary>
        /// True when the name matches any entry of TitleNames.
        /// </summary>
        private bool IsTitleName(string displayName)
        {
            bool found = false;
            for (int i = 0; i < TitleNames.Length; i++)
            {
                found |= SplitHelper.Compare2(displayName, TitleNames[i]);
            }

            return found;
        }

        /// <summary>
        /// True only when, at some index i, the display name matches TitleNames[i] and the internal
        /// name matches TitleInternalNames[i].
        /// </summary>
        private bool IsTitleMapping(string displayName, string internalName)
        {
            bool found = false;
            for (int i = 0; i < TitleNames.Length; i++)
            {
                found |= SplitHelper.Compare2(displayName, TitleNames[i]) && SplitHelper.Compare2(internalName, TitleInternalNames[i]);
            }

            return found;
        }

        /// <summary>
        /// Key fields are inserted at the front and others appended, so keys lead in reverse
        /// arrival order while the rest keep theirs. Arrivals A, K1, B, K2 give K2, K1, A, B.
        /// </summary>
        public void Accept(IDataNode2 node)
        {
            bool skip;
            skip = !CamlHelpers.ToBoolean(node.FindText("iskey"), false);

            if (!skip)
            {
                batchResults.Insert(node, 0);
            }
            else
            {
                batchResults.Add(node);
            }
        }
    }
}
