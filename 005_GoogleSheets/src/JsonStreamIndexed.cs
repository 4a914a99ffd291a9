/*
 * Streams JSON values into indexed output rows. PathBuffer mirrors the position below the root
 * path o.d() as a stack of segments ("/name", "[index]" or empty), and Emit looks that path up in
 * the akn element map to write each value through o.q under its mapped name. Initialize scans the
 * map keys to decide whether indexed paths and trailing array indices must be matched. With
 * UseKeyIndex and a non-zero ArrayMode, UpdateRowIndex adds a generated id column holding a
 * running count, on aky starts and on fY ends at the root length. Flush turns each ready entry of
 * o into an output item.
 */
using System;
using GoogleSheets;

namespace GoogleSheets
{
    /// <summary>
    /// segmentOffsets (64 entries) records where each PathBuffer segment begins, and segmentTop
    /// indexes the last one, with -1 meaning none. ArrayMode 1 numbers rows per root in slots of
    /// branchCounts and branchKeys found through branchIndex. ArrayMode 2 uses branchCounts[0] and
    /// [1] and records rowIdIndex for Flush. IdField ("_id" by default) ends every generated id
    /// column key.
    /// </summary>
    class JsonStreamIndexed : JsonStreamBase
    {
        /// @exclude @hide @nodoc
        protected internal bool IsIndexed = false;
        /// @exclude @hide @nodoc
        protected internal bool EndsWithArray = false;
        /// @exclude @hide @nodoc
        protected internal TextBuilder PathBuffer = new TextBuilder();
        /// @exclude @hide @nodoc
        private int[] segmentOffsets = new int[64];
        /// @exclude @hide @nodoc
        private int segmentTop = -1;
        /// @exclude @hide @nodoc
        protected internal bool UseKeyIndex = false;
        /// @exclude @hide @nodoc
        protected internal string IdField = "_id";
        /// @exclude @hide @nodoc
        private int keyLength = -1;
        /// @exclude @hide @nodoc
        private string rowKeyPrefix = null;
        /// @exclude @hide @nodoc
        protected internal int ArrayMode = 0;
        /// @exclude @hide @nodoc
        private string separator = ":";
        /// @exclude @hide @nodoc
        private int[] branchCounts = new int[12];//An array of integer's each one representing a elementMap branch count either for own branch at index [0] or use of row id for case 2.
        /// @exclude @hide @nodoc
        private string[] branchKeys = new string[12];//An array of branch keys for which are used if elementMapKey is different then the element name.
        /// @exclude @hide @nodoc
        private KeyIndexMap<string, int> branchIndex = new KeyIndexMap<string, int>();
        /// @exclude @hide @nodoc
        private int rowIdIndex = -1;//The index of either the elementMapKey or 'id', found in the rows, as passed to the Stream.

        /// @exclude @hide @nodoc
        public JsonStreamIndexed(IRequestContext e)
            : base(e)
        {
        }

        /// @exclude @hide @nodoc
        public override void Initialize(ObjectMap e)
        {
            base.Initialize(e);
            KeyEnumerator k; string l;
            // The keys are scanned only when L is set; otherwise both flags keep their values.
            bool v = !L;
            if (!v)
            {
                for (k = akn.F(); k.HasMoreElements(); )
                {
                    l = (string)k.NextElement();
                    // EndsWithArray is set when any key ends in "]", and IsIndexed when any key
                    // has '[' after its first character. For example, "a/b[0]" sets both, but
                    // "[0]" sets only EndsWithArray, because IndexOf returns 0.
                    v = (EndsWithArray || !l.EndsWith("]"));
                    if(!v)
                    {
                        EndsWithArray = true;
                    }
                    v = (this.IsIndexed || !(l.IndexOf('[') > 0));
                    if (!v)
                    {
                        this.IsIndexed = true;
                    }
                }
            }
        }

