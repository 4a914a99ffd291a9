using System;

namespace ODataProvider
{
    internal class ListColumnsProvider : BatchOperation, ConnectionCommandBase, ScriptSource
    {
        public void Execute(CommandArguments c)
        {
            Initialize(c);
            string d = "";
            string e = c.GetVariable("List");
            RequestData.AI("List", c.GetVariable("List"));
            string i = "";
            TableInfoList j;
            string l;
            bool p;
            BuilderState r, t;
            bool v;
            try
            {
                j = base.Connection.ListTablesAndViews(null, null, e, true);
                v = !j.e(e);
                if (!v)
                {
                    RequestData.AI("list", j.GetExtraInfo6(e, "internaltablename"));
                    RequestData.AI("query:table", j.GetExtraInfo6(e, "internaltablename"));
                    i = j.GetExtraInfo6(e, "basetemplate");
                    isVersionView = StringHelper.ToBool(j.GetExtraInfo6(e, "isversionview"), false);
                    v = !isVersionView;
                    if (!v)
                    {
                        d = j.GetExtraInfo6(e, "originaltablename");
                    }
                }
            }
            catch (System.Exception k)
            {
                throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(k), new object[0]);
            }
            v = !StringHelper.IsNullOrEmpty(RequestData.GetValue("list"));
            if (!v)
            {
                RequestData.AI("list", e);
                RequestData.AI("query:table", e);
            }
            PendingErrors.Clear();
            v = !isVersionView || StringHelper.IsNullOrEmpty(d);
            if (!v)
            {
                RequestData.AI("list", d);
                ((BusItemCaller)(object)c).CallWithCallback(new ListFieldsActivity(), RequestData, this);
                l = RequestData.GetValue("edition");
                p = l.Equals("sharepointonline") || l.Equals("online");
                v = !p;
                if (!v)
                {
                    r = SessionFactory.CreateSession();
                    r.AI("hidden", "false");
                    r.AI("iskey", "false");
                    r.AI("isreadonly", "true");
                    r.AI("name", "VersionID");
                    r.AI("displayname", "Version ID");
                    r.AI("description", "The version id of current item.");
                    r.AI("type", "integer");
                    r.AI("IsNullable", "true");
                    PendingErrors.Add(r);
                    t = SessionFactory.CreateSession();
                    t.AI("hidden", "false");
                    t.AI("iskey", "false");
                    t.AI("isreadonly", "true");
                    t.AI("name", "VersionLabel");
                    t.AI("displayname", "Version Label");
                    t.AI("description", "The version label of current item.");
                    t.AI("type", "text");
                    t.AI("IsNullable", "true");
                    PendingErrors.Add(t);
                }
            }
            else
            {
                ((BusItemCaller)(object)c).CallWithCallback(new ListColumnsAction(), RequestData, this);
            }
            BuildColumnSchema(e, i);
        }

