/*
 * Emits one output row per list record. Execute initializes from the statement through
 * ListOperationBase, clears batchResults, and passes a new ListItemQuery, requestRow and this
 * instance to the statement's p method. Accept unwraps each node it receives into a DataRecord and
 * adds it to batchResults. ListTables then works on whatever batchResults holds once that call
 * returns, giving each record a display name that is made unique by numbering repeats.
 * batchResults, requestRow, connection and operationContext are all inherited from
 * ListOperationBase.
 */
namespace SharePointProvider
{
    internal class TableListAction : ListOperationBase, IOperation, INodeSink
    {
        public void Execute(ListQueryStatement statement)
        {
            // Must run first, since the fields read below are set up there.
            Initialize(statement);

            //Clear the current data set and resubmit raw output.
            this.batchResults.Clear();
            ((IVisitableStatement)(object)statement).p(new ListItemQuery(), this.requestRow, this);
            //Process the output to display the tables.
            ListTables();
        }

        public void ListTables()
        {
            // Holds, for each display name, how many times that name has appeared so far.
            RequestParameters nameCounts = new RequestParameters();
            // The usesimplenames connection property decides whether the title is shaped by
            // CamlHelpers.MP or by CamlHelpers.Mk.
            bool useSimpleNames = CamlHelpers.W(connection.GetConnectionProperty("usesimplenames"), false);

            for (int i = 0; i < this.batchResults.e(); i++)
            {
                DataRecord row = (DataRecord)this.batchResults.s(i);

                string name = "";
                if (useSimpleNames)
                {
                    name = CamlHelpers.MP(row.s("sps:title"));
                }
                else
                {
                    name = CamlHelpers.Mk(row.s("sps:title"));
                }

                // On a repeat, the number held for the base name is incremented, appended to the
                // name and recorded again under the base name. Three records titled Tasks thus
                // become Tasks, Tasks2 and Tasks3.
                if (nameCounts.ContainsKey(name))
                {
                    string baseName = name;
                    int count = (int)nameCounts.q(baseName);
                    count += 1;
                    name += count;
                    nameCounts.v(baseName);
                    nameCounts.W(baseName, count);
                }
                else
                {
                    nameCounts.W(name, 1);
                }

                // tablename is the shaped, de-duplicated name, while internaltablename keeps the
                // raw sps:title.
                operationContext.Kx("tablename", name);
                operationContext.Kx("internaltablename", row.s("sps:title"));
                // Missing basetemplate or defaultviewurl fields are output as empty strings rather
                // than null.
                if (row.s("sps:basetemplate") != null)
                {
                    operationContext.Kx("basetemplate", row.s("sps:basetemplate"));
                }
                else
                {
                    operationContext.Kx("basetemplate", "");
                }
                if (row.s("sps:defaultviewurl") != null)
                {
                    operationContext.Kx("defaultviewurl", row.s("sps:defaultviewurl"));
                }
                else
                {
                    operationContext.Kx("defaultviewurl", "");
                }
                operationContext.Bt();
            }
        }

        public string Describe()
        {
            //Schema
            SqlTextBuilder2 sb = new SqlTextBuilder2();
            sb.fV("<mirorel:info                     desc='Executes a stored procedure.'>");
            sb.fV("<input name='*'               desc='Inputs may vary for various operations.' />");
            sb.fV("<output name='tablename'           desc='Displayed table name.' />");
            sb.fV("<output name='internaltablename'   desc='Internal table name.' />");
            sb.fV("<output name='basetemplate'        desc='Base template for the table.' />");
            sb.fV("<output name='defaultviewurl'      desc='A URL to the default view for the list or library.' />");
            sb.fV("</mirorel:info>");
            string schema = sb.ToString();
            return schema;
        }

        /// <summary>
        /// Only collects rows; all output happens later, in ListTables.
        /// </summary>
        public void Accept(IDataNode2 node)
        {
            DataRecord row = ((IResponseWrapper)(object)node).P();
            this.batchResults.Add(row);
        }
    }
}
