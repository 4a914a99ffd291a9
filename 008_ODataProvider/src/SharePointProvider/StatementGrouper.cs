/*
 * Sorts tags passed in by the caller into groups by syntactic role: where criteria, formula
 * columns, joins, order specs, and other. It also tracks the lowest-ranked group seen. It keeps
 * the statement it was created with, and swaps in the statement of a rewritten query passed to
 * Regroup.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider {
    internal partial class StatementGrouper {
        private SqlStatement originalStatement=null;

        private SqlStatement statement=null;

        private GroupKind kind=GroupKind.Unknown;

        private TypedHashtable<GroupKind, ItemList<object>> groups=new TypedHashtable<GroupKind, ItemList<object>>();

        public StatementGrouper(SqlStatement statement){
            this.originalStatement=statement;
            this.statement=statement;
        }

        /// <summary>
        /// Tags are grouped even when no rewritten query is supplied; a null query keeps the
        /// current statement.
        /// </summary>
        internal void Regroup(ItemList<object> sArgTags, SQLQuery cquery) {
            AddItems(sArgTags);
            if (cquery!=null) {
                this.statement=cquery.GetQuery().GetStatement();
            }
        }

        private void AddItems(ItemList<object> sArgTags) {
            // A null tag list adds nothing.
            if (sArgTags==null) return;

            foreach (object obj in sArgTags) {
                GroupKind key=GetKind(obj);
                ItemList<object> items=GetGroupItems(key);
                if (items==null) {
                    items=new ItemList<object>();
                    groups.Put(key, items);
                }
                items.Add(obj);
                // Enum CompareTo ranks by underlying value, so kind ends as the lowest-valued
                // group among all tags added, starting from Unknown.
                if (((Enum)kind).CompareTo(key)>0) {
                    kind=key;
                }
            }
        }
        
        private GroupKind GetKind(object o) {
            if (o is SqlCriteria||o is SqlCondition) {
                return GroupKind.Where;
            } else if (o is SqlFormulaColumn) {
                return GroupKind.FormulaColumn;
            } else if (o is SqlJoin) {
                return GroupKind.Join;
            } else if (o is SqlOrderSpec) {
                return GroupKind.Order;
            } else {
                return GroupKind.Unknown;
            }
        }
        
        /// <summary>
        /// Returns null, not an empty list, for a group with no tags.
        /// </summary>
        public ItemList<object> GetGroupItems(GroupKind c) {
            return groups.ContainsKey(c)? groups.Get(c): null;
        }
    }
}
