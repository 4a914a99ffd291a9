/*
 * Turns JSON start, raw-value and end events into rows in two phases, joined by rowEmitted.
 * pathBuilder holds the slash-separated path of named properties. WriteValue sends values to
 * rowOutput while rowOutput.u() holds, and a value found at lastKeyPath becomes an entry of
 * columnNames, aliased or prefixed. After that, values go to rowTarget, keyed by columnOrdinal and
 * named from columnNames, or from columnIndexMap when SetColumns supplied one. FlushHeaderRows and
 * FlushRows pass finished rows to jsonWriter or rowHandler. The three event handlers store
 * exceptions in t and return at once while one is stored.
 */
using System;

namespace RssDataProvider
{
    internal class JsonRowWriter : JsonStreamState, IRowSink
    {
        protected internal ColumnList<string> columnNames;

        /// <summary>
        /// Compared with the path at each "{" or "[" and at each named end before rowEmitted; moved
        /// up one level while no column names have been collected.
        /// </summary>
        protected internal string previousPath;

        /// <summary>
        /// A value written at exactly this path becomes a column name instead of a cell.
        /// </summary>
        protected internal string lastKeyPath;

        /// <summary>
        /// Path, or ResolveKey match, at which a "{" or "[" starts a rowTarget entry.
        /// </summary>
        protected internal string currentKey;

        /// <summary>
        /// When set, a named end anywhere but this path pops its path without writing while
        /// rowTarget.u() holds, and a closing "}" leaves the rowTarget entry open.
        /// </summary>
        protected internal string arrayColumn;

        /// <summary>
        /// Built by SetColumns; a hit writes the cell under the mapped name ahead of every ordinal
        /// rule in WriteValue.
        /// </summary>
        protected internal ClaimCollection columnIndexMap;

        /// <summary>
        /// Consulted only when useAliases is set; an alias found here replaces the collected name,
        /// and namePrefix is then not applied.
        /// </summary>
        protected internal ClaimCollection aliasMap;

        /// <summary>
        /// Column under which each collected name is stored in rowOutput.
        /// </summary>
        private string headerColumn;

        private string namePrefix;

        protected internal RowTable rowOutput;

        protected internal RowTable rowTarget;

        /// <summary>
        /// Latest raw value, cleared at every start event and after each write attempt.
        /// </summary>
        protected internal string pendingValue;

        private ContextStack contextStack;

        /// <summary>
        /// Raw text kept only while contextStack.E() is false, and cleared in the finally block of
        /// every end event.
        /// </summary>
        private string rawValue;

        protected internal JsonBuilder pathBuilder;

        /// <summary>
        /// pathBuilder.s() saved before each PushPath; GrowPathMarks enlarges the array before a
        /// push can run past its end.
        /// </summary>
        private int[] pathMarks;

        private int pathDepth;

        protected internal bool hasColumns = false;

        protected internal bool useAliases = false;

        /// <summary>
        /// Set to FirstIndex in OnStartProperty before rowEmitted is set; while it is FirstIndex,
        /// FlushRows builds an explicit column position map.
        /// </summary>
        private int indexState;

        /// <summary>
        /// Becomes true when the header phase ends; FlushRows does nothing until then.
        /// </summary>
        internal bool rowEmitted = false;

        /// <summary>
        /// Cell position within the current rowTarget entry. It is set to -1 when the entry closes
        /// and increased by each empty-named end or arrayColumn match, so the first such end gives
        /// 0.
        /// </summary>
        internal int columnOrdinal;

        /// <summary>
        /// Switches the currentKey, rowTarget and arrayColumn comparisons to ResolveKey and
        /// JsonText.MatchesPattern, and makes WriteValue key cells by arrayColumn.
        /// </summary>
        internal bool lowerCaseColumns;

        /// <summary>
        /// Cache of ResolveKey matches, one per path.
        /// </summary>
        protected internal ClaimCollection renamedKeys;

        /// <summary>
        /// Set when a "[" opens at the row target and cleared by any raw value; read when the
        /// target closes to decide whether rowTarget.P() runs.
        /// </summary>
        protected internal bool valuePending = false;

        protected internal JsonWriterSink jsonWriter;

        protected internal TokenReader tokenStack;

        protected internal RowHandler rowHandler;

