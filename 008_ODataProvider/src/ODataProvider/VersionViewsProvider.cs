/*
 * Publishes a version-history view for each site list, but only when the connection's
 * showversionviews property is true. Otherwise nothing is collected and no rows are pushed.
 * Execute gathers entries through ListSiteListsActivity into PendingErrors via the AddItem
 * callback. StoreVersionViewInfo turns each entry into a VIEW row named after the list with a
 * _Versions suffix, marked with isversionview and pointing at the list through originaltablename.
 * ListColumnsProvider reads these keys to fetch the original list's fields.
 */
namespace ODataProvider
{
    internal class VersionViewsProvider : BatchOperation, ConnectionCommandBase, ScriptSource
    {
        public void Execute(CommandArguments c)
        {
            Initialize(c);
            // Cleared even when the activity is skipped, so StoreVersionViewInfo then pushes
            // nothing.
            PendingErrors.Clear();
            bool d = Connection.GetBoolProperty("showversionviews", false);
            bool e = !d;
            if (!e)
            {
                ((BusItemCaller)(object)c).CallWithCallback(new ListSiteListsActivity(), RequestData, this);
            }
            StoreVersionViewInfo();
        }

        public string DescribeOperation()
        {
            return null;
        }

        public void AddItem(BuilderState c)
        {
            PropertyBag d = ((ArgumentWrapper)(object)c).O();
            PendingErrors.Add(d);
        }

        public void StoreVersionViewInfo()
        {
            NameValueStore c = new NameValueStore();
            // usesimplenames chooses between bf and bG, matching the table listing's naming.
            bool d = StringHelper.ToBool(Connection.GetConnectionProperty("usesimplenames"), false);
            for (int e = 0; e < PendingErrors.F(); e++)
            {
                PropertyBag i = (PropertyBag)PendingErrors.vS(e);
                string j;
                bool k = !d;
                if (!k)
                {
                    j = StringHelper.bf(i.m("sps:title"));
                }
                else
                {
                    j = StringHelper.bG(i.m("sps:title"));
                }
                // Uniqueness is settled before the suffix is added; for example, a converted name
                // Tasks becomes Tasks_Versions.
                j = BatchOperation.MakeUniqueName(j, c);
                Context.SetProperty("tablename", j + "_Versions");
                Context.SetProperty("originaltablename", i.m("sps:title"));
                Context.SetProperty("isversionview", "true");
                Context.SetProperty("originaltableid", i.m(""));
                Context.SetProperty("type", "VIEW");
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
    }
}
