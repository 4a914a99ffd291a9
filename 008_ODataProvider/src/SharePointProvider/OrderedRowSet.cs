/*
 * Collects result rows up to a limit and replays them. Without ordering columns the rows come back
 * in insertion order from the list itself; with ordering columns they come back in key order
 * through a sorted index. The index stores each row under a key built from the ordering columns
 * and also links the keys into a forward chain, so reading follows successor links instead of
 * searching again. Reset must run before reading: it restarts the list position, and for the index
 * it builds bound keys from a given row and starts the chain at the first key not below the lower
 * bound.
 */
using EvdeFen.Sql;
using System.Collections.Generic;
using System;
namespace SharePointProvider {

    internal class OrderedRowSet:ItemList<Row> {
        private int maxRows;

        private int position=0;

        private SortedKeyIndex index=null;

        public OrderedRowSet(int limit, OrderedMap<IColumnNode, DirtyFlag> order) {
            // A limit below 1 is raised to 1, so with limit 0 TryAddRow accepts one row and then
            // reports the set as full.
            maxRows=limit<1? 1: limit;
            // With no ordering columns the index stays null, and all reads and writes use the base
            // list.
            if (order!=null&&order.GetCount()>0) index=new SortedKeyIndex(order);
        }

        public void Reset(Row c) {
            if (index!=null) {
                index.Rewind(c);
            }
            position=0;
        }

        public Row ReadNext() {
            if (index!=null) {
                return index.ReadRow();
            } else {
                // Position counts rows already returned. For example, with 3 rows the calls return
                // rows 0, 1 and 2, then null.
                if (position+1>Size()) {
                    return null;
                } else {
                    return Get(position++);
                }
            }
        }

        /// <summary>
        /// Returns false for a null row. Otherwise it stores the row and returns whether another
        /// row still fits: with maxRows 2, the first add returns true and the second false.
        /// </summary>
        public bool TryAddRow(Row c) {
            if (c==null) {
                return false;
            } else if (index!=null) {
                index.AddRow(c);
                return index.Count<maxRows;
            } else {
                Add(c);
                return Size()<maxRows;
            }
        }

        public int GetRowCount() {
            int result=index!=null? index.Count: Size();
            return result;
        }

        /// <summary>
        /// Unlinks the keys before emptying the index, then clears the base list as well.
        /// </summary>
        public override void Clear() {
            if (index!=null) {
                index.ClearKeys();
            }
            base.Clear();
        }

        /// <summary>
        /// Delegates to KeyList.Compare2, which defines the sort order of the index.
        /// </summary>
        private sealed class ItemComparer: IComparer<IRecordList> {
            public int Compare(IRecordList val1, IRecordList val2) {
                int result=val1.Compare2(val2);
                return result;
            }
        }

        /// <summary>
        /// A sort key that also acts as a linked-list node: MergeFrom sets the successor and Clone
        /// returns it.
        /// </summary>
        private sealed class KeyList:RowBuilder, IRecordList, Row {
            private IRecordList next;

            // Insertion order of a row key; zero for bound keys.
            internal long order=0;
            
            public KeyList(int size):base(size) {
            }

            public int Compare2(IRecordList o) {
                int result;
                // Returns Int32.MaxValue against null, so a null key sorts below every key.
                if (o==null) {
                    result=Int32.MaxValue;
                } else if (this==o) {
                    result=0;
                } else {
                    // Compares entry by entry and stops at the first difference; for example, (1,
                    // "a") against (1, "b") is decided by the second entry. Equal prefixes fall
                    // back to the length difference. Only when both are row keys with a nonzero
                    // order does insertion order break a tie, so rows with equal values still get
                    // distinct keys in the SortedList, which rejects duplicates.
                    int i=0;
                    foreach (IEntry v in this) {
                        IEntry o1=o.Get(i);
                        int r=v.CompareTo(o1);
                        if (r!=0) {
                            return r;
                        }
                        i++;
                    }
                    result=Length()-o.Length();
                    KeyList k=o as KeyList;
                    if (result==0&&k!=null&&order!=0&&k.order!=0) {
                        result=order.CompareTo(k.order);
                    }
                }

                return result;
            }

            public IRecordList Clone() {
                return next;
            }

            public void MergeFrom(IRecordList l) {
                next=l;
            }
        }

        /// <summary>
        /// The lowerBound key acts as a head sentinel whose successor is the first key in range,
        /// and current is the last key handed out by ReadRow.
        /// </summary>
        private sealed class SortedKeyIndex:NeighborSortedList<IRecordList, Row> {    
            private IRecordList lowerBound;

            private IRecordList upperBound;

            private IRecordList current;
            
            private ItemList<IColumnNode> columns;

            private OrderedMap<IColumnNode,DirtyFlag> map;

            /// <summary>
            /// Stamps each new row key's order, starting at 1, so zero stays free for bound keys.
            /// </summary>
            private long added=0;

            public SortedKeyIndex(OrderedMap<IColumnNode, DirtyFlag> l):base(new OrderedRowSet.ItemComparer()) {
                ItemList<IColumnNode> columns=new ItemList<IColumnNode>();
                foreach (IColumnNode ac in l.Keys) {
                    columns.Add(ac);
                }
                this.columns=columns;
                map=l;
            }