        /// <summary>
        /// inObject and inArray describe only the latest start token and are both reset at every
        /// start event.
        /// </summary>
        protected internal bool inObject = false;

        protected internal bool inArray = false;
        public virtual void SetColumns(ClaimCollection b)
        {
            // hasColumns is false for a null b or when b.b() is 0, which turns off the
            // columnIndexMap lookups in WriteValue and FlushRows.
            columnIndexMap = T(b, base.l);
            hasColumns = (b != null && b.b() > 0);
        }
        public virtual void OnRawValue(string b)
        {
            if (t == null)
            {
                try
                {
                    // Token kind 5 clears the value and kind 2 passes it through JsonText.Trim;
                    // other kinds keep the raw text. Which JSON types these numbers stand for is
                    // set in the token reader.
                    if ((tokenStack.t() == 5))
                    {
                        pendingValue = null;
                    }
                    else if ((tokenStack.t() == 2))
                    {
                        pendingValue = JsonText.Trim(b, true);
                    }
                    else
                    {
                        pendingValue = b;
                    }
                    // rawValue is kept only while contextStack.E() is false; OnEndProperty hands
                    // it to contextStack.E.
                    if ((!contextStack.E()))
                    {
                        rawValue = b;
                    }
                    // A raw value clears the valuePending set by an opening "[", so closing that
                    // array does not call rowTarget.P().
                    valuePending = false;
                }
                catch (Exception ex)
                {
                    t = ex;
                }
            }
        }
        public virtual void OnStartProperty(string b)
        {
            string text;

            if (t != null)
            {
                return;
            }
            valuePending = false;
            try
            {
                // Enlarges pathMarks before the push below could index past its end; at depth 7 of
                // 8 slots, the array becomes 16 long.
                if ((pathDepth == pathMarks.Length - 1))
                {
                    GrowPathMarks();
                }
                inObject = false;
                inArray = false;
                if ((b.Equals("{")))
                {
                    inObject = true;
                }
                else if ((b.Equals("[")))
                {
                    inArray = true;
                }
                else
                {
                    // Only named properties extend pathBuilder; "{" and "[" leave it unchanged and
                    // are handled below.
                    PushPath("/" + b);
                }
                if ((inObject | inArray))
                {
                    // Before an object or array opens, pending rows are flushed: header rows while
                    // rowOutput.u() is false and no row has been emitted, and otherwise data rows
                    // when rowTarget.u() is false.
                    if (!rowOutput.u() && !rowEmitted)
                    {
                        FlushHeaderRows();
                    }
                    else if (!rowTarget.u())
                    {
                        FlushRows();
                    }
                    text = pathBuilder.ToString();
                    // Before rowEmitted, reaching previousPath again starts a new rowOutput entry.
                    // Otherwise a path equal to currentKey, after ResolveKey when lowerCaseColumns
                    // is set, starts a rowTarget entry.
                    if (!rowEmitted && previousPath.Equals(text))
                    {
                        rowOutput.i(text);
                    }
                    else
                    {
                        if ((lowerCaseColumns))
                        {
                            text = ResolveKey(text);
                        }
                        if (currentKey.Equals(text))
                        {
                            rowTarget.i(text);
                            // When contextStack.E() holds and c holds for the last token entry,
                            // the path goes to contextStack.D and columnOrdinal advances by one.
                            if ((contextStack.E() && JsonStreamState.c(tokenStack, tokenStack.X() - 1)))
                            {
                                contextStack.D(text);
                                columnOrdinal++;
                            }
                            if (!rowEmitted)
                            {
                                // Set only while the header phase is still running, so the next
                                // FlushRows builds the column position map.
                                indexState = FirstIndex;
                            }
                        }
                    }
                    if (inArray && rowTarget.u())
                    {
                        valuePending = true;
                    }
                    if ((!contextStack.E()))
                    {
                        if ((inArray))
                        {
                            contextStack.N(tokenStack.i(tokenStack.X() - 2));
                        }
                        else if ((inObject))
                        {
                            contextStack.i(tokenStack.i(tokenStack.X() - 2));
                        }
                    }
                }
                // Every start event drops pendingValue, so only a value read after the latest
                // start can be written by an end event.
                pendingValue = null;
            }
            catch (Exception ex2)
            {
                t = ex2;
            }
        }
        public virtual void OnEndProperty(string b)
        {
            bool flag;
            int num2;
            string path;

            if (t != null)
            {
                return;
            }
            flag = false;
            // A num2 of 0 makes this end also flush data rows and pop the path further down.
            num2 = tokenStack.X() - 1;
            try
            {
                if (!contextStack.E())
                {
                    if (b.Equals("]"))
                    {
                        contextStack.i();
                        // When contextStack.j() holds after a closing marker, f() and G() are
                        // written through WriteValue and the method returns. All row handling
                        // below is skipped; only the finally block still runs.
                        if (contextStack.j())
                        {
                            WriteValue(contextStack.f(), contextStack.G());
                            contextStack.N();
                            return;
                        }
                    }
                    else if (b.Equals("}"))
                    {
                        contextStack.D();
                        if (contextStack.j())
                        {
                            WriteValue(contextStack.f(), contextStack.G());
                            contextStack.N();
                            return;
                        }
                    }
                    else if (JsonText.IsNullOrEmpty(b) || (tokenStack.t() != 0 && tokenStack.t() != 1))
                    {
                        // An empty name, or a token kind other than 0 and 1, passes the name and
                        // rawValue to contextStack.E unless j() already holds.
                        if (!contextStack.j())
                        {
                            contextStack.E(b, rawValue);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                t = ex;
            }
            finally
            {
                // Cleared even after an exception, so raw text is never reused by a later end
                // event.
                rawValue = null;
            }
            path = pathBuilder.ToString();
            // Closing markers, and any end with num2 of 0, finish entries. The rowOutput entry at
            // its own path is closed and flushed, and rowEmitted is set when lastKeyPath is empty
            // or equals previousPath.
            if (b.Equals("}") || b.Equals("]") || num2 == 0)
            {
                try
                {
                    if (rowOutput.u() && path.Equals(rowOutput.o()))
                    {
                        rowOutput.G();
                        FlushHeaderRows();
                        if ((JsonText.IsNullOrEmpty(lastKeyPath) || lastKeyPath.Equals(previousPath)))
                        {
                            rowEmitted = true;
                        }
                    }
                    else if (rowTarget.u() && ((lowerCaseColumns && JsonText.MatchesPattern(rowTarget.o(), path + "/" + JsonStreamState.x)) || rowTarget.o().Equals(path)))
                    {
                        // Closing the rowTarget entry resets columnOrdinal to -1. With arrayColumn
                        // set, a "}" leaves the entry open.
                        if (JsonText.IsNullOrEmpty(arrayColumn) || !b.Equals("}"))
                        {
                            rowTarget.G();
                            columnOrdinal = -1;
                            // rowTarget.P() runs only when the array opened at the target saw no
                            // raw value, rowTarget.u() is false and rowTarget.V() true after G(),
                            // and D is false for entry num2.
                            if ((valuePending && !rowTarget.u() && rowTarget.V() && !JsonStreamState.D(tokenStack, num2)))
                            {
                                rowTarget.P();
                            }
                        }
                    }
                    else if ((rowOutput.V()))
                    {
                        FlushHeaderRows();
                    }
                    valuePending = false;
                    // At num2 of 0, all data rows are flushed and the path popped before
                    // returning.
                    if (num2 == 0)
                    {
                        FlushRows();
                        PopPath();
                    }
                }
                catch (Exception ex2)
                {
                    t = ex2;
                }
                return;
            }
            if (JsonText.IsNullOrEmpty(b))
            {
                // Empty-named ends either restart the rowOutput entry at its own path or advance
                // columnOrdinal for rowTarget, and they skip the previousPath test below.
                flag = true;
                if (rowOutput.u() && path.Equals(rowOutput.o()))
                {
                    try
                    {
                        rowOutput.G();
                        FlushHeaderRows();
                        rowOutput.i(path);
                    }
                    catch (Exception ex3)
                    {
                        t = ex3;
                    }
                }
                else if (rowTarget.u())
                {
                    columnOrdinal++;
                }
            }
            else if (rowTarget.u() && !JsonText.IsNullOrEmpty(arrayColumn))
            {
                if (lowerCaseColumns && JsonText.MatchesPattern(arrayColumn, path))
                {
                    columnOrdinal++;
                }
                else if (arrayColumn.Equals(path))
                {
                    columnOrdinal++;
                }
                else
                {
                    PopPath();
                    return;
                }
            }
            if ((!rowEmitted && !flag && path.Equals(previousPath)))
            {
                // Before rowEmitted, a named end at previousPath with rowOutput.u() false and no
                // names collected moves previousPath up one level, so /rss/channel/item becomes
                // /rss/channel. Otherwise the header phase ends.
                if ((!rowOutput.u() && columnNames.E() == 0))
                {
                    previousPath = StringHelper.Substring(previousPath, 0, previousPath.LastIndexOf('/'));
                    rowOutput.i(previousPath);
                }
                else
                {
                    rowEmitted = true;
                }
            }
            // Named ends of token kind 0 or 1 pop the path without writing a value.
            if (!flag && (tokenStack.t() == 1 || tokenStack.t() == 0))
            {
                PopPath();
                return;
            }
            try
            {
                bool written = WriteCurrentValue();
                // A successful write while contextStack.E() is false is followed by
                // contextStack.N().
                if ((written && !contextStack.E()))
                {
                    contextStack.N();
                }
            }
            catch (Exception ex4)
            {
                t = ex4;
            }
            pendingValue = null;
            // An empty-named end keeps the path when its token entry is "["; every other end that
            // reaches this point pops it.
            if ((!(flag && tokenStack.i(num2).Equals("["))))
            {
                PopPath();
            }
        }
        /// <summary>
        /// Indexed keys, comments and directives reach this writer through IRowSink but are
        /// ignored.
        /// </summary>
        public void OnIndexedKey(int b, string e)
        {
        }
        public void OnComment(string b)
        {
        }
        public void OnDirective(string b)
        {
        }
        protected internal virtual bool WriteCurrentValue()
        {
            // Writes pendingValue at the current path; the result says whether any table took it.
            return WriteValue(pathBuilder.ToString(), pendingValue);
        }
        protected internal virtual bool WriteValue(string b, string e)
        {
            string text;

            // While rowOutput.u() is false, a columnIndexMap hit writes the cell under the mapped
            // name. Otherwise a rowTarget entry takes the value when contextStack.E() or
            // contextStack.j() holds, and false is returned if neither applies.
            if (!rowOutput.u())
            {
                if ((hasColumns && columnIndexMap.ContainsKey(b)))
                {
                    rowTarget.q(b, (string)columnIndexMap.T(b), e);
                    return true;
                }
                if ((rowTarget.u() && (contextStack.E() || contextStack.j())))
                {
                    if ((!rowEmitted))
                    {
                        // Before rowEmitted, cells are keyed by path and ordinal with no name, so
                        // /item/title with columnOrdinal 2 gives /item/title[2].
                        rowTarget.u(b + "[" + columnOrdinal + "]", e);
                    }
                    else
                    {
                        // After rowEmitted, the ordinal must lie from 0 to columnNames.E() - 1 and
                        // picks the column name. The -1 left by a closed entry throws FtpException
                        // unless an end event advances it first.
                        if ((!(columnOrdinal >= 0 && columnOrdinal < columnNames.E())))
                        {
                            throw new FtpException("JsonStreamRow", "Invalid column index (" + columnOrdinal + ") for the identified columns (size = " + columnNames.E() + ").");
                        }
                        if (lowerCaseColumns && !JsonText.IsNullOrEmpty(arrayColumn))
                        {
                            rowTarget.q(arrayColumn + "[" + columnOrdinal + "]", columnNames.M(columnOrdinal), e);
                        }
                        else
                        {
                            rowTarget.q(b + "[" + columnOrdinal + "]", columnNames.M(columnOrdinal), e);
                        }
                    }
                    return true;
                }
                return false;
            }
            // While rowOutput.u() holds, values at any path but lastKeyPath are stored as header
            // cells. A value at lastKeyPath becomes a new column name, taken from aliasMap when
            // useAliases finds it, and otherwise given namePrefix and ":", so ns and title give
            // ns:title.
            if ((!lastKeyPath.Equals(b)))
            {
                rowOutput.u(b, e);
                return true;
            }
            text = e;
            if ((useAliases && aliasMap.ContainsKey(text)))
            {
                text = (string)aliasMap.T(text);
            }
            else if ((!JsonText.IsNullOrEmpty(namePrefix)))
            {
                text = namePrefix + ":" + text;
            }
            columnNames.Add(text);
            rowOutput.q(b, headerColumn, text);
            return true;
        }
        protected internal void PushPath(string b)
        {
            pathDepth++;
            pathMarks[pathDepth] = pathBuilder.s();
            pathBuilder.Be(b);
        }
        protected internal void PopPath()
        {
            // There is no depth check here, so each call must follow a matching PushPath.
            pathBuilder.w(pathMarks[pathDepth]);
            pathDepth--;
        }
        private void FlushHeaderRows()
        {
            // Each row that rowOutput.V() reports is copied into jsonWriter's settings and sent
            // with vt, or handed to rowHandler.g when a handler is set.
            while (rowOutput.V())
            {
                IConnectionSettings2 settings = jsonWriter.vp();
                settings.SetVectorItems(true);
                settings.SetColumnNames(rowOutput.P());
                settings.SetColumnValues(rowOutput.x());
                if (rowHandler == null)
                {
                    jsonWriter.vt();
                }
                else
                {
                    rowHandler.g(jsonWriter);
                }
            }
        }
        private void FlushRows()
        {
            int num;
            string name;
            if (!rowEmitted)
            {
                return;
            }
            while (rowTarget.V())
            {
                IConnectionSettings2 settings = jsonWriter.vp();
                settings.SetVectorItems(true);
                settings.SetColumnNames(rowTarget.P());
                // In the FirstIndex state, a map of column names to positions is built, so title
                // and link give title 0 and link 1. When rowTarget.x() holds more entries than
                // columnNames, it is extended with the columnIndexMap names found in
                // rowTarget.x(), lower-cased when l holds, and it is then handed to rowTarget.k.
                if ((indexState == FirstIndex))
                {
                    ClaimCollection columns = new ClaimCollection();
                    num = 0;
                    while (num < columnNames.E())
                    {
                        columns.Q(columnNames.M(num), num);
                        num++;
                    }
                    if (hasColumns && rowTarget.x().b() > columnNames.E())
                    {
                        ClaimEnumerator enumerator = columnIndexMap.L();
                        while (enumerator.Cd())
                        {
                            name = (string)enumerator.CR();
                            string text = base.l ? ((string)columnIndexMap.T(name)).ToLower() : (string)columnIndexMap.T(name);
                            if (rowTarget.x().ContainsKey(text))
                            {
                                columns.Q(text, (int)rowTarget.x().T(text));
                            }
                        }
                    }
                    settings.SetColumnValues(columns);
                    rowTarget.k(columns);
                }
                settings.SetColumnValues(rowTarget.x());
                if (rowHandler == null)
                {
                    jsonWriter.vt();
                }
                else
                {
                    // Data rows go to rowHandler.F, while header rows use rowHandler.g.
                    rowHandler.F(jsonWriter);
                }
            }
        }
        private void GrowPathMarks()
        {
            // Copies marks 0 through pathDepth into an array twice as long.
            int num = pathMarks.Length * 2;
            int[] array = new int[num];
            int num2 = 0;
            while (num2 <= pathDepth)
            {
                array[num2] = pathMarks[num2];
                num2++;
            }
            pathMarks = array;
        }
        /// <summary>
        /// Maps a path to the configured key it matches under JsonText.MatchesPattern and caches the match in
        /// renamedKeys. When the key ends with the placeholder x, the E test must also pass. Paths
        /// that match nothing resolve to an empty string, which never equals currentKey.
        /// </summary>
        private string ResolveKey(string b)
        {
            string result;
            if (renamedKeys.ContainsKey(b))
            {
                result = (string)renamedKeys.T(b);
            }
            else
            {
                if (JsonText.MatchesPattern(currentKey, b) &&
                    (!currentKey.EndsWith(JsonStreamState.x) || E(b, currentKey)))
                {
                    renamedKeys.Q(b, currentKey);
                    return currentKey;
                }
                result = "";
            }
            return result;
        }
        public static string ColumnNameLabel = "columnname";

        public static int UnsetIndex = 0;

        /// <summary>
        /// indexState starts at its default of 0, equal to UnsetIndex, until OnStartProperty sets
        /// FirstIndex.
        /// </summary>
        public static int FirstIndex = 1;
    }
}
