/*
 * Reads an item's version history through the SharePoint REST API and pushes one row per version.
 * Execute requires a list name and an item id, then builds a column map from the internalname
 * variables. It issues a GET to the item's Versions endpoint through a SharePointConnector. The
 * connector's SoapResponseParser calls back through tH into ProcessVersions. ProcessVersions
 * decodes each property name, matches it to a column using the same lowercase "sps:" keys, and
 * stores string values directly. It reduces content type ids, taxonomy values, user values and
 * lookup values to a display value plus an id in the matching "_id" column. Any error the parser
 * recorded is thrown once the request returns.
 */
using System;


namespace ODataProvider
{
    internal class ItemVersionsAction : ConnectionCommandBase, IParseListener
    {
        private CommandArguments context;
        private NameValueStore columnMap;
        public void Execute(CommandArguments args)
        {
            // context must be assigned before the request, because ProcessVersions uses it for
            // every row it pushes.
            this.context = args;

            var parser = new SoapResponseParser(this, false);
            var connector = new SharePointConnector(args, parser);
            connector.Configure();

            string listName = args.GetVariable("originaltablename");
            if (StringHelper.IsNullOrEmpty(listName))
            {
                throw ErrorMessages.CreateError("SharePointException",
                    "A list name must be specified.", new object[0]);
            }

            string itemId = args.GetVariable("itemid");
            if (StringHelper.IsNullOrEmpty(itemId))
            {
                throw ErrorMessages.CreateError("SharePointException",
                    "A item id must be specified.", new object[0]);
            }

            columnMap = new NameValueStore();



            // The number of internalname entries drives the loop, and each entry's index j becomes
            // its column index.
            int columnCount = this.context.GetVariableIndex("internalname");

            for (int j = 0; j < columnCount; j++)
            {
                // Keys are made by StringHelper.ToLowerCase on the internal name with an "sps:" prefix.
                // When a name comes again, the second one becomes its "_id" column, which holds
                // lookup, user and taxonomy IDs.
                string key = "sps:" + StringHelper.ToLowerCase(this.context.GetVariableAt("internalname", j));
                if (columnMap.ContainsKey(key))
                {
                    columnMap.s(key + "_id", j);
                }
                else
                {
                    columnMap.s(key, j);
                }
            }

            var urlTemplate = connector.GetApiUrl()
                    + "/lists/getbytitle('{0}')/Items({1})/Versions";

            // EncodePlusSigns is applied to both the list name and the item id before they fill
            // placeholders {0} and {1} of the template.
            string url = StringHelper.Format(urlTemplate, connector.EncodePlusSigns(new string[] { listName, itemId }));

            connector.ExecuteRequest(args, url, "GET", null);
            // Parser errors do not stop ExecuteRequest; they are checked and thrown only after the
            // request completes.
            if (parser.GetError() != null)
            {
                throw parser.GetError();
            }
        }

        public string GetDefinition()
        {
            return null;
        }

        void IParseListener.tH(ParsedEntry entry) { ProcessVersions(entry); }

        public void ProcessVersions(ParsedEntry entry)
        {
            // The same work item is reused for every version. The column map is set again each
            // time, and a fresh EventQueue is used, so values never carry over from one version to
            // the next.
            this.context.GetWorkItem().SetReadOnly(true);
            this.context.GetWorkItem().SetColumnMap(columnMap);

            EventQueue row = new EventQueue();
            row.vQ(columnMap.e());

            for (int v = 0; v < entry.propertyNames.F(); v++)
            {
                string name = FieldTypeNames.DecodeFieldName((string)entry.propertyNames.vS(v));
                object value = entry.propertyValues.vS(v);
                AddValue(row, name, value);
            }
            this.context.GetWorkItem().SetRow(row);

            this.context.PushResult();
        }

