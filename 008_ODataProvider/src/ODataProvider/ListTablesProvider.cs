/*
 * Lists the site's lists and libraries as tables. Execute clears PendingErrors and runs
 * ListSiteListsActivity with this object as the callback, so AddItem collects each unwrapped
 * entry. StoreTableInfo then pushes one row per collected entry. Each row has a name derived from
 * sps:title and made unique within the call, the raw title as internaltablename, the item count,
 * and basetemplate and defaultviewurl, which become an empty string when absent.
 */
namespace ODataProvider
{
    internal class ListTablesProvider : BatchOperation, ConnectionCommandBase, ScriptSource
    {
        public void Execute(CommandArguments c)
        {
            Initialize(c);
            PendingErrors.Clear();
            ((BusItemCaller)(object)c).CallWithCallback(new ListSiteListsActivity(), RequestData, this);
            StoreTableInfo();
        }

        public void StoreTableInfo()
        {
            // The same store is passed to MakeUniqueName on every pass of the loop, so names are
            // compared across the whole listing of this call.
            NameValueStore c = new NameValueStore();
            bool d = StringHelper.ToBool(base.Connection.GetConnectionProperty("usesimplenames"), false);
            for (int e = 0; e < PendingErrors.F(); e++)
            {
                PropertyBag i = (PropertyBag)PendingErrors.vS(e);
                string j = "";
                bool k = !d;
                if (!k)
                {
                    // With usesimplenames on, bf converts the title; otherwise bG does.
                    j = StringHelper.bf(i.m("sps:title"));
                }
                else
                {
                    j = StringHelper.bG(i.m("sps:title"));
                }
                j = BatchOperation.MakeUniqueName(j, c);
                Context.SetProperty("tablename", j);
                // internaltablename keeps the unconverted title. ListColumnsProvider reads this
                // key and basetemplate back from the table listing.
                Context.SetProperty("internaltablename", i.m("sps:title"));
                Context.SetProperty("itemcount", i.m("sps:itemcount"));
                k = i.m("sps:basetemplate") == null;
                if (!k)
                {
                    Context.SetProperty("basetemplate", i.m("sps:basetemplate"));
                }
                else
                {
                    Context.SetProperty("basetemplate", "");
                }
                k = i.m("sps:defaultviewurl") == null;
                if (!k)
                {
                    Context.SetProperty("defaultviewurl", i.m("sps:defaultviewurl"));
                }
                else
                {
                    Context.SetProperty("defaultviewurl", "");
                }
                Context.PushResult();
            }
        }

        public string DescribeOperation()
        {
            CamlStringBuilder c = new CamlStringBuilder();
            c.vQ("<mirorel:info                     desc='Executes a stored procedure.'>");
            c.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
            c.vQ("<output name='tablename'           desc='Displayed table name.' />");
            c.vQ("<output name='internaltablename'   desc='Internal table name.' />");
            c.vQ("<output name='basetemplate'        desc='Base template for the table.' />");
            c.vQ("<output name='defaultviewurl'      desc='A URL to the default view for the list or library.' />");
            c.vQ("</mirorel:info>");
            return c.ToString();
        }

        /// <summary>
        /// Unwraps each callback item and stores it for StoreTableInfo.
        /// </summary>
        public void AddItem(BuilderState c)
        {
            PropertyBag d = ((ArgumentWrapper)(object)c).O();
            PendingErrors.Add(d);
        }
    }
}