        /// @exclude @hide @nodoc
        public override void WriteStart(string e)
        {
            int k;
            bool v;
            
            if(b != null)
            {
            }
            else
            {
                base.WriteStart(e);
                // Nothing is tracked unless o.X() holds.
                v = !base.o.X();
                if (!v)
                {
                    try
                    {
                        // Deeper than the root, akz and aky starts add "[", ErrorContext.fP of the
                        // index and "]" when the entry two below the top of N is "["; otherwise
                        // they add an empty segment. Other starts add "/" plus e.
                        v = PathBuffer.K() <= base.o.d().Length;
                        if (!v)
                        {
                            v = !this.akz && !this.aky;
                            if (!v)
                            {
                                k = N.M() - 2;
                                v = !N.S(k).Equals("[");
                                if (!v)
                                {
                                    this.PushSegment("[", ErrorContext.fP(N.u(k)), "]");
                                }
                                else
                                {
                                    this.PushSegment("");
                                }
                            }
                            else
                            {
                                this.PushSegment("/", e);
                            }
                        }
                        else
                        {
                            // At or above the root length, an akz start for which
                            // JsonStreamContext.B holds on N's top entry adds the same index or
                            // empty segment. Any other start clears the segment stack and restarts
                            // PathBuffer from the full path O.y(V).
                            v = (!this.akz || !JsonStreamContext.B(N, N.M() - 1));
                            if (!v)
                            {
                                k = N.M() - 2;
                                v = !N.S(k).Equals("[");
                                if (!v)
                                {
                                    this.PushSegment("[", ErrorContext.fP(N.u(k)), "]");
                                }
                                else
                                {
                                    this.PushSegment("");
                                }
                            }
                            else
                            {
                                this.segmentTop = -1;
                                PathBuffer.t(0);
                                this.PushSegment(base.O.y(this.V));
                            }
                        }
                        // aky starts update the id columns only when UseKeyIndex is set.
                        v =(!this.UseKeyIndex || !this.aky); 
                        if(!v)
                        {
                            UpdateRowIndex();
                        }
                    }
                    catch (System.Exception l)
                    {
                        b = l;
                    }
                }
            }
        }

        /// @exclude @hide @nodoc
        public override void WriteEnd(string e)
        {
            bool l;
            if(b != null)
            {
            }
            else
            {
                try
                {
                    base.WriteEnd(e);
                    l = ErrorContext.fY(e);
                    // Each non-fY end pops the one segment its start pushed; fY ends leave
                    // PathBuffer unchanged.
                    if(!l)
                    {
                        this.PopSegment();
                    }
                    // An fY end at the root length also updates the id columns when UseKeyIndex
                    // and o.X() hold.
                    l =(!this.UseKeyIndex || !base.o.X() || (!ErrorContext.fY(e) || !(this.V.K() == base.o.d().Length))); 
                    if(!l)
                    {
                        this.UpdateRowIndex(false);
                    }
                }
                catch (System.Exception k)
                {
                    b = k;
                }
                finally
                {
                    
                }
            }
        }
    
        /// @exclude @hide @nodoc
        protected internal override void Emit(string e)
        {
            int k;
            string l;
            // A value at an array tail is also written under PathBuffer plus its index when that
            // key is mapped; for example, "tags" with index 1 gives "tags[1]". This does not end
            // the call.
            if(EndsWithArray && ErrorContext.fY(e))
            {
                k = N.M() - 1;
                l = base.O.y(PathBuffer) + '[' + N.u(k) + ']';
                if(akn.ContainsKey(l))
                {
                    base.o.q(l, (string)akn.O(l), base.E);
                }
            }
            var v = !IsIndexed;
            string z;
            // A mapped PathBuffer path is written via o.q and ends the call. UH(e, true) runs
            // first only when the path has '[' after its start and its length differs from V's.
            if (!v)
            {
                z = base.O.y(PathBuffer);
                if (akn.ContainsKey(z))
                {
                    base.o.q(z, (string)akn.O(z), base.E);
                    v = (z.IndexOf("[") <= 0) || z.Length == V.K();
                    if (!v)
                    {
                        base.UH(e, true);
                    }
                    return;
                }
            }

            // Unmapped values are written only when ako and o.X() hold. Roots listed in akq under
            // J go to base.Emit. Otherwise the path goes through RowRelative to o.u, unless L is
            // set and the path is mapped.
            v = (!ako || !base.o.X());
            if(!v)
            {
                v = (!J || !akq.Contains(base.o.d()));
                string aa;
                if (!v)
                {
                    base.Emit(e);
                    return;
                }
                aa = base.O.y(PathBuffer);
                v =  L && akn.ContainsKey(aa);
                if (!v)
                {
                    base.o.u(RowRelative(aa), base.E);
                }
            }
     
            // Reached by every call that did not return above.
            base.UH(e, true);
        }

        /// @exclude @hide @nodoc
        protected internal override void Flush()
        {
            // Each pass calls m(), fills an output item from o's values and name map, and hands it
            // to h.PushOutput or, when t is set, to t.xV.
            while (base.o.q())
            {
                base.m();
                Item e = this.h.GetOutputItem();
                e.SetIndexed(true);
                e.SetValues(base.o.F());
                e.SetNameMap(base.o.u());
                // An item is skipped when ArrayMode is 2, ErrorContext.fY(rowKeyPrefix) is false,
                // and either rowIdIndex is negative or fY holds for the item's entry at that
                // index.
                if(ArrayMode != 2 || ErrorContext.fY(rowKeyPrefix) || (rowIdIndex >= 0 && !ErrorContext.fY(e.GetEntry(rowIdIndex))))
                {
                    if (base.t == null)
                    {
                        this.h.PushOutput();
                    }
                    else
                    {
                        base.t.xV(this.h);
                    }
                }
            }
        }

