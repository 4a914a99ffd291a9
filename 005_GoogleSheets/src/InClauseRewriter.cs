/*
 * Splits a SELECT whose criteria hold an IN list into several queries. RewriteQuery records the
 * lower-cased table key and a filter map taken from a cloned parse tree, then calls the subclass's
 * Prepare. BuildQueries then clones the statement once per collected value or chunk and narrows
 * its IN criterion through InCriteriaModifier. The per-query maps are cleared afterwards, so the
 * instance can be reused.
 */
using System;

using EvdeFen.Sql;

namespace GoogleSheets {
	internal abstract class InClauseRewriter :QueryRewriterBase{
		protected internal IDataConnection connection;
		/// <summary>
		/// Keyed by lower-cased table name, listing the columns whose IN criteria may be split;
		/// nothing in this class adds entries.
		/// </summary>
		protected internal KeyIndexMap<string,string[]> inValuesByColumn=new KeyIndexMap<string,string[]>();
		protected internal KeyIndexMap<string,FilterEntry> columnFilters=new KeyIndexMap<string,FilterEntry>();
		protected internal string tableKey;
		/// <summary>
		/// Zero or less splits into single values compared with =; a positive value splits into IN
		/// lists of that size.
		/// </summary>
		protected internal int inChunkSize=-1;
		private ExpressionList<EvdeFen.Sql.SQLQuery> queries=new ExpressionList<EvdeFen.Sql.SQLQuery>();
		public abstract void Prepare();
		/// <summary>
		/// Returns null, not an empty array, when qW is true, when the statement is not a SELECT,
		/// or when no query was built.
		/// </summary>
		public EvdeFen.Sql.SQLQuery[] RewriteQuery(ConnectionHandle handle,EvdeFen.Sql.SQLQuery query) {
			if(!handle.qW()) {
				connection=handle;
				EvdeFen.Sql.SqlParser parser=query.GetQuery();
				EvdeFen.Sql.SQLQuery[] result=(EvdeFen.Sql.SQLQuery[])null;
				if(parser.GetStatementType()==EvdeFen.Sql.StatementType.SELECT) {
					tableKey=parser.GetStatement().GetTableName().ToLower();
					CollectFilters((EvdeFen.Sql.SqlParser)parser.Clone());
					Prepare();
					try {
						BuildQueries(query);
						if(queries.GetCount()>0) {
							result=queries.ToTypedArray(typeof(SQLQuery));
						}
					} finally {
						// Cleared even when BuildQueries throws, so one query's state never
						// reaches the next.
						queries.Clear();
						inValuesByColumn.Clear();
						columnFilters.Clear();
					}
				}
				return result;
			}
			return (EvdeFen.Sql.SQLQuery[])null;
		}

		private void BuildQueries(EvdeFen.Sql.SQLQuery query) {
			EvdeFen.Sql.SqlParser parser=query.GetQuery();
			if(HasInValues(tableKey)) {
				EvdeFen.Sql.SqlConditionNode criteria=parser.GetSelect().GetCriteria();
				if(criteria!=null) {
					string[] columnNames=inValuesByColumn.m(tableKey);
					for(int index=0;index<columnNames.Length;index+=1) {
						string columnName=columnNames[index];
						ExpressionList<string> values=new ExpressionList<string>();
						if(inChunkSize>0) {
							SqlApiHelpers.CollectInValueChunks((EvdeFen.Sql.SqlExpression)criteria,values,columnName,inChunkSize);
						} else {
							SqlApiHelpers.CollectInValues((EvdeFen.Sql.SqlExpression)criteria,values,columnName);
						}
						if(values.GetCount()>0) {
							ItemEnumerator<string> valueEnumerator=values.CreateEnumerator();
							try {
								while(valueEnumerator.MoveNext()) {
									string value=valueEnumerator.Current;
									try {
										InCriteriaModifier modifier=new InCriteriaModifier(columnName,value,inChunkSize);
										EvdeFen.Sql.SqlParser copy=(EvdeFen.Sql.SqlParser)parser.Clone();
										modifier.Modify(copy);
										queries.Add(new SQLQuery(copy,1));
									} catch(Exception ex) {
										throw new ApiException("",ErrorContext.ar(ex));
									}
								}
							} finally {
								if(valueEnumerator!=null) {
									((IDisposable)valueEnumerator).Dispose();
								}
							}
							// Only the first listed column that yields values is split. For
							// example, with inChunkSize -1 and values a and b, two queries result,
							// each comparing that column to one value.
							break;
						}
					}
				}
			}
		}

		private bool HasInValues(string key) {
			bool result=inValuesByColumn.ContainsKey((object)key);
			return result;
		}

		private void CollectFilters(EvdeFen.Sql.SqlParser parser) {
			InCriteriaModifier modifier=new InCriteriaModifier(columnFilters);
			try {
				modifier.Modify(parser);
			} catch(Exception ex) {
				throw new ApiException("",ErrorContext.ar(ex));
			}
		}
	}
}