        public void BuildColumnSchema(string c, string d)
        {
            ValueList<BuilderState> e = new ValueList<BuilderState>();
            StringDictionary<string, ValueList<BuilderState>> i = new StringDictionary<string, ValueList<BuilderState>>();
            bool j = StringHelper.ToBool(base.Connection.GetConnectionProperty("showhiddencolumns"), false);
            bool k = StringHelper.ToBool(base.Connection.GetConnectionProperty("showpredefinedcolumns"), true);
            bool l = StringHelper.ToBool(base.Connection.GetConnectionProperty("usesimplenames"), false);
            bool p = StringHelper.ToBool(base.Connection.GetConnectionProperty("getlookupfields"), true);
            bool r = StringHelper.ToBool(base.Connection.GetConnectionProperty("usedisplaynames"), false);
            bool t = StringHelper.ToBool(base.Connection.GetConnectionProperty("normalizeschema"), false);
            bool v = StringHelper.ToBool(base.Connection.GetConnectionProperty("createmultilookupidcolumns"), true);
            bool x = StringHelper.ToBool(base.Connection.GetConnectionProperty("createidcolumns"), true);
            bool aa = StringHelper.ToBool(base.Connection.GetConnectionProperty("appendInternalName"), false);
            string ab;
            BuilderState ad;
            bool ae, af, ag;
            int ah;
            string aj, ak, al;
            BuilderState am;
            ValueList<BuilderState> an, ao;
            KeyEnumerator ap;
            string aq;
            ValueList<BuilderState> ar;
            string at;
            BuilderState au;
            bool av = !t;
            if (!av)
            {
                p = false;
            }
            ab = base.Connection.GetConnectionProperty("calculateddatatype");
            av = !StringHelper.IsNullOrEmpty(ab);
            if (!av)
            {
                ab = "Calculated";
            }
            ab = ab.ToLower();
            for (int ac = 0; ac < PendingErrors.F(); ac++)
            {
                ad = (BuilderState)PendingErrors.vS(ac);
                ae = StringHelper.ToBool(ad.GetValue("iskey"), false);
                af = StringHelper.ToBool(ad.GetValue("hidden"), false);
                ag = StringHelper.ToBool(ad.GetValue("frombasetype"), false);
                ah = StringHelper.ToInt(ad.GetValue("columnsize"), 0);
                aj = ad.GetValue("displayname");
                ak = ad.GetValue("name");
                av = StringHelper.IsNullOrEmpty(aj) ? false : r;
                if (!av)
                {
                    aj = ak;
                }
                av = r && (!r || IsReservedName(aj) && (!IsReservedName(aj) || !IsReservedPair(aj, ak)));
                if (!av)
                {
                    av = ae || d.Equals("DocumentLibrary") && aj.ToLower().Equals("fileref");
                    if (!av)
                    {
                        av = !af ? true : j;
                        if (!av)
                        {
                            continue;
                        }
                        av = !ag ? true : k;
                        if (!av)
                        {
                            continue;
                        }
                    }
                    av = l;
                    if (!av)
                    {
                        aj = StringHelper.bG(aj);
                    }
                    else
                    {
                        aj = StringHelper.bf(aj);
                    }
                    al = ad.GetValue("type").ToLower();
                    am = Context.CreateItem();
                    av = al.Equals("user") || al.Equals("lookup") ? p : true;
                    if (av)
                    {
                        am.AI("hidden", StringHelper.FormatBool(af));
                        am.AI("other:frombasetype", StringHelper.FormatBool(ag));
                        am.AI("other:datasourcedatatype", ad.GetValue("type"));
                        am.AI("other:displayname", aj);
                        av = d.Equals("DocumentLibrary") && aj.ToLower().Equals("fileref");
                        if (!av)
                        {
                            am.AI("iskey", StringHelper.FormatBool(ae));
                        }
                        else
                        {
                            am.AI("iskey", "true");
                        }
                        am.AI("isreadonly", StringHelper.FormatBool(StringHelper.ToBool(ad.GetValue("readonly"), false)));
                        am.AI("internalcolumnname", ak);
                        am.AI("columnname", aj);
                        am.AI("description", aj + " of type " + ad.GetValue("type"));
                        av = !al.StartsWith("calculated") || ab.Equals("calculated");
                        if (!av)
                        {
                            am.AI("DataTypeName", ab);
                        }
                        else
                        {
                            av = !al.Equals("number") && !al.Equals("calculated(number)");
                            if (!av)
                            {
                                am.AI("DataTypeName", "double");
                            }
                            else
                            {
                                av = !al.Equals("currency") && !al.Equals("calculated(currency)");
                                if (!av)
                                {
                                    am.AI("DataTypeName", "decimal");
                                }
                                else
                                {
                                    av = !al.Equals("integer") && !al.Equals("counter") || c.ToLower().Equals("calendar");
                                    if (!av)
                                    {
                                        am.AI("DataTypeName", "int");
                                    }
                                    else
                                    {
                                        av = !al.Equals("boolean");
                                        if (!av)
                                        {
                                            am.AI("DataTypeName", "boolean");
                                        }
                                        else
                                        {
                                            av = !al.Equals("datetime") && !al.Equals("calculated(datetime)");
                                            if (!av)
                                            {
                                                am.AI("DataTypeName", "datetime");
                                            }
                                            else
                                            {
                                                av = !al.Equals("note");
                                                if (!av)
                                                {
                                                    am.AI("DataTypeName", "string");
                                                    am.AI("columnsize", int.MaxValue.ToString());
                                                }
                                                else
                                                {
                                                    av = !al.Equals("text");
                                                    if (!av)
                                                    {
                                                        am.AI("DataTypeName", "string");
                                                        am.AI("columnsize", "255");
                                                    }
                                                    else
                                                    {
                                                        am.AI("DataTypeName", "string");
                                                        av = ah > 0;
                                                        if (av)
                                                        {
                                                            am.AI("columnsize", StringHelper.Gj(ah));
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        av = !c.ToLower().Equals("pages") || !StringHelper.bf(aj).ToLower().Equals("page_content") && !StringHelper.bf(aj).ToLower().Equals("publishingpagecontent");
                        if (!av)
                        {
                            am.AI("columnsize", "10000");
                        }
                        am.AI("IsNullable", StringHelper.FormatBool(!ae));
                        e.Add(am);
                        av = i.e(aj) == null;
                        if (!av)
                        {
                            an = i.e(aj);
                            an.Add(am);
                        }
                        else
                        {
                            ao = new ValueList<BuilderState>();
                            ao.Add(am);
                            i.O(am.GetValue("other:displayname"), ao);
                        }
                    }
                    av = x && (al.Equals("lookupmulti") && v || al.Equals("lookup") || al.Equals("user") || al.Equals("taxonomyfieldtype"));
                    if (av)
                    {
                        am = Context.CreateItem();
                        aj += "_ID";
                        am.AI("hidden", StringHelper.FormatBool(af));
                        am.AI("other:frombasetype", StringHelper.FormatBool(ag));
                        am.AI("other:datasourcedatatype", ad.GetValue("type") + "_id");
                        am.AI("other:displayname", aj);
                        am.AI("Filterable", ad.GetValue("filterable"));
                        am.AI("iskey", StringHelper.FormatBool(ae));
                        am.AI("isreadonly", StringHelper.FormatBool(StringHelper.ToBool(ad.GetValue("readonly"), false)));
                        am.AI("internalcolumnname", ak);
                        am.AI("columnname", aj);
                        am.AI("description", "The id value of " + ak + ".");
                        am.AI("DataTypeName", "int");
                        am.AI("IsNullable", StringHelper.FormatBool(!ae));
                        e.Add(am);
                        av = i.e(aj) == null;
                        if (!av)
                        {
                            an = i.e(aj);
                            an.Add(am);
                        }
                        else
                        {
                            ao = new ValueList<BuilderState>();
                            ao.Add(am);
                            i.O(am.GetValue("other:displayname"), ao);
                        }
                    }
                }
            }
            ap = i.b();
            while (ap.Dn())
            {
                aq = (string)ap.DS();
                av = i.e(aq).G() <= 1;
                if (!av)
                {
                    ar = i.e(aq);
                    for (int @as = 0; @as < ar.G(); @as++)
                    {
                        am = ar.Cy(@as);
                        at = am.GetValue("other:displayname");
                        av = !aa || !r || !StringHelper.ToBool(am.GetValue("other:frombasetype"), false);
                        if (!av)
                        {
                            at = at + "_" + am.GetValue("internalcolumnname");
                        }
                        else
                        {
                            av = @as <= 0;
                            if (!av)
                            {
                                at = at + (@as + 1);
                            }
                        }
                        am.AI("other:displayname", at);
                        am.AI("columnname", at);
                    }
                }
            }
            ColumnEnumerator<BuilderState> aw = e.b();
            try
            {
                while (aw.MoveNext())
                {
                    am = aw.Current;
                    au = Context.GetWorkItem();
                    au.Remove("*");
                    au.CopyFrom(am);
                    Context.PushResult();
                }
            }
            finally
            {
                av = aw == null;
                if (!av)
                {
                    ((IDisposable)aw).Dispose();
                }
            }
        }

        public string DescribeOperation()
        {
            CamlStringBuilder c = new CamlStringBuilder();
            c.vQ("<mirorel:info                     desc='Executes a stored procedure.'>");
            c.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
            c.vQ("<output name='iskey'             desc='Boolean indicating if the column is a key.' />");
            c.vQ("<output name='isreadonly'        desc='Boolean indicating if the column is read-only.' />");
            c.vQ("<output name='columnname'        desc='The column name.' />");
            c.vQ("<output name='description'       desc='Description of the column.' />");
            c.vQ("<output name='systemdatatype'    desc='Data type of the column.' />");
            c.vQ("<output name='hidden'            desc='Boolean indicating if the column is hidden.' />");
            c.vQ("</mirorel:info>");
            return c.ToString();
        }

        private bool IsReservedName(string c)
        {
            bool d = false;
            for (int e = 0; e < ReservedDisplayNames.Length; e++)
            {
                d |= TextHelper.EqualsIgnoreCase(c, ReservedDisplayNames[e]);
            }
            return d;
        }

        private bool IsReservedPair(string c, string d)
        {
            bool e = false;
            for (int i = 0; i < ReservedDisplayNames.Length; i++)
            {
                e |= TextHelper.EqualsIgnoreCase(c, ReservedDisplayNames[i]) && TextHelper.EqualsIgnoreCase(d, ReservedInternalNames[i]);
            }
            return e;
        }

        public void AddColumnDefinition(BuilderState c)
        {
            bool d = !StringHelper.ToBool(c.GetValue("iskey"), false);
            if (!d)
            {
                PendingErrors.l(c, 0);
            }
            else
            {
                PendingErrors.Add(c);
            }
        }

        static ListColumnsProvider()
        {
            string[] c = new string[1];
            c[0] = "title";
            ReservedDisplayNames = c;
            c = new string[1];
            c[0] = "title";
            ReservedInternalNames = c;
        }

        private static string[] ReservedDisplayNames;

        private static string[] ReservedInternalNames;

        private bool isVersionView;
    }
}
