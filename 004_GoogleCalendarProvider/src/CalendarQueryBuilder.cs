/*
 * Turns a parsed SQL statement into a Calendar REST path and query parameters, and converts column
 * values for write statements. SetTableMap and SetTableInfo must be called first, because criteria
 * parsing reads the column map and path selection reads the table info. SetStatement then fills
 * the shared parameters list, hasKeyFilter and statementType. BuildQueryString and
 * BuildColumnValues read these fields afterwards. Filters, limit and ordering are read only from
 * SELECT statements.
 */
using System;
using EvdeFen.Sql;
namespace GoogleCalendarProvider {
	internal class CalendarQueryBuilder {
		/// <summary>
		/// Shared by AddParam, filter parsing, BuildColumnValues (for sendNotification) and
		/// BuildQueryString, which uses the list both for template substitution and for the query
		/// string.
		/// </summary>
		private SimpleList<QueryParam> parameters = new SimpleList<QueryParam>();
		private ColumnInfoCollection columnMap;
		/// <summary>
		/// Set to true once a supported filter on a key column is seen, and never reset. When true,
		/// event requests use the /events/{id} path.
		/// </summary>
		private bool hasKeyFilter = false;
		private EvdeFen.Sql.StatementType statementType = EvdeFen.Sql.StatementType.UNKNOWN;
		private EvdeFen.Sql.TableInfo tableInfo;
		private TimeStamp timeStamp;
		public void AddParam(QueryParam param)
        {
			this.parameters.Add(param);
		}
		/// <summary>
		/// Pairs a converted value with the column name as written in the statement and the
		/// ColumnInfo found for it.
		/// </summary>
		public sealed class ColumnValue {

			public string Name;
			public string Value;
			public EvdeFen.Sql.ColumnInfo Column;
			public ColumnValue(string name, string value, EvdeFen.Sql.ColumnInfo column)
            {
				this.Name = name;
				this.Value = value;
				this.Column = column;
			}
		}
		public void SetTableInfo(EvdeFen.Sql.TableInfo info){
			this.tableInfo = info;
		}
		public void SetTableMap(ColumnInfoCollection map)
        {
			this.columnMap = map;
		}

