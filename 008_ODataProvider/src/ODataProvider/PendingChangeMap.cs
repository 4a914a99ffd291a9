/*
 * Records, per table, conditions keyed by the column they constrain, in two layers. Entries added
 * with the flag set go to this map, and the others go to a lazily created secondary map.
 * GetPendingFor reads both layers for one table and merges them into a fresh store. The keys in
 * that store are copies with their index shifted down by the caller's amount. Only lists that
 * carry the pending flag, or that can borrow a flagged list from the other layer, are kept.
 */
namespace ODataProvider {
using System.Collections.Generic;
using EvdeFen.Sql;

internal class PendingChangeMap : StringDictionary<SqlTable,OrderedStore<ColumnOperand,FlaggedRowList>>, IPendingChangeStore {
    private PendingChangeMap secondary = null;

    /// <summary>
    /// Orders column operands by column name, then by table alias, both case-insensitive, so two
    /// operands with equal name and alias share one key. The identity check returns 0 without
    /// comparing strings.
    /// </summary>
    private sealed class ControlComparer : IComparer<ColumnOperand> {
        public int Compare(ColumnOperand a, ColumnOperand c) {
            bool d = (object)a == (object)c;
            if (d) {
                return 0;
            }
            
            int e = AliasHelper.CompareIgnoreCase(a.GetColumnName(), c.GetColumnName());
            bool f = e != 0;
            if (f) {
                return e;
            }

            int g = AliasHelper.CompareIgnoreCase(a.GetTable().GetAlias(), c.GetTable().GetAlias());
            return g;
        }

        public ControlComparer() {
        }
    }

    /// <summary>
    /// a is the primary store, c the secondary and g the index shift. Returns null when both layers
    /// are null or when no entry survives the merge.
    /// </summary>
    private OrderedStore<ColumnOperand,FlaggedRowList> MergePending(OrderedStore<ColumnOperand,FlaggedRowList> a, OrderedStore<ColumnOperand,FlaggedRowList> c, int g) {
        bool k = a == null && c == null;
        OrderedStore<ColumnOperand,FlaggedRowList> p;
        if (k) {
            p = null;
        } else {
            OrderedStore<ColumnOperand,FlaggedRowList> l = new OrderedStore<ColumnOperand,FlaggedRowList>(new ControlComparer());
            bool m = a != null;
            if (m) {
                foreach (ColumnOperand n in a.Keys) {
                    FlaggedRowList o = a.Lookup(n);
                    FlaggedRowList r = o;
                    // A primary list without the pending flag is kept only when the secondary has
                    // the same key, and then the secondary list replaces it.
                    bool s = o.HasPendingChanges();
                    if (!s) {
                        bool t = c != null && c.ContainsKey(n);
                        if (!t) {
                            continue;
                        }

                        r = c.Lookup(n);
                    }
                    
                    ColumnOperand u = n.Copy(n.GetName(), n.GetTableRef());
                    // Example: with g = 2, an operand at index 5 appears in the result at index 3;
                    // the stored operand itself is not changed.
                    u.SetIndex(u.GetIndex() - g);
                    l.SetValue(u, r);
                    // When both layers hold flagged lists for a key, the result combines the
                    // primary conditions followed by the secondary ones.
                    bool v = c != null && r == o && c.ContainsKey(n);
                    if (v) {
                        FlaggedRowList w = c.Lookup(n);
                        bool x = !w.HasPendingChanges();
                        if (!x) {
                            // The merged list is a copy, so the stored list keeps only its own conditions.
                            r = new FlaggedRowList(true);
                            r.AddRange(o);
                            l.SetValue(u, r);
                            foreach (ConditionNode y in w) {
                                r.Add(y);
                            }
                        }
                    }
                }
            }
            
            
            bool z = c != null;
            if (z) {
                // Keys present in the primary were handled above; secondary-only keys are added
                // only if their list is flagged.
                foreach (ColumnOperand aa in c.Keys) {
                    bool ab = a != null && a.ContainsKey(aa);
                    if (ab) {
                        continue;
                    }

                    FlaggedRowList ac = c.Lookup(aa);
                    bool ad = !ac.HasPendingChanges();
                    if (!ad) {
                        ColumnOperand ae = aa.Copy(aa.GetName(), aa.GetTableRef());
                        ae.SetIndex(ae.GetIndex() - g);
                        l.SetValue(ae, ac);
                    }
                }
            }
            
            p = l.CountEntries() > 0 ? l : null;
        }

        return p;
    }

    public void AddPending(SqlTable a, ColumnOperand c, FlaggedRowList g, bool i) {
        bool d = i;
        if (!d) {
            bool j = secondary == null;
            if (j) {
                secondary = new PendingChangeMap();
            }
            
            // Calls the secondary with true, so the entry lands in that map's own dictionary
            // instead of recursing again.
            secondary.AddPending(a, c, g, true);
            return;
        }
        
        bool l = ContainsKey(a);
        if (l) {
            OrderedStore<ColumnOperand,FlaggedRowList> h = Get(a);
            bool m = h.ContainsKey(c);
            if (!m) {
                h.SetValue(c, g);
            } else {
                FlaggedRowList k = h.Lookup(c);
                foreach (ConditionNode n in g) {
                    k.Add(n);
                }
                
                // Adding an unflagged list clears the flag on the existing list, even if the
                // existing list was flagged.
                bool o = g.HasPendingChanges();
                if (!o) {
                    k.ClearPending();
                }
            }
        } else {
            OrderedStore<ColumnOperand,FlaggedRowList> r = new OrderedStore<ColumnOperand,FlaggedRowList>(new ControlComparer());
            r.SetValue(c, g);
            Put(a, r);
        }
    }

    public OrderedStore<ColumnOperand,FlaggedRowList> GetPendingFor(SqlTable a, int c) {
        OrderedStore<ColumnOperand,FlaggedRowList> g = ContainsKey(a) ? Get(a) : null;
        OrderedStore<ColumnOperand,FlaggedRowList> i = secondary == null ? null : (secondary.ContainsKey(a) ? secondary.Get(a) : null);
        OrderedStore<ColumnOperand,FlaggedRowList> j = MergePending(g, i, c);
        return j;
    }
}
}