        private void AddValue(EventQueue row, string name, object value)
        {
            // A property that has no mapped column is dropped silently.
            int index = GetColumnIndex(name);
            if (index == -1) return;

            if (value is string)
            {
                row.a(index, (string)value);
            }
            else if (value is ParsedEntry)
            {
                ParsedEntry entry = (ParsedEntry)value;
                // For a deferred list, ExtractTypeName takes the element type, for example
                // "SP.FieldUserValue" from "Collection(SP.FieldUserValue)". Each ParsedEntry
                // element is then added, so several values end up joined with ";" in one cell.
                if (entry.isDeferredList)
                {
                    string typeName = ExtractTypeName(entry.type);
                    for (int v = 0; v < entry.propertyValues.F(); v++)
                    {
                        if (entry.propertyValues.vS(v) is ParsedEntry)
                        {
                            AddComplexValue(row, index, name, typeName, (ParsedEntry)entry.propertyValues.vS(v));
                        }
                    }
                }
                else
                {
                    AddComplexValue(row, index, name, entry.type, entry);
                }
            }
        }

        private string FindValue(string propertyName, EventQueue names, EventQueue values)
        {
            // The lookup is skipped when either queue is null or their counts differ. The first
            // case-insensitive name match with a string value wins, and non-string matches are
            // passed over. With no match the result is null.
            if (names != null && values != null &&
                    names.F() == values.F())
            {
                for (int j = 0; j < names.F(); j++)
                {
                    if (StringHelper.EqualsIgnoreCase(propertyName, (string)names.vS(j)))
                    {
                        object value = values.vS(j);
                        if (value is string)
                        {
                            return (string)value;
                        }
                    }
                }
            }

            return null;
        }

        private string ExtractTypeName(string typeName)
        {
            int start = typeName.IndexOf("(");
            int end = typeName.IndexOf(")");

            // Returns the text between the first "(" and the first ")". Without a well-ordered
            // pair, the type name comes back unchanged.
            if (start >= 0 && end >= 0 && start < end)
            {
                return TextHelper.Substring(typeName, start + 1, end);
            }

            return typeName;
        }

        private int GetColumnIndex(string name)
        {
            int index = -1;
            string key = name;

            // For example, "OData__ModerationStatus" loses its prefix, becomes
            // "_ModerationStatus", and is then lowercased into the key "sps:_moderationstatus".
            if (key.StartsWith("OData_"))
            {
                key = TextHelper.Substring(key, "OData_".Length, key.Length);
            }
            key = StringHelper.ToLowerCase("sps:" + key);

            if (columnMap.ContainsKey(key))
            {
                index = (int)columnMap.r(key);
            }

            return index;
        }

        private void AppendValue(EventQueue row, int index, string value)
        {
            // A second value is joined after ";". For example, "Ann" followed by "Bob" leaves
            // "Ann;Bob" in the cell.
            string existing = (string)row.vS(index);
            if (existing == null)
            {
                row.a(index, value);
            }
            else
            {
                row.a(index, existing + ";" + value);
            }
        }

        private void AddComplexValue(EventQueue row, int index, string name, string typeName, ParsedEntry entry)
        {

            // Type names are compared case-insensitively. Complex types other than the four
            // handled here write nothing.
            if (StringHelper.EqualsIgnoreCase("SP.ContentTypeId", typeName))
            {
                AppendValue(row, index, FindValue("StringValue", entry.propertyNames, entry.propertyValues));
            }
            else if (StringHelper.EqualsIgnoreCase("SP.Taxonomy.TaxonomyFieldValue", typeName))
            {
                AppendValue(row, index, FindValue("Label", entry.propertyNames, entry.propertyValues));
                // The WssId goes to an id column only when internalname listed the field twice,
                // which is what created the "_id" key.
                int idIndex = GetColumnIndex(name + "_id");
                if (idIndex != -1)
                {
                    AppendValue(row, idIndex, FindValue("WssId", entry.propertyNames, entry.propertyValues));
                }
            }
            else if (StringHelper.EqualsIgnoreCase("SP.FieldUserValue", typeName) || StringHelper.EqualsIgnoreCase("SP.FieldLookupValue", typeName))
            {
                AppendValue(row, index, FindValue("LookupValue", entry.propertyNames, entry.propertyValues));
                int idIndex = GetColumnIndex(name + "_id");
                if (idIndex != -1)
                {
                    AppendValue(row, idIndex, FindValue("LookupId", entry.propertyNames, entry.propertyValues));
                }
            }
        }
    }
}