        /// <summary>
        /// Each overload records PathBuffer.K() in segmentOffsets before appending, so PopSegment
        /// can pass that offset to PathBuffer.t and drop the whole segment. A 65th nested push
        /// throws, and WriteStart's catch stores the exception in b.
        /// </summary>
        private void PushSegment(string e)
        {
            segmentTop++;
            segmentOffsets[segmentTop] = PathBuffer.K();
            PathBuffer.Append(e);
        }

        private void PushSegment(string e, string k)
        {
            segmentTop++;
            segmentOffsets[segmentTop] = PathBuffer.K();
            PathBuffer.Append(e).Append(k);
       }

        /// <summary>
        /// Builds "[", index, "]" segments in one push, so one pop removes all three parts.
        /// </summary>
        private void PushSegment(string e, string k, string l)
        {
            segmentTop++;
            segmentOffsets[segmentTop] = PathBuffer.K();
            PathBuffer.Append(e).Append(k).Append(l);
        }

        /// <summary>
        /// An empty stack, including after WriteStart resets segmentTop to -1, makes the pop a
        /// no-op.
        /// </summary>
        private void PopSegment()
        {
            bool e = (segmentTop >= 0);
            if (!e)
            {
                return;
            }
            PathBuffer.t(segmentOffsets[segmentTop]);
            segmentTop--;
        }

        private void UpdateRowIndex()
        {
            UpdateRowIndex(false);
        }

