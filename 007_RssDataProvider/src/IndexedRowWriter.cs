/*
 * Keeps currentPath, a path string in which array positions appear as bracketed numbers, pushed
 * and popped in step with start and end events, and writes values under the keys of y that match
 * it. BeginColumns scans the keys of y once to set endsWithBracket and hasBracketKey, which switch
 * on the indexed lookups in EmitValue. With emitRow set, WriteIndexes adds counter columns at the
 * length of all.o(): rowMode 1 keeps one counter per distinct all.o() value and rowMode 2 two
 * counters measured against baseLength. EmitRows then sends every finished row on.
 */
using System;

namespace RssDataProvider
{
    internal class IndexedRowWriter : JsonStreamBase
    {
        /// <summary>
        /// Set when a key of y has '[' after its first character; enables the currentPath lookup in
        /// EmitValue, which returns early on a hit.
        /// </summary>
        protected internal bool hasBracketKey = false;

        /// <summary>
        /// Set when a key of y ends with "]"; lets empty values be written under currentPath[n] in
        /// EmitValue.
        /// </summary>
        protected internal bool endsWithBracket = false;

        protected internal JsonBuilder currentPath;

        /// <summary>
        /// Values of currentPath.s() saved before each segment push, indexed by pathDepth.
        /// </summary>
        private int[] pathMarks;

        private int pathDepth;

        /// <summary>
        /// Gates WriteIndexes, which also does nothing when rowMode is 0.
        /// </summary>
        protected internal bool emitRow = false;

        /// <summary>
        /// Last part of every counter column key and generated name in WriteIndexes, as in
        /// path/lastKey.
        /// </summary>
        protected internal string lastKey;

        /// <summary>
        /// In rowMode 2, formatted paths shorter than this are ignored, and a path of exactly this
        /// length only increments counters[0].
        /// </summary>
        private int baseLength;

        /// <summary>
        /// When non-empty in rowMode 2, an extra column named countPrefix plus lastKey carries
        /// counters[0], and EmitRows holds back rows whose value at countOrdinal is empty.
        /// </summary>
        private string countPrefix;

        /// <summary>
        /// 0 writes no counters, 1 counts per all.o() value, and 2 uses counters[0] and
        /// counters[1].
        /// </summary>
        protected internal int rowMode;

        private string separator;

        /// <summary>
        /// In rowMode 1, one slot per distinct all.o() value, numbered in order of first
        /// appearance; rowMode 2 uses only slots 0 and 1.
        /// </summary>
        private int[] counters;

        /// <summary>
        /// Column name for each counters slot, fixed when the slot is created.
        /// </summary>
        private string[] counterNames;

        private ColumnMap<string, int> counterIndex;

