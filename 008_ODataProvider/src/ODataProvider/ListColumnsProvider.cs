/*
 * Produces the column schema of one list. Execute resolves the list's internal name and template
 * from the connection's table listing, then fetches raw field definitions into PendingErrors
 * through a callback activity. BuildColumnSchema turns each definition into an output column row.
 * For a version view, the fields of the original list are read instead, and on online editions two
 * synthetic version columns are appended. BuildColumnSchema uses connection flags to filter
 * hidden, base-type and lookup columns, pick display or internal names, map source types to data
 * types, add integer _ID companions for lookup-like fields, and make repeated names distinct
 * before each row is pushed.
 */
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
            RequestData.PutValue("List", c.GetVariable("List"));
            string i = "";
            TableInfoList j;
            string l;
            bool p;
            BuilderState r, t;
            bool v;
            try
            {
                // When j.e(e) is true, list and query:table are set to the internal table name
                // from this listing, and basetemplate and isversionview are read. For a version
                // view, originaltablename names the list whose fields are fetched. Any exception
                // here is rethrown as a SharePoint Exception carrying the formatted message.
                j = base.Connection.ListTablesAndViews(null, null, e, true);
                v = !j.e(e);
                if (!v)
                {
                    RequestData.PutValue("list", j.GetExtraInfo6(e, "internaltablename"));
                    RequestData.PutValue("query:table", j.GetExtraInfo6(e, "internaltablename"));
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
            // If nothing set the list name, the caller's List value is used unchanged for both
            // list and query:table.
            v = !StringHelper.IsNullOrEmpty(RequestData.GetValue("list"));
            if (!v)
            {
                RequestData.PutValue("list", e);
                RequestData.PutValue("query:table", e);
            }
            // Cleared before either callback runs, so PendingErrors holds only the definitions
            // fetched by this call.
            PendingErrors.Clear();
            // The version-view branch needs both the flag and a non-empty original table name.
            // Otherwise ListColumnsAction runs against the list chosen above.
            v = !isVersionView || StringHelper.IsNullOrEmpty(d);
            if (!v)
            {
                RequestData.PutValue("list", d);
                ((BusItemCaller)(object)c).CallWithCallback(new ListFieldsActivity(), RequestData, this);
                l = RequestData.GetValue("edition");
                // The two extra columns are added only for the editions "sharepointonline" and
                // "online". Both are visible, non-key, read-only and nullable, and they follow the
                // fetched fields in PendingErrors.
                p = l.Equals("sharepointonline") || l.Equals("online");
                v = !p;
                if (!v)
                {
                    r = SessionFactory.CreateSession();
                    r.PutValue("hidden", "false");
                    r.PutValue("iskey", "false");
                    r.PutValue("isreadonly", "true");
                    r.PutValue("name", "VersionID");
                    r.PutValue("displayname", "Version ID");
                    r.PutValue("description", "The version id of current item.");
                    r.PutValue("type", "integer");
                    r.PutValue("IsNullable", "true");
                    PendingErrors.Add(r);
                    t = SessionFactory.CreateSession();
                    t.PutValue("hidden", "false");
                    t.PutValue("iskey", "false");
                    t.PutValue("isreadonly", "true");
                    t.PutValue("name", "VersionLabel");
                    t.PutValue("displayname", "Version Label");
                    t.PutValue("description", "The version label of current item.");
                    t.PutValue("type", "text");
                    t.PutValue("IsNullable", "true");
                    PendingErrors.Add(t);
                }
            }
            else
            {
                ((BusItemCaller)(object)c).CallWithCallback(new ListColumnsAction(), RequestData, this);
            }
            // The list name and base template passed here decide the calendar, pages and
            // DocumentLibrary cases in BuildColumnSchema.
            BuildColumnSchema(e, i);
        }

        /// <summary>
        /// Works in two passes. The first pass walks PendingErrors, filters and maps each
        /// definition into e in order, and groups the rows in i by their final name. The second
        /// pass renames rows whose name occurs more than once. c is the list name and d the base
        /// template.
        /// </summary>
        public void BuildColumnSchema(string c, string d)
        {
            ValueList<BuilderState> e = new ValueList<BuilderState>();
            StringDictionary<string, ValueList<BuilderState>> i = new StringDictionary<string, ValueList<BuilderState>>();
            // Defaults when a property is unset: showhiddencolumns, usesimplenames,
            // usedisplaynames, normalizeschema and appendInternalName are false;
            // showpredefinedcolumns, getlookupfields, createmultilookupidcolumns and
            // createidcolumns are true.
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
            // normalizeschema overrides getlookupfields. User and lookup columns themselves are
            // then dropped, while their _ID companions can still be created.
            bool av = !t;
            if (!av)
            {
                p = false;
            }
            // calculateddatatype defaults to "Calculated" and is lowercased. The default therefore
            // equals "calculated" below and leaves calculated columns to the ordinary type
            // mapping.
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
                // The display name is used only when usedisplaynames is on and the display name is
                // non-empty; otherwise the internal name is used.
                av = StringHelper.IsNullOrEmpty(aj) ? false : r;
                if (!av)
                {
                    aj = ak;
                }
                // This reduces to: usedisplaynames, a reserved display name, and not the reserved
                // pair. When true, the whole column is skipped. For example, display Title with
                // internal Title is kept, but display Title with internal LinkTitle is dropped.
                av = r && (!r || IsReservedName(aj) && (!IsReservedName(aj) || !IsReservedPair(aj, ak)));
                if (!av)
                {
                    // Key columns, and FileRef in a DocumentLibrary, bypass the filters. Any other
                    // hidden column needs showhiddencolumns, and any other base-type column needs
                    // showpredefinedcolumns.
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
                    // When usesimplenames is on, bf is applied to the chosen name; otherwise bG
                    // is.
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
                    // User and lookup columns are emitted only when getlookupfields holds; every
                    // other type is emitted. The _ID step after this block runs either way.
                    av = al.Equals("user") || al.Equals("lookup") ? p : true;
                    if (av)
                    {
                        am.PutValue("hidden", StringHelper.FormatBool(af));
                        am.PutValue("other:frombasetype", StringHelper.FormatBool(ag));
                        am.PutValue("other:datasourcedatatype", ad.GetValue("type"));
                        am.PutValue("other:displayname", aj);
                        // FileRef in a document library is marked as key regardless of the source
                        // flag.
                        av = d.Equals("DocumentLibrary") && aj.ToLower().Equals("fileref");
                        if (!av)
                        {
                            am.PutValue("iskey", StringHelper.FormatBool(ae));
                        }
                        else
                        {
                            am.PutValue("iskey", "true");
                        }
                        am.PutValue("isreadonly", StringHelper.FormatBool(StringHelper.ToBool(ad.GetValue("readonly"), false)));
                        am.PutValue("internalcolumnname", ak);
                        am.PutValue("columnname", aj);
                        am.PutValue("description", aj + " of type " + ad.GetValue("type"));
                        // A calculated source type takes the configured calculateddatatype when
                        // that is not "calculated"; for example, "String" maps calculated(number)
                        // to "string". Otherwise number maps to double, currency to decimal,
                        // integer or counter to int, boolean to boolean, datetime to datetime, and
                        // everything else to string.
                        av = !al.StartsWith("calculated") || ab.Equals("calculated");
                        if (!av)
                        {
                            am.PutValue("DataTypeName", ab);
                        }
                        else
                        {
                            av = !al.Equals("number") && !al.Equals("calculated(number)");
                            if (!av)
                            {
                                am.PutValue("DataTypeName", "double");
                            }
                            else
                            {
                                av = !al.Equals("currency") && !al.Equals("calculated(currency)");
                                if (!av)
                                {
                                    am.PutValue("DataTypeName", "decimal");
                                }
                                else
                                {
                                    // In a list named calendar (any case), integer and counter
                                    // columns skip the int mapping and fall through to the final
                                    // string branch.
                                    av = !al.Equals("integer") && !al.Equals("counter") || c.ToLower().Equals("calendar");
                                    if (!av)
                                    {
                                        am.PutValue("DataTypeName", "int");
                                    }
                                    else
                                    {
                                        av = !al.Equals("boolean");
                                        if (!av)
                                        {
                                            am.PutValue("DataTypeName", "boolean");
                                        }
                                        else
                                        {
                                            av = !al.Equals("datetime") && !al.Equals("calculated(datetime)");
                                            if (!av)
                                            {
                                                am.PutValue("DataTypeName", "datetime");
                                            }
                                            else
                                            {
                                                av = !al.Equals("note");
                                                if (!av)
                                                {
                                                    am.PutValue("DataTypeName", "string");
                                                    // A note column gets int.MaxValue as its size and a
                                                    // text column gets 255. Other string types get the
                                                    // source columnsize only when it is above zero.
                                                    am.PutValue("columnsize", int.MaxValue.ToString());
                                                }
                                                else
                                                {
                                                    av = !al.Equals("text");
                                                    if (!av)
                                                    {
                                                        am.PutValue("DataTypeName", "string");
                                                        am.PutValue("columnsize", "255");
                                                    }
                                                    else
                                                    {
                                                        am.PutValue("DataTypeName", "string");
                                                        av = ah > 0;
                                                        if (av)
                                                        {
                                                            am.PutValue("columnsize", StringHelper.Gj(ah));
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        // In a list named pages, page_content and publishingpagecontent get size
                        // 10000, replacing any size set above; the names are compared after bf and
                        // lowercasing.
                        av = !c.ToLower().Equals("pages") || !StringHelper.bf(aj).ToLower().Equals("page_content") && !StringHelper.bf(aj).ToLower().Equals("publishingpagecontent");
                        if (!av)
                        {
                            am.PutValue("columnsize", "10000");
                        }
                        // Nullability is the inverse of the source iskey flag.
                        am.PutValue("IsNullable", StringHelper.FormatBool(!ae));
                        e.Add(am);
                        // Rows are grouped in i under their final name so the second pass can find
                        // repeats. A new group is stored under other:displayname, which holds that
                        // same name.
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
                    // Under createidcolumns, an int companion is added for lookup, user and
                    // taxonomyfieldtype fields, and for lookupmulti only when
                    // createmultilookupidcolumns also holds. For example, a field named Author
                    // yields Author and Author_ID, and the companion's description uses the
                    // internal name.
                    av = x && (al.Equals("lookupmulti") && v || al.Equals("lookup") || al.Equals("user") || al.Equals("taxonomyfieldtype"));
                    if (av)
                    {
                        am = Context.CreateItem();
                        aj += "_ID";
                        am.PutValue("hidden", StringHelper.FormatBool(af));
                        am.PutValue("other:frombasetype", StringHelper.FormatBool(ag));
                        am.PutValue("other:datasourcedatatype", ad.GetValue("type") + "_id");
                        am.PutValue("other:displayname", aj);
                        am.PutValue("Filterable", ad.GetValue("filterable"));
                        am.PutValue("iskey", StringHelper.FormatBool(ae));
                        am.PutValue("isreadonly", StringHelper.FormatBool(StringHelper.ToBool(ad.GetValue("readonly"), false)));
                        am.PutValue("internalcolumnname", ak);
                        am.PutValue("columnname", aj);
                        am.PutValue("description", "The id value of " + ak + ".");
                        am.PutValue("DataTypeName", "int");
                        am.PutValue("IsNullable", StringHelper.FormatBool(!ae));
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
            // Only names whose group holds more than one row are renamed here.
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
                        // When appendInternalName and usedisplaynames are both on, base-type rows
                        // get "_" plus their internal name. Every other repeat keeps the name on
                        // its first row and numbers the rest from 2, so three Status rows become
                        // Status, Status2 and Status3.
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
                        am.PutValue("other:displayname", at);
                        am.PutValue("columnname", at);
                    }
                }
            }
            // Rows are pushed in first-pass order through the same work item, which has
            // Remove("*") called on it before each copy.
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

        /// <summary>
        /// Returns a fixed description of the operation's inputs and outputs, built one line at a
        /// time.
        /// </summary>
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

        /// <summary>
        /// A case-insensitive match against any reserved display name; the loop checks every entry
        /// without stopping early.
        /// </summary>
        private bool IsReservedName(string c)
        {
            bool d = false;
            for (int e = 0; e < ReservedDisplayNames.Length; e++)
            {
                d |= TextHelper.EqualsIgnoreCase(c, ReservedDisplayNames[e]);
            }
            return d;
        }

        /// <summary>
        /// True only when both names match entries at the same index, so the two arrays are read in
        /// parallel and must have equal length.
        /// </summary>
        private bool IsReservedPair(string c, string d)
        {
            bool e = false;
            for (int i = 0; i < ReservedDisplayNames.Length; i++)
            {
                e |= TextHelper.EqualsIgnoreCase(c, ReservedDisplayNames[i]) && TextHelper.EqualsIgnoreCase(d, ReservedInternalNames[i]);
            }
            return e;
        }

        /// <summary>
        /// Key definitions go through l with index 0, and all others are appended with Add.
        /// BuildColumnSchema reads PendingErrors in the resulting order.
        /// </summary>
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

        /// <summary>
        /// Both arrays hold only "title", so a reserved pair means the display and internal names
        /// are both title, ignoring case.
        /// </summary>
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

        /// <summary>
        /// Set by Execute only when the list is found in the catalog; false on a new instance.
        /// </summary>
        private bool isVersionView;
    }
}