            /// <summary>
            /// For each ordering column, only the first node mapped to it is resolved against the
            /// row, and both bounds receive that same value. A column with no nodes contributes a
            /// null entry.
            /// </summary>
            private void BuildBounds(Row c) {
                IRecordList low=new KeyList(0);
                IRecordList high=new KeyList(Int32.MaxValue);
                foreach (IColumnNode e in columns) {
                    ItemList<JoinNode> nodes=map.Get(e);
                    IEntry lowKx=null;
                    IEntry highKx=null;
                    foreach(JoinNode a in nodes) {
                        lowKx=a.ResolveValue(c);
                        highKx=a.ResolveValue(c);
                        break;
                    }
                    low.Append(lowKx);
                    high.Append(highKx);
                }

                this.lowerBound=low;
                upperBound=high;
            }

            /// <summary>
            /// Builds one entry per ordering column, in the map's key order, each resolved against
            /// the row.
            /// </summary>
            private IRecordList BuildKey(Row e) {
                IRecordList result=new KeyList(e.Length());
                foreach (JoinNode c in columns) {
                    result.Append(c.ResolveValue(e));
                }

                return result;
            }

            public void AddRow(Row c) {
                IRecordList di=BuildKey(c);
                ((KeyList)di).order=++added;
                // Links the new key into the chain before adding it to the sorted list. It goes
                // after its nearest smaller key if one exists, and otherwise ahead of its nearest
                // larger key.
                IRecordList es=FloorKey(di);
                if (es!=null) {
                    IRecordList a=es.Clone();
                    es.MergeFrom(di);
                    di.MergeFrom(a);
                } else {
                    di.MergeFrom(HigherKey(di));
                }
                Add(di, c);
            }

            /// <summary>
            /// Does nothing on an empty index and leaves current as it was.
            /// </summary>
            public void Rewind(Row c) {
                if (Count==0) return;
                BuildBounds(c);
                IRecordList first=CeilingKey(lowerBound);
                lowerBound.MergeFrom(first);
                upperBound.MergeFrom(null);
                current=lowerBound;
            }

            /// <summary>
            /// Follows the successor chain. It stops at the end of the chain or at the first key
            /// not below the upper bound, and clears current, so later calls return null until the
            /// next Rewind.
            /// </summary>
            public Row ReadRow() {
                if (current==null) return null;
                current=current.Clone();
                if (current==null) return null;
                else if (current.Compare2(upperBound)>=0) {
                    current=null;
                    return null;
                }

                return this[current];
            }
            
            public void ClearKeys() {
                foreach (IRecordList key in Keys) {
                    key.MergeFrom(null);
                }
                Clear();
            }
        }
    }

    /// <summary>
    /// A binary search over the sorted keys gives a candidate position, and each lookup shifts it
    /// by one before checking bounds. Every lookup returns default(TKey) on an empty list or when
    /// no key qualifies.
    /// </summary>
    internal class NeighborSortedList<TKey, TValue>:SortedList<TKey, TValue> {
        public NeighborSortedList(IComparer<TKey> comparer):base(comparer) {
        }

        private int FindIndex(TKey a) {
            IList<TKey> keys=Keys;
            IComparer<TKey> comparer=Comparer;
            int low=0;
            int high=keys.Count-1;
            while (low<high) {
                int mid=(high+low)/2;
                if (comparer.Compare(keys[mid], a)<0) {
                    low=mid+1;
                } else {
                    high=mid-1;
                }
            }
            return low;
        }

        /// <summary>
        /// Looks for the smallest key strictly greater than the given one.
        /// </summary>
        public TKey HigherKey(TKey key) {
            TKey result;
            if (Count==0) {
                result=default(TKey);
            } else {
                int i=FindIndex(key);
                if (Comparer.Compare(Keys[i], key)<=0) i++;
                if (i>=Count) {
                    result=default(TKey);
                } else {
                    result=Keys[i];
                }
            }
            return result;
        }

        /// <summary>
        /// Looks for the smallest key greater than or equal to the given one.
        /// </summary>
        public TKey CeilingKey(TKey key) {
            TKey result;
            if (Count==0) {
                result=default(TKey);
            } else {                
                int i=FindIndex(key);
                if (Comparer.Compare(Keys[i], key)<0) i++;
                if (i>=Count) {
                    result=default(TKey);
                } else {
                    result=Keys[i];
                }
            }
            return result;
        }
        
        /// <summary>
        /// Looks for the largest key strictly less than the given one.
        /// </summary>
        public TKey FloorKey(TKey key) {
            TKey result;            
            if (Count==0) {
                result=default(TKey);
            } else {
                int i=FindIndex(key);
                if (Comparer.Compare(Keys[i], key)>=0) i--;
                if (i<0) {
                    result=default(TKey);
                } else if (i>=Count) {
                    result=default(TKey);
                } else {
                    result=Keys[i];
                }
            }
            return result;            
        }
    }
}