        /// <summary>
        /// Position of the counter column in all.x(), looked up only while this is negative; a
        /// negative value makes EmitRows hold back rowMode 2 rows while countPrefix is set.
        /// </summary>
        private int countOrdinal;
        public override void BeginColumns(ClaimCollection d)
        {
            base.BeginColumns(d);
            ClaimEnumerator j;

            if (E)
            {
                j = base.y.L();
                while (j.Cd())
                {
                    string text = (string)j.CR();
                    if (!endsWithBracket && text.EndsWith("]"))
                    {
                        endsWithBracket = true;
                    }
                    if (!hasBracketKey)
                    {
                        // A key such as items[0]/title sets hasBracketKey, while a key starting
                        // with '[' does not, because IndexOf must return more than 0.
                        int num = text.IndexOf('[');
                        if (num > 0)
                        {
                            hasBracketKey = true;
                        }
                    }
                }
            }
        }
        public override void OnStartProperty(string d)
        {
            int num;

            if (((JsonStreamState)this).t != null)
            {
                return;
            }
            base.OnStartProperty(d);
            if (!all.u())
            {
                return;
            }
            try
            {
                // When currentPath is already longer than all.o(), an l or alv event pushes "[n]"
                // if the als entry two from the end is "[", so n = 4 gives [4], and an empty
                // segment otherwise. A named event pushes "/" and the name.
                if ((currentPath.s() > all.o().Length))
                {
                    if (l | alv)
                    {
                        num = als.X() - 2;
                        if (als.i(num).Equals("["))
                        {
                            PushSegment("[", JsonText.FromInt(als.H(num)), "]");
                        }
                        else
                        {
                            PushSegment("");
                        }
                    }
                    else
                    {
                        PushSegment("/", d);
                    }
                }
                else if ((alv && JsonStreamState.c(als, als.X() - 1)))
                {
                    // At or below that length, an alv event for which c holds on the last als
                    // entry still extends the path the same way.
                    num = als.X() - 2;
                    if (als.i(num).Equals("["))
                    {
                        PushSegment("[", JsonText.FromInt(als.H(num)), "]");
                    }
                    else
                    {
                        PushSegment("");
                    }
                }
                else
                {
                    // Otherwise currentPath is rebuilt from the formatted W path as a single
                    // segment, so the next PopSegment hands back the mark taken right after the
                    // reset.
                    pathDepth = -1;
                    currentPath.w(0);
                    PushSegment(ValueFormatter.f(W));
                }
                // Start events count rows only when l also holds; OnEndProperty covers empty-named
                // ends.
                if ((emitRow & l))
                {
                    WriteIndexes();
                }
            }
            catch (Exception ex)
            {
                ((JsonStreamState)this).t = ex;
            }
        }
        public override void OnEndProperty(string d)
        {
            if (((JsonStreamState)this).t != null)
            {
                return;
            }
            try
            {
                // The base handler runs before the segment pop, so it still sees currentPath for
                // the property being closed.
                base.OnEndProperty(d);
                if (!JsonText.IsNullOrEmpty(d))
                {
                    PopSegment();
                }
                // An empty-named end whose W path has exactly the length of all.o() also runs
                // WriteIndexes.
                if (emitRow && all.u() && JsonText.IsNullOrEmpty(d) && W.s() == all.o().Length)
                {
                    WriteIndexes(false);
                }
            }
            catch (Exception ex)
            {
                ((JsonStreamState)this).t = ex;
            }
        }
        protected internal override void EmitValue(string d)
        {
            string text;

            // An empty value is written to a bracketed key of y when one matches, for example a
            // formatted path items and als.H of 2 give items[2]. Processing then continues below.
            if (endsWithBracket && JsonText.IsNullOrEmpty(d))
            {
                int num = als.X() - 1;
                text = ValueFormatter.f(currentPath) + "[" + als.H(num) + "]";
                if (base.y.ContainsKey(text))
                {
                    all.q(text, (string)base.y.T(text), alm);
                }
            }
            // A hit on the full currentPath writes the value under the name y maps it to and ends
            // the method. WX runs first only when that key has '[' after its first character and a
            // length different from W.s().
            if (hasBracketKey)
            {
                text = ValueFormatter.f(currentPath);
                if (base.y.ContainsKey(text))
                {
                    all.q(text, (string)base.y.T(text), alm);
                    if (((text.IndexOf("[") > 0) & (text.Length != W.s())))
                    {
                        base.WX(d, true);
                    }
                    return;
                }
            }
            // Without q and all.u(), only WX runs. With them, an all.o() contained in A while R
            // holds goes to base.EmitValue instead; any other path is recorded with alm through
            // all.u, unless E holds and y maps it.
            if ((q & all.u()))
            {
                if ((base.R && A.Contains(all.o())))
                {
                    base.EmitValue(d);
                    return;
                }
                string j = ValueFormatter.f(currentPath);
                if (!(E && base.y.ContainsKey(j)))
                {
                    all.u(j, alm);
                }
            }
            base.WX(d, true);
        }
        protected internal override void EmitRows()
        {
            // Each row available while all.V() holds has its names and values copied into the
            // settings from O.vp(). It is sent through O.vt(), or through alt.X when alt is set.
            while (all.V())
            {
                L();
                IConnectionSettings2 settings = O.vp();
                settings.SetVectorItems(true);
                settings.SetColumnNames(all.P());
                settings.SetColumnValues(all.x());
                // && binds before ||, so a row is sent when rowMode is not 2, when countPrefix is
                // empty, or when countOrdinal is set and the value at that position is non-empty;
                // otherwise it is not sent, although L() has already run.
                if (rowMode != 2 || JsonText.IsNullOrEmpty(countPrefix) || countOrdinal >= 0 && !JsonText.IsNullOrEmpty(settings.CC(countOrdinal)))
                {
                    if (alt == null)
                    {
                        O.vt();
                    }
                    else
                    {
                        alt.X(O);
                    }
                }
            }
        }
        /// <summary>
        /// Each push saves currentPath.s() first, which gives PopSegment the value to hand back to
        /// currentPath.w.
        /// </summary>
        private void PushSegment(string d)
        {
            pathDepth++;
            pathMarks[pathDepth] = currentPath.s();
            currentPath.Be(d);
        }
        private void PushSegment(string d, string j)
        {
            pathDepth++;
            pathMarks[pathDepth] = currentPath.s();
            currentPath.Be(d).Be(j);
        }
        /// <summary>
        /// The three parts form one segment, so a single PopSegment removes "[", the index and "]"
        /// together.
        /// </summary>
        private void PushSegment(string d, string j, string m)
        {
            pathDepth++;
            pathMarks[pathDepth] = currentPath.s();
            currentPath.Be(d).Be(j).Be(m);
        }
        private void PopSegment()
        {
            // Returns when nothing has been pushed since the last reset, so an unmatched end never
            // reads pathMarks at -1.
            if (pathDepth < 0)
            {
                return;
            }
            currentPath.w(pathMarks[pathDepth]);
            pathDepth--;
        }
        private void WriteIndexes()
        {
            WriteIndexes(false);
        }
        private void WriteIndexes(bool pendingBracket)
        {
            int num;
            string obj;

            int num2;

            string obj2;
            // Counts only when emitRow is set and rowMode is not 0, and only when currentPath has
            // the length of all.o() or R holds and A contains all.o().
            if (!(emitRow && rowMode != 0))
            {
                return;
            }
            if (currentPath.s() != all.o().Length && !(base.R && A.Contains(all.o())))
            {
                return;
            }
            // rowMode 2: obj is the formatted W path when currentPath is empty under R, and the
            // formatted currentPath otherwise.
            if ((rowMode == 2))
            {
                if (currentPath.s() == 0 && base.R)
                {
                    obj = ValueFormatter.f(W);
                }
                else
                {
                    obj = ValueFormatter.f(currentPath);
                }
                num = obj.Length;
                // A path exactly baseLength long only increments counters[0] and writes nothing;
                // the prefixed column later reports that count.
                if (num < baseLength)
                {
                    return;
                }
                if ((num == baseLength))
                {
                    counters[0]++;
                    return;
                }
                // At the length of all.o(), the prefixed column obj/countPrefix+lastKey first gets
                // counters[0]. Then counters[1] is incremented and written under obj/lastKey. Each
                // name comes from y when the key is mapped there, and is generated otherwise.
                if ((obj.Length + (pendingBracket ? 2 : 0)) == all.o().Length)
                {
                    if (!JsonText.IsNullOrEmpty(countPrefix))
                    {
                        string text = obj + "/" + countPrefix + lastKey;
                        if (base.y.ContainsKey(text))
                        {
                            all.q(text, (string)base.y.T(text), JsonText.FromInt(counters[0]));
                        }
                        else
                        {
                            all.q(text, countPrefix + lastKey, JsonText.FromInt(counters[0]));
                        }
                    }
                    counters[1]++;
                    string j = obj + "/" + lastKey;
                    if (base.y.ContainsKey(j))
                    {
                        string text2 = (string)base.y.T(j);
                        all.q(j, text2, JsonText.FromInt(counters[1]));
                        // The first time the written column name is found in all.x(), its position
                        // becomes countOrdinal for the filter in EmitRows.
                        if ((countOrdinal < 0 && all.x().ContainsKey(text2)))
                        {
                            countOrdinal = (int)all.x().T(text2);
                        }
                    }
                    else
                    {
                        all.q(j, lastKey, JsonText.FromInt(counters[1]));
                        if ((countOrdinal < 0 && all.x().ContainsKey(lastKey)))
                        {
                            countOrdinal = (int)all.x().T(lastKey);
                        }
                    }
                }
                else
                {
                    // Otherwise the last segment of obj is replaced by "/" and JsonStreamState.x.
                    // When that equals all.o(), the same two columns are written, with the
                    // prefixed key built from all.o() instead of obj.
                    string j2 = StringHelper.Substring(obj, 0, obj.LastIndexOf("/")) + "/" + JsonStreamState.x;
                    if (all.o().Equals(j2))
                    {
                        if (!JsonText.IsNullOrEmpty(countPrefix))
                        {
                            string text = all.o() + "/" + countPrefix + lastKey;
                            if (base.y.ContainsKey(text))
                            {
                                all.q(text, (string)base.y.T(text), JsonText.FromInt(counters[0]));
                            }
                            else
                            {
                                all.q(text, countPrefix + lastKey, JsonText.FromInt(counters[0]));
                            }
                        }
                        counters[1]++;
                        string j = j2 + "/" + lastKey;
                        if (base.y.ContainsKey(j))
                        {
                            string text3 = (string)base.y.T(j);
                            all.q(j, text3, JsonText.FromInt(counters[1]));
                            if ((countOrdinal < 0 && all.x().ContainsKey(text3)))
                            {
                                countOrdinal = (int)all.x().T(text3);
                            }
                        }
                        else
                        {
                            all.q(j, lastKey, JsonText.FromInt(counters[1]));
                            if ((countOrdinal < 0 && all.x().ContainsKey(lastKey)))
                            {
                                countOrdinal = (int)all.x().T(lastKey);
                            }
                        }
                    }
                }
            }
            else if ((rowMode == 1))
            {
                // rowMode 1: a new all.o() value gets slot counterIndex.Y(), growing the arrays
                // first if that slot is past the end. Its counter starts at 0 and the increment
                // below makes it 1, so the first row of each path is numbered 1 and the next 2.
                if (!counterIndex.ContainsKey(all.o()))
                {
                    num2 = counterIndex.Y();
                    if (num2 >= counters.Length)
                    {
                        GrowCounters();
                    }
                    counterIndex.b(all.o(), num2);
                    counters[num2] = 0;
                    // The generated name joins KeyGenerator.k's result for all.o(), the separator
                    // and lastKey.
                    counterNames[num2] = KeyGenerator.k(all.o(), separator, base.R) + separator + lastKey;
                    // Under R, a name equal to an earlier slot's is rebuilt once with
                    // KeyGenerator.V and true. The scan runs from the newest slot down and stops
                    // at the first match; the new name is not checked again.
                    if (base.R)
                    {
                        int num5 = num2 - 1;
                        while (num5 >= 0)
                        {
                            if (counterNames[num2].Equals(counterNames[num5]))
                            {
                                counterNames[num2] = KeyGenerator.V(all.o(), separator, base.R, true) + separator + lastKey;
                                break;
                            }
                            num5--;
                        }
                    }
                }
                else
                {
                    num2 = counterIndex.h(all.o());
                }
                counters[num2]++;
                // The key is the formatted currentPath plus "/" and lastKey, or all.o() plus "/"
                // and lastKey when R holds and A contains all.o(); a name mapped in y wins over
                // the generated one.
                if (!(base.R && A.Contains(all.o())))
                {
                    obj2 = ValueFormatter.f(currentPath) + "/" + lastKey;
                }
                else
                {
                    obj2 = all.o() + "/" + lastKey;
                }
                if (base.y.ContainsKey(obj2))
                {
                    all.q(obj2, (string)base.y.T(obj2), JsonText.FromInt(counters[num2]));
                }
                else
                {
                    all.q(obj2, counterNames[num2], JsonText.FromInt(counters[num2]));
                }
            }
        }
        private void GrowCounters()
        {
            // Doubles both arrays, for example 8 slots become 16, and copies the entries below
            // counterIndex.Y(), the next slot number.
            int num = counters.Length * 2;
            int[] array = new int[num];
            string[] array2 = new string[num];
            int num2 = 0;
            while (num2 < counterIndex.Y())
            {
                array[num2] = counters[num2];
                array2[num2] = counterNames[num2];
                num2++;
            }
            counters = array;
            counterNames = array2;
        }
    }
}