        private void UpdateRowIndex(bool e)
        {
            int k;
            string v;
            bool z;
            int ac, ad;

            // Does nothing unless UseKeyIndex is set and ArrayMode is non-zero.
            if (UseKeyIndex && ArrayMode != 0)
            {
                // Continues only when PathBuffer has the root's length, or when J holds and akq
                // contains the root.
                z = (PathBuffer.K() != base.o.d().Length && ! (J && akq.Contains(base.o.d())));
                if (!z)
                {
                    z = (ArrayMode != 2);
                    if (!z)
                    {
                        /* We'll try to extract the key where the element has a an array of arrays in the form of the element: element/0/0/params/_id or just element/0/params/_id
                         *
                         */
                        string key = (PathBuffer.K() == 0 && J) ? base.O.y(V) : base.O.y(PathBuffer);
                        // key is the full V path when PathBuffer is empty under J, and the
                        // PathBuffer path otherwise.
                        k = key.Length;
                        var l = key;
                        // A key shorter than keyLength does nothing. A key of exactly that length
                        // only increments branchCounts[0].
                        z = (l.Length < keyLength);
                        if (!z)
                        {
                            z = (l.Length != keyLength);
                            if (!z)
                            {
                                branchCounts[0]++;
                            }
                            else
                            {
                                // A key as long as the root (plus 2 when e is true) gets an
                                // optional prefixed id column valued by branchCounts[0], then the
                                // IdField column numbered by branchCounts[1].
                                z = ((l.Length + (e ? 2 : 0)) != base.o.d().Length);
                                if (!z)
                                {
                                    z = ErrorContext.fY(rowKeyPrefix);
                                    if (!z)
                                    {
                                        v = l.ToString() + '/' + rowKeyPrefix + IdField;
                                        // The column name comes from akn when the column key is
                                        // mapped; otherwise the prefix plus IdField is used as the
                                        // name.
                                        z = !akn.ContainsKey(v);
                                        if(!z)
                                        {
                                            base.o.q(v, (string)akn.O(v), ErrorContext.fP(branchCounts[0]));
                                        } else {
                                            base.o.q(v, rowKeyPrefix + IdField, ErrorContext.fP(branchCounts[0]));
                                        }
                                    }
                                    // branchCounts[1] counts rows, so the first row writes
                                    // ErrorContext.fP(1), the next fP(2).
                                    branchCounts[1]++;
                                    var m = l + '/' + IdField;
                                    z = !akn.ContainsKey(m);
                                    if(!z)
                                    {
                                        var id = (string)akn.O(m);
                                        base.o.q(m, id, ErrorContext.fP(branchCounts[1]));
                                        // rowIdIndex is fixed the first time the id column name
                                        // appears in o.u(), giving Flush the entry to check.
                                        z = !(rowIdIndex < 0 && base.o.u().ContainsKey(id));
                                        if (!z)
                                        {
                                            rowIdIndex = (int)base.o.u().O(id);
                                        }
                                    } else {
                                        base.o.q(m, IdField, ErrorContext.fP(branchCounts[1]));
                                        z = !(rowIdIndex < 0 && base.o.u().ContainsKey(IdField));
                                        if (!z)
                                        {
                                            rowIdIndex = (int)base.o.u().O(IdField);
                                        }
                                    }
                                }
                                else
                                {
                                    /* Aggregate with an Array */
                                    var ag = StringHelper.Substring(key, 0, key.LastIndexOf("/")) + "/" + JsonStreamContext.akl;
                                    // Otherwise ag is the part of key before its last '/', plus
                                    // "/" and JsonStreamContext.akl. Only when the root equals ag
                                    // does the key get the same id columns, with the prefix column
                                    // keyed on the root.
                                    var ol = base.o.d().Equals(ag);
                                    if(ol)
                                    {
                                        if(!ErrorContext.fY(rowKeyPrefix))
                                        {
                                            v = base.o.d() + '/' + rowKeyPrefix + IdField;
                                            z = !akn.ContainsKey(v);
                                            if (!z)
                                            {
                                                base.o.q(v, (string)akn.O(v), ErrorContext.fP(branchCounts[0]));
                                            } else {
                                                base.o.q(v, rowKeyPrefix + IdField, ErrorContext.fP(branchCounts[0]));
                                            }
                                        }
                                        // Same numbering and rowIdIndex capture as the root-length
                                        // case above.
                                        branchCounts[1]++;
                                        var m = ag + '/' + IdField;
                                        z = !akn.ContainsKey(m);
                                        if(!z)
                                        {
                                            var id = (string)akn.O(m);
                                            base.o.q(m, id, ErrorContext.fP(branchCounts[1]));
                                            z = !(rowIdIndex < 0 && base.o.u().ContainsKey(id));
                                            if (!z)
                                            {
                                                rowIdIndex = (int)base.o.u().O(id);
                                            }
                                        } else {
                                            base.o.q(m, IdField, ErrorContext.fP(branchCounts[1]));
                                            z = !(rowIdIndex < 0 && base.o.u().ContainsKey(IdField));
                                            if (!z)
                                            {
                                                rowIdIndex = (int)base.o.u().O(IdField);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        z = (ArrayMode != 1);
                        if(!z)
                        {
                            // A root seen for the first time takes the next slot, branchIndex.B(),
                            // growing the arrays first when that slot is past their end. Its count
                            // starts at 0, and its default column name is PathUtility.J of the
                            // root, then separator and IdField (for example ending ":_id").
                            z = branchIndex.ContainsKey(base.o.d());
                            if (!z)
                            {
                                ac = branchIndex.B();
                                z = (ac < branchCounts.Length);
                                if (!z)
                                {
                                    GrowBranches();
                                }
                                branchIndex.R(base.o.d(), ac);
                                branchCounts[ac] = 0;
                                branchKeys[ac] = PathUtility.J(base.o.d(), separator, J) + separator + IdField;
                                z = !J;
                                if (!z)
                                {
                                    // Under J, a default name equal to an earlier branch's is
                                    // rebuilt once with PathUtility.w(..., true).
                                    for (ad = ac - 1; ad >= 0; ad--)
                                    {
                                        z = !branchKeys[ac].Equals(branchKeys[ad]);
                                        if (!z)
                                        {
                                            branchKeys[ac] = PathUtility.w(base.o.d(), separator, J, true) + separator + IdField;
                                            break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                ac = branchIndex.m(base.o.d());
                            }
                            // The per-branch count becomes 1 for a branch's first row and 2 for
                            // the next.
                            branchCounts[ac]++;
                            // The id column key is PathBuffer plus "/" and IdField, or the root
                            // itself when J holds and akq lists it. Its name comes from akn when
                            // mapped, otherwise from branchKeys.
                            z =( J && akq.Contains(base.o.d())); 
                            if(!z)
                            {
                                v = base.O.y(PathBuffer) + '/' + IdField;
                            } else {
                                v = base.o.d() + '/' + IdField;
                            }
                            z = !akn.ContainsKey(v);
                            if(!z)
                            {
                                base.o.q(v, (string)akn.O(v), ErrorContext.fP(branchCounts[ac]));
                            } else {
                                base.o.q(v, branchKeys[ac], ErrorContext.fP(branchCounts[ac]));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Doubles both arrays (12 to 24) and copies the first branchIndex.B() slots. It runs
        /// before the new root is added to branchIndex, so every existing branch is carried over.
        /// </summary>
        private void GrowBranches()
        {
            int k = (branchCounts.Length * 2);
            int[] e = new int[k];
            string[] l = new string[k];
            int v;
            for(v=0; v < branchIndex.B();v++)
            {
                e[v] = branchCounts[v];
                l[v] = branchKeys[v];
            }
            branchCounts = e;
            branchKeys = l;
        }
    }
}
