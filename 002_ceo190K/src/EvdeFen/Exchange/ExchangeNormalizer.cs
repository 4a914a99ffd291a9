/*
 * Splits a SELECT on an Exchange table into one query per value of a mapped column. Normalize
 * skips stored procedures; for SELECTs with criteria, NormalizeQuery fills a list through
 * LoadColumnValues and builds, for each entry, a SELECT with the original columns, the normalized
 * criteria and an equality on the mapped column. Otherwise null is returned.
 */
using System;
using System.Text;
using EvdeFen.Sql;

namespace EvdeFen.Exchange
{
	class ExchangeNormalizer : NormalizerBase
	{
		
		#region Private Data Members
		protected internal IDataConnection oCon;
		protected internal TableColumns TableColumns;
        /// <summary>
        /// Keys are lower-case table names; InitializeMappings maps only "folders" to
        /// ParentFolderId.
        /// </summary>
        protected internal GDictionary<string,string> temporaryColumnMappings = new GDictionary<string, string>();
		#endregion
		#region Public Constructor
		public ExchangeNormalizer()
		{
		}
		#endregion

		#region Public Methods

		public SQLQuery[] Normalize(IConnectionHelper con, SQLQuery query)
		{
			SQLQuery[] queries = null;

			// Stored before NormalizeQuery because GetCP reads oCon.
			this.oCon = con;
			// Stored procedures are not rewritten and yield null.
			if (!query.GetQuery().IsStoredProcedure())
			{
				queries = NormalizeQuery(query);

			}
            return queries;
		} 
        #endregion

        #region Private Methods
        private SQLQuery[] NormalizeQuery(SQLQuery query)
        {
            InitializeMappings();
            SQLQuery[] tQueries = null;
            SqlParser pQuery = query.GetQuery();
            String sTable = pQuery.GetStatement().GetTableName();
            // TableColumns is fetched per query because criteria are normalized against the table being
            // queried.
            TableColumns = Normalizer.GetCP(this.oCon, sTable);
            StatementType qt = pQuery.GetStatementType();
            SqlQueryStatement qOrgQuery = query.GetQuery().GetSelect();
            if (qt == StatementType.SELECT)
            {
                if (qOrgQuery.GetCriteria() != null)
                {
                    GList<string> nl = new GList<String>();
                    // The table name is lower-cased so that "Folders" matches the "folders" key.
                    String colMap = MapColumn(sTable.ToLower());
                    Normalizer.LoadColumnValues((SqlExpression)qOrgQuery.GetCriteria(), nl, colMap);

                    String sCriteria = Normalizer.NormalizeCriteria(qOrgQuery.GetCriteria(), TableColumns);
                    // An empty list leaves tQueries null, not an empty array.
                    if (nl.Count() > 0)
                    {
                        tQueries = new EvdeFen.Sql.SQLQuery[nl.Count()];
                        for (int i = 0; i < nl.Count(); i++)
                        {
                            // E.g. columns Id,Name, table Folders, criteria X, value a'b gives
                            // SELECT Id,Name FROM Folders WHERE (X) AND ParentFolderId='a''b';
                            // quotes are doubled and a null value becomes ''.
                            tQueries[i] = new EvdeFen.Sql.SQLQuery(SqlParser.Parse("SELECT " + SelectColumns(qOrgQuery) + " FROM " + sTable + " WHERE " + (String.IsNullOrEmpty(sCriteria) ? "" : "(" + sCriteria + ") AND ") + colMap + "='" + (nl.Get(i) ?? "").Replace("'", "''") + "'"), 1);
                        }
                    }
                }
            }
            return tQueries;
        }

        private String SelectColumns(SqlQueryStatement select)
        {
            StringBuilder s = new StringBuilder();
            foreach (SqlColumn sc in select.GetColumns())
            {
                // Joins names with commas and no leading comma.
                s.Append(s.Length == 0 ? sc.GetColumnName() : "," + sc.GetColumnName());
            }
            return s.ToString();
        }

        public String MapColumn(string table)
        {
            String result = temporaryColumnMappings.Get(table);
            return result;
        }
        public void InitializeMappings()
        {
            // AddIfNotContains lets this run on every query without adding the entry twice.
            temporaryColumnMappings.AddIfNotContains("folders", "ParentFolderId");
        }
        #endregion

    }//End of Class
}
