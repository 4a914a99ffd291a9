/*
 * Carries the bound parameters and the statement grouper for one query. After SetResults, it also
 * answers which result columns belong to a given table alias. FindItems filters the stored columns
 * by alias, rejects server-only pseudo-columns that are used in ways needing their values, and
 * drops duplicate names.
 */
using System;
using EvdeFen.Sql;
namespace SharePointProvider {
    internal class QueryContext2:IQueryProvider {
        private ItemList<QueryParameter> parameters;

        private ItemList<IColumnNode> columns;

        private StatementGrouper grouper;

        public QueryContext2(ItemList<QueryParameter> parameters, StatementGrouper arg) {
            grouper=arg;
            this.parameters=parameters;
        }
        
        public StatementGrouper GetPlan() {
            StatementGrouper result=grouper;
            return result;
        }
        
        public ItemList<QueryParameter> ListParameters() {
            ItemList<QueryParameter> result=parameters;
            return result;
        }

        /// <summary>
        /// SetResults must be called first. Every column must have a table, which Guard checks.
        /// </summary>
        public ItemList<IColumnNode> FindItems(string alias)
        {
            TypedHashtable<string, IColumnNode> clonedColumns=new TypedHashtable<string, IColumnNode>();
            foreach (IColumnNode c in columns) {
                Guard.IsTrue(c.GetTable()!=null);

                if (StringUtil.EqualsIgnoreCase(c.GetTable().GetAlias(), alias)) {
                    string name=c.GetName2();
                    // Names are upper-cased before they serve as the dictionary key, so they match
                    // case-insensitively, and the first column under a name wins.
                    if (name!=null) name=name.ToUpper();

                    // A pseudo-column that is not aggregated, or is ordered, is left out. One that
                    // remains and is also distinct, limited, grouped or filtered stops the query
                    // with an exception.
                    if (c.IsPseudoColumn()) {
                        if (!c.CheckAggregate()||c.CheckOrdered()) continue;
                        if (c.CheckDistinct()||c.CheckLimited()||c.CheckGrouped()||c.CheckFiltered()||c.CheckOrdered()){
                            throw new Exception("Query cannot be executed since there are no results for server function or pseudo-column value: "+((JoinNode)c).GetDisplayName());
                        }
                    }

                    if (!clonedColumns.ContainsKey(name)) {
                        clonedColumns.Put(name, c);
                    }
                }
            }

            ItemList<IColumnNode> result=new ItemList<IColumnNode>();
            foreach (IColumnNode c in clonedColumns.Values) {
                result.Add(c);
            }
            return result;
        }
            
        public void SetResults(ItemList<IColumnNode> columns) {
            this.columns=columns;
        }
    }
}