		public string BuildQueryString()
        {
			// Template substitution and the trailing query string both draw on the same
			// parameters, so SetStatement must run before this for filters to appear.
			return QueryHelper.SubstituteUrlTemplate(this.parameters, this.GetUrlTemplates(), true, true, true) + QueryHelper.BuildQueryString(this.parameters, true);
		}
		public bool HasKeyFilter()
        {
			return this.hasKeyFilter;
		}
		public void SetStatement(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.StatementType type)
        {
			// The type is recorded for every statement, because BuildColumnValues and
			// GetUrlTemplates branch on it.
			this.statementType = type;
			bool flag = type != EvdeFen.Sql.StatementType.SELECT;
			if (!flag) {
				this.ProcessQuery((EvdeFen.Sql.SqlQueryStatement)statement);
			}
		}
		/// <summary>
		/// Returns one ColumnValue per statement column that maps to a known column, with the value
		/// converted according to its data type. Unmapped columns are skipped, and so are null
		/// values on INSERT.
		/// </summary>
		public SimpleList<CalendarQueryBuilder.ColumnValue> BuildColumnValues(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns){
			SimpleList<CalendarQueryBuilder.ColumnValue> values = new SimpleList<CalendarQueryBuilder.ColumnValue>();
			foreach (EvdeFen.Sql.SqlColumn current in columns) {
				string text = current.GetColumnName();
				string value;
				EvdeFen.Sql.ColumnInfo columnInfo;
				try {
					bool flag = !current.IsValueNull();
					if (!flag) {
						value = null;
					} else {
						value = current.EvaluateValue().GetValueAsString("");
					}
					// Names containing # are shortened before lookup. Evaluation or lookup errors
					// are rethrown as KeywordException with code 500.
					columnInfo = this.columnMap.ContainsName(text.Contains("#") ? StringHelper2.Substring(text, 0, text.Length - 2) : text);
				}
				catch (Exception ex)
                {
					throw new KeywordException("500", ConnectionStringUtil.On(ex));
				}
				// Skips the column when it is unknown or, for INSERT, when its value is null.
				// Other statement types keep null values.
				bool flag2 = columnInfo == null || (this.statementType == EvdeFen.Sql.StatementType.INSERT && (this.statementType != EvdeFen.Sql.StatementType.INSERT || value == null));
				if (!flag2) {
					// Types 5, 17 and 6 get timestamp handling. Empty values and the literal text
					// null pass through unchanged; other values are parsed into timeStamp and
					// reformatted, using yyyy-MM-dd for type 5 and an empty pattern for the
					// others. Values of type 3 are lowercased instead.
					bool flag3 = columnInfo.GetDataType() != 5 && columnInfo.GetDataType() != 17 && columnInfo.GetDataType() != 6;
					if (!flag3) {
						bool flag4 = ConnectionStringUtil.IsNullOrEmpty(value) || ConnectionStringUtil.EqualsIgnoreCase(value, "null");
						if (!flag4) {
							this.timeStamp = TimeStamp.v(value, false, true);
							value = this.timeStamp.sd(columnInfo.GetDataType() == 5 ? "yyyy-MM-dd" : "");
						}
					} else {
						bool flag5 = value != null && columnInfo.GetDataType() == 3;
						if (flag5) {
							value = value.ToLower();
						}
					}
					// On INSERT, a column named sendNotification (in any case) becomes a query
					// parameter named by the column's other:internalncolumname, holding the result
					// of ParseBool(value, false). It is kept out of the returned values.
					bool flag6 = this.statementType == EvdeFen.Sql.StatementType.INSERT && StringHelper2.EqualsIgnoreCase(text, "sendNotification");
					if (flag6) {
						this.parameters.Add(new QueryParam(columnInfo.GetExtraInfo("other:internalncolumname"), ConnectionStringUtil.mJ("" + ConnectionStringUtil.ParseBool(value, false))));
					} else {
						values.Add(new CalendarQueryBuilder.ColumnValue(text, value, columnInfo));
					}
				}
			}
			return values;
		}
		/// <summary>
		/// Collects filters, a maxResults limit and ordering into parameters. A limit of -1 means
		/// no limit, so LIMIT 0 still sends maxResults=0.
		/// </summary>
		private void ProcessQuery(EvdeFen.Sql.SqlQueryStatement query)
        {
			bool flag = query.GetCriteria() != null;
			if (flag) {
				this.ProcessCriteria(query.GetCriteria());
			}
			bool flag2 = query.GetLimit() > -1;
			if (flag2) {
				this.parameters.Add(new QueryParam("maxResults", "" + query.GetLimit()));
			}
			this.ProcessOrderBy(query);
		}
		/// <summary>
		/// Sort keys that are not plain columns, or that the column map rejects, are dropped
		/// without error. An ascending sort on the column whose lowercased name is updated appends
		/// updated to text, and a non-empty text is sent as orderBy. Descending sorts never add a
		/// parameter.
		/// </summary>
		private void ProcessOrderBy(EvdeFen.Sql.SqlQueryStatement query)
        {
			string text = "";
			foreach (EvdeFen.Sql.SqlOrderSpec current in query.GetOrderBy())
            {
				bool flag = current.GetExpr() is EvdeFen.Sql.SqlGeneralColumn;
				if (flag) {
					EvdeFen.Sql.SqlGeneralColumn sqlGeneralColumn = (EvdeFen.Sql.SqlGeneralColumn)current.GetExpr();
					EvdeFen.Sql.ColumnInfo columnInfo = null;
                    try
                    {
						columnInfo = this.columnMap.ContainsName(sqlGeneralColumn.GetColumnName());
					}
					catch (KeywordException)
                    {
					}
					bool flag2 = columnInfo != null;
					if (flag2) {
						string text2 = columnInfo.GetColumnName().ToLower();
						bool flag3 = current.GetOrder() == EvdeFen.Sql.SortOrder.Asc;
						if (flag3) {
							bool flag4 = text2.Equals("updated");
							if (flag4) {
								text += "updated";
							}
							bool flag5 = !ConnectionStringUtil.IsNullOrEmpty(text);
							if (flag5) {
								this.parameters.Add(new QueryParam("orderBy", text));
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// Walks the WHERE tree. AND nodes recurse into both sides, but any other logical operator
		/// drops its whole branch, so an OR filter is not sent. Leaves whose operator is not =,
		/// &lt;, &lt;=, &gt; or &gt;= are dropped as well.
		/// </summary>
		private void ProcessCriteria(EvdeFen.Sql.SqlExpression expression)
        {
			bool flag = expression is EvdeFen.Sql.SqlCondition;
			if (flag) {
				EvdeFen.Sql.SqlCondition sqlCondition = (EvdeFen.Sql.SqlCondition)expression;
				EvdeFen.Sql.SqlLogicalOperator logicOp = sqlCondition.GetLogicOp();
				bool flag2 = logicOp == EvdeFen.Sql.SqlLogicalOperator.And;
				if (flag2) {
					this.ProcessCriteria(sqlCondition.GetLeft());
					this.ProcessCriteria(sqlCondition.GetRight());
				}
			}
			else {
				bool flag3 = expression is EvdeFen.Sql.SqlCriteria;
				if (flag3) {
					EvdeFen.Sql.SqlCriteria sqlCriteria = (EvdeFen.Sql.SqlCriteria)expression;
					EvdeFen.Sql.ComparisonType @operator = sqlCriteria.GetOperator();
					bool flag4 = !this.IsSupportedOperator(@operator);
					if (!flag4) {
					    ColumnSchema column = new ColumnSchema();
					    ColumnSchema criteriaValue = new ColumnSchema();
					    // AppendCriteria fills column and criteriaValue. criteriaValue.ColumnName
					    // carries the comparison value, not a column name.
					    bool flag5 = QueryHelper.AppendCriteria(sqlCriteria, column, criteriaValue, this.columnMap, ref @operator, "other:internalncolumname");
					    if (flag5) {
							bool flag6 = !ConnectionStringUtil.IsNullOrEmpty(criteriaValue.ColumnName);
							if (flag6) {
							    var dataType = column.ColumnDetails.GetDataType();
								// For types 6 and 5 the value becomes a time bound: start_dateTime
								// with < or <= gives timeMax, end_dateTime with > or >= gives
								// timeMin, and Updated with > or >= gives updatedMin. For the
								// strict operators, timeStamp.ss is applied first. Other date
								// comparisons add nothing.
								bool flag7 = dataType == 6 || dataType == 5;
								if (flag7) {
									this.timeStamp = TimeStamp.v(criteriaValue.ColumnName, false, true);
									bool matched = column.GetColumnName().Equals("start_dateTime") && (@operator == EvdeFen.Sql.ComparisonType.SMALLER || @operator == EvdeFen.Sql.ComparisonType.SMALLER_EQUAL);
									if (matched) {
										bool isStrict = @operator == EvdeFen.Sql.ComparisonType.SMALLER;
										if (isStrict) {
											this.timeStamp.ss(-1);
										}
									    this.parameters.Add(new QueryParam("timeMax", this.timeStamp.sd("")));
									} else {
										matched = column.GetColumnName().Equals("end_dateTime") && (@operator == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL || @operator == EvdeFen.Sql.ComparisonType.BIGGER);
										if (matched) {
											bool isStrict = @operator == EvdeFen.Sql.ComparisonType.BIGGER;
											if (isStrict) {
												this.timeStamp.ss(1);
											}
											this.parameters.Add(new QueryParam("timeMin", this.timeStamp.sd("")));
										} else {
											matched = column.GetColumnName().Equals("Updated") && (@operator == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL || @operator == EvdeFen.Sql.ComparisonType.BIGGER);
											if (matched) {
												bool isStrict = @operator == EvdeFen.Sql.ComparisonType.BIGGER;
												if (isStrict) {
													this.timeStamp.ss(1);
												}
												this.parameters.Add(new QueryParam("updatedMin", this.timeStamp.sd("")));
											}
										}
									}
								} else {
									// Columns of other types become a name=value parameter under
									// the column name from AppendCriteria; the operator itself is
									// not sent.
									bool flag8 = !this.hasKeyFilter;
									if (flag8) {
										this.hasKeyFilter = column.ColumnDetails.GetIsKey();
									}
									this.parameters.Add(new QueryParam(column.GetColumnName(), criteriaValue.ColumnName));
								}
							}
						}
					}
				}
			}
		}
		private bool IsSupportedOperator(EvdeFen.Sql.ComparisonType op)
        {
			bool result;
			bool flag = op != EvdeFen.Sql.ComparisonType.BIGGER && op != EvdeFen.Sql.ComparisonType.BIGGER_EQUAL && op != EvdeFen.Sql.ComparisonType.SMALLER && op != EvdeFen.Sql.ComparisonType.SMALLER_EQUAL && op != EvdeFen.Sql.ComparisonType.EQUAL;
			if (flag) {
				result = false;
			} else {
				result = true;
			}
			return result;
		}
		/// <summary>
		/// A table whose info holds a calendarid maps to that calendar's events, with /{id} added
		/// when a key filter was found. Without a calendarid, Calendars reads from the calendar
		/// list, returning two templates (with and without {id}), but writes to /calendars. Colors
		/// and EventInstances have fixed paths, and any other table gets an empty template.
		/// </summary>
		private string[] GetUrlTemplates()
        {
			string tableName = this.tableInfo.GetTableName();
			string extraInfo = this.tableInfo.GetExtraInfo("calendarid");
			string[] result;
			bool flag = ConnectionStringUtil.IsNullOrEmpty(extraInfo);
			if (!flag) {
				result = new string[]{ (!this.hasKeyFilter) ? ("/calendars/" + ConnectionStringUtil.mr(extraInfo) + "/events") : ("/calendars/" + ConnectionStringUtil.mr(extraInfo) + "/events/{id}") };
			}
			else {
				bool flag2 = ConnectionStringUtil.EqualsIgnoreCase(tableName, "Calendars");
				if (flag2) {
					bool flag3 = this.statementType == EvdeFen.Sql.StatementType.SELECT;
					if (flag3) {
						result = new string[]{
							"/users/me/calendarList/{id}",
							"/users/me/calendarList"
						};
					}
					else {
						result = new string[]{
							"/calendars"
						};
					}
				}
				else {
					bool flag4 = ConnectionStringUtil.EqualsIgnoreCase(tableName, "Colors");
					if (flag4) {
						result = new string[]{
							"/colors"
						};
					}
					else {
						bool flag5 = ConnectionStringUtil.EqualsIgnoreCase(tableName, "EventInstances");
						if (flag5) {
							result = new string[]{
								"/calendars/{calendarid}/events/{eventid}/instances"
							};
						}
						else {
							result = new string[]{
								""
							};
						}
					}
				}
			}
			return result;
		}
	}
}
