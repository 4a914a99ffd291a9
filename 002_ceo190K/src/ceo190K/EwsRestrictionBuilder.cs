/*
 * Turns a parsed SQL statement into the text fragments that Exchange web service requests are
 * built from: restriction XML, a sort order, comma-joined parent folder ids, change keys, and
 * column name and value lists. Each Get method walks either the statement's WHERE tree or its
 * column list. The walk uses the cached column metadata to find each column's field URI, field
 * index and data type. Several walks share instance state: the calendar start and end flags, which
 * GetRestriction resets; the LIKE flag, which is reset for each criterion; the impersonation flag,
 * which is never reset; and the two field lists, to which BuildColumnValues appends on every call.
 * A column the restriction cannot express is left out and reported as false rather than written.
 */
namespace ceo190K
{
	using EvdeFen.Sql;
	using System;

	internal class EwsRestrictionBuilder : StatementTranslatorBase
	{
		/// <summary>
		/// Decides which statement parts the parent folder id and change key methods read; for
		/// example, INSERT takes parent folder ids from the inserted values instead of the WHERE
		/// clause.
		/// </summary>
		private StatementType statementType;

		/// <summary>
		/// Set by GetOperatorName for LIKE, and cleared before each criterion is read, so it only
		/// describes the criterion currently being built.
		/// </summary>
		private bool isLikeComparison;

		/// <summary>
		/// This flag and hasCalendarEnd record, within one GetRestriction call, whether a calendar
		/// Start &gt;= or End &lt;= bound has been seen.
		/// </summary>
		private bool hasCalendarStart;

		private bool hasCalendarEnd;

		/// <summary>
		/// When true, criteria that cannot be expressed, such as an unnamed operator or a LIKE with
		/// only a leading %, are left out instead of raising an OperationException.
		/// </summary>
		private bool skipUnsupported;

		/// <summary>
		/// Never reset, so a second impersonationuser criterion throws, even when it comes in a
		/// later GetRestriction call on the same builder.
		/// </summary>
		private bool hasImpersonationUser;

		/// <summary>SupportEnhancedSQL: the in-memory rest of the query (EnhancedDataAccess) applies what the restriction leaves out.</summary>
		internal bool enhancedSql;

		private EvdeFen.Sql.SqlStatement statement = null;

		/// <summary>
		/// Column metadata used to correct the case of column names and to look up field URIs,
		/// field indexes and data types.
		/// </summary>
		private TableColumns cache = null;

		/// <summary>
		/// This list and fieldValues are filled in step by BuildColumnValues and stay
		/// index-aligned. Both grow on each GetColumnValues or GetUpdateValues call and are never
		/// cleared.
		/// </summary>
		private SimpleList<string> fieldNames = new SimpleList<string>();

		private SimpleList<string> fieldValues = new SimpleList<string>();

		public EwsRestrictionBuilder(EvdeFen.Sql.SqlStatement statement, TableColumns cache, StatementType type, bool skipUnsupported)
		{
			this.statement = statement;
			this.cache = cache;
			this.statementType = type;
			this.skipUnsupported = skipUnsupported;
		}

		public string GetColumnNameList()
		{
			// Returns the statement's column names joined by commas with no trailing comma, or an
			// empty string when there is no statement or no column list.
			string text = "";
			if (this.statement != null && this.statement.GetColumnNames() != null)
			{
				for (int i = 0; i < this.statement.GetColumnNames().Size(); i = i + 1)
				{
					text = text + this.statement.GetColumnNames().Get(i);
					if (i != this.statement.GetColumnNames().Size() - 1)
					{
						text += ",";
					}
				}
			}
			return text;
		}

		public string GetParentFolderIds()
		{
			TextBuilder tP = new TextBuilder();
			// SELECT, UPDATE and DELETE read equality tests on ParentFolderId from the WHERE
			// clause; INSERT reads the ParentFolderId value being inserted. Any other statement
			// type, or a statement without the needed part, returns an empty string.
			if ((this.statementType == StatementType.SELECT || this.statementType == StatementType.UPDATE || this.statementType == StatementType.DELETE) && this.statement.GetCriteria() != null)
			{
				this.BuildParentFolderIds(this.statement.GetCriteria(), tP, this.statement.GetColumns());
			}
			else if (this.statementType == StatementType.INSERT && this.statement.GetColumns() != null)
			{
				this.BuildParentFolderIds(null, tP, this.statement.GetColumns());
			}
			return tP.ToString();
		}

		public string GetColumnValues()
		{
			TextBuilder tP = new TextBuilder();
			// Returns "names|values". For example, Subject='a', Importance='High' gives
			// "Subject,Importance|a,High". As a side effect, both field lists are appended to.
			if (this.statement.GetColumns() != null)
			{
				this.BuildColumnValues(tP, this.statement.GetColumns(), this.fieldNames, this.fieldValues);
			}
			return tP.ToString();
		}

		public SimpleList<string> GetColumnNames()
		{
			// A formula column is skipped, and ParentFolderId is dropped because it selects the
			// target folder rather than a field to set. A name found in the cache takes the
			// cache's casing; any other name is kept as written.
			SimpleList<string> iNb = new SimpleList<string>();
			using (EvdeFen.Sql.SqlCollectionEnum<SqlColumn> sqlCollectionEnum = this.statement.GetColumns().GetEnumerator())
			{
				while (sqlCollectionEnum.MoveNext())
				{
					SqlColumn sqlColumn = sqlCollectionEnum.Current;
					if (!(sqlColumn is EvdeFen.Sql.SqlFormulaColumn))
					{
						string columnName = sqlColumn.GetColumnName();
						ColumnInfo[] columnInfos = this.cache.A();
						for (int i = 0; i < columnInfos.Length; i = i + 1)
						{
							ColumnInfo columnInfo = columnInfos[i];
							if (StringHelpers.EqualsIgnoreCase(columnName, columnInfo.GetColumnName()))
							{
								columnName = columnInfo.GetColumnName();
								break;
							}
						}
						if (!StringHelpers.EqualsIgnoreCase(columnName, "parentfolderid"))
						{
							iNb.Add(columnName);
						}
					}
				}
			}
			return iNb;
		}

		public SimpleList<string> EvaluateColumnValues()
		{
			// Values come in the statement's column order with formula columns skipped, but unlike
			// GetColumnNames, a ParentFolderId column is not dropped here.
			SimpleList<string> iNb = new SimpleList<string>();
			using (EvdeFen.Sql.SqlCollectionEnum<SqlColumn> sqlCollectionEnum = this.statement.GetColumns().GetEnumerator())
			{
				while (sqlCollectionEnum.MoveNext())
				{
					SqlColumn sqlColumn = sqlCollectionEnum.Current;
					if (!(sqlColumn is EvdeFen.Sql.SqlFormulaColumn))
					{
						string text;
						try
						{
							text = sqlColumn.GetValueExpr().Evaluate().GetOriginalValue().ToString();
						}
						catch (Exception)
						{
							throw new OperationException("BuildExchangeData", "The value can not be evaluated");
						}
						// An empty or null value becomes a single space, so every column still
						// yields a non-empty entry.
						if (AL.IsNullOrEmpty(text))
						{
							text = " ";
						}
						iNb.Add(FormatValue(text, this.GetColumnDataType(sqlColumn)));
					}
				}
			}
			return iNb;
		}

		public string GetItemChangeKey()
		{
			string result;
			// Only UPDATE and DELETE read the key; other statement types, and statements without a
			// WHERE clause, return an empty string.
			if (this.statement.GetCriteria() == null)
			{
				result = "";
			}
			else
			{
				TextBuilder tP = new TextBuilder();
				if (this.statementType == StatementType.UPDATE)
				{
					this.BuildChangeKey("ITEM", this.statement.GetCriteria(), tP);
				}
				else if (this.statementType == StatementType.DELETE)
				{
					this.BuildChangeKey("ITEM", this.statement.GetCriteria(), tP);
				}
				result = tP.ToString();
			}
			return result;
		}

		public string GetUpdateValues()
		{
			TextBuilder tP = new TextBuilder();
			if (this.statementType == StatementType.UPDATE && this.statement.GetColumns() != null)
			{
				this.BuildColumnValues(tP, this.statement.GetColumns(), this.fieldNames, this.fieldValues);
			}
			return tP.ToString();
		}

		public SimpleList<string> GetFieldNames()
		{
			return this.fieldNames;
		}

		public SimpleList<string> GetFieldValues()
		{
			return this.fieldValues;
		}

		public string GetSortOrder()
		{
			// Only the first ORDER BY entry is used. The statement must be a SELECT, because of
			// the cast below, and a null statement gives an empty string.
			TextBuilder tP = new TextBuilder();
			if (this.statement != null)
			{
				SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)this.statement;
				if (sqlSelectStatement.GetOrderBy() != null)
				{
					SqlCollection<SqlOrderSpec> orderBy = sqlSelectStatement.GetOrderBy();
					if (orderBy.Size() > 0)
					{
						SqlOrderSpec sqlOrderSpec = orderBy.Get(0);
						tP.Append("<m:SortOrder>");
						string str = (sqlOrderSpec.GetOrder() == SqlOrderType.ASC) ? "Ascending" : "Descending";
						tP.Append("<t:FieldOrder Order=\"" + str + "\">");
						string resolvedColumnName = sqlOrderSpec.GetResolvedColumnName();
						string text = "";
						string text2 = "";
						ColumnInfo[] columnInfos = this.cache.A();
						for (int i = 0; i < columnInfos.Length; i = i + 1)
						{
							ColumnInfo columnInfo = columnInfos[i];
							// When no cached column matches the sort column, both values stay
							// empty and the element is written with an empty FieldURI.
							if (columnInfo.GetColumnName() != null && NameComparison.SameName(columnInfo.GetColumnName(), resolvedColumnName))
							{
								text2 = columnInfo.GetExtraInfo("other:fieldURI");
								text = columnInfo.GetExtraInfo("other:fieldindex");
								break;
							}
						}
						if (AL.IsNullOrEmpty(text))
						{
							tP.Append("<t:FieldURI FieldURI=\"" + text2 + "\" />");
						}
						else
						{
							tP.Append(string.Concat(new string[]
							{
								"<t:IndexedFieldURI FieldURI=\"",
								text2,
								"\" FieldIndex=\"",
								text,
								"\" />"
							}));
						}
						tP.Append("</t:FieldOrder>");
						tP.Append("</m:SortOrder>");
					}
				}
			}
			return tP.ToString();
		}

		public string GetFolderChangeKey()
		{
			string result;
			// Same rules as GetItemChangeKey, but the key is read from folderchangekey equality
			// tests; a null statement also gives an empty string here.
			if (this.statement == null || this.statement.GetCriteria() == null)
			{
				result = "";
			}
			else
			{
				TextBuilder tP = new TextBuilder();
				if (this.statementType == StatementType.UPDATE)
				{
					this.BuildChangeKey("FOLDER", this.statement.GetCriteria(), tP);
				}
				else if (this.statementType == StatementType.DELETE)
				{
					this.BuildChangeKey("FOLDER", this.statement.GetCriteria(), tP);
				}
				result = tP.ToString();
			}
			return result;
		}

		public string GetRestriction(OperationItem restriction)
		{
			TextBuilder tP = new TextBuilder();
			// The calendar flags are reset so each call starts fresh. The restriction item passed
			// in receives the calendar view attributes as a side effect. The returned XML has no
			// outer Restriction element, and it is empty when nothing could be expressed.
			this.hasCalendarStart = false;
			this.hasCalendarEnd = false;
			if (this.statement.GetCriteria() != null)
			{
				this.BuildRestriction(this.statement.GetCriteria(), tP, restriction);
			}
			return tP.ToString();
		}

		/// <summary>
		/// Formula columns and ParentFolderId are skipped. Each remaining value is evaluated,
		/// normalized and formatted, then added both to the joined text and to the two output
		/// lists.
		/// </summary>
		private void BuildColumnValues(TextBuilder output, SqlCollection<SqlColumn> columns, SimpleList<string> fieldNameSetter, SimpleList<string> valueSetter)
		{
			string text = "";
			string text2 = "";
			using (EvdeFen.Sql.SqlCollectionEnum<SqlColumn> sqlCollectionEnum = columns.GetEnumerator())
			{
				while (sqlCollectionEnum.MoveNext())
				{
					SqlColumn sqlColumn = sqlCollectionEnum.Current;
					if (!(sqlColumn is EvdeFen.Sql.SqlFormulaColumn))
					{
						string serverValue = sqlColumn.GetColumnName();
						ColumnInfo[] columnInfos = this.cache.A();
						for (int i = 0; i < columnInfos.Length; i = i + 1)
						{
							ColumnInfo columnInfo = columnInfos[i];
							if (StringHelpers.EqualsIgnoreCase(serverValue, columnInfo.GetColumnName()))
							{
								serverValue = columnInfo.GetColumnName();
								break;
							}
						}
						if (StringHelpers.EqualsIgnoreCase(serverValue, "parentfolderid"))
						{
							continue;
						}
						string text3;
						try
						{
							text3 = sqlColumn.GetValueExpr().Evaluate().GetOriginalValue().ToString();
							// A value that is boolean, or whose cached column has data type code
							// 3, is rewritten as "true" or "false"; text that ParseBool cannot
							// read becomes "false".
							if (sqlColumn.GetValueExpr().Evaluate().GetValueType() == SqlValueType.BOOLEAN || this.cache.r(serverValue).GetDataType() == 3)
							{
								text3 = (AL.ParseBool(text3, false) ? "true" : "false");
							}
						}
						catch (Exception)
						{
							throw new OperationException("BuildExchangeData", "The value can not be evaluated");
						}
						if (AL.IsNullOrEmpty(text3))
						{
							text3 = " ";
						}
						if (!text.Equals(""))
						{
							text += ",";
						}
						text += serverValue;
						if (!text2.Equals(""))
						{
							text2 += ",";
						}
						string text4 = FormatValue(text3, this.GetColumnDataType(sqlColumn));
						text2 += text4;
						fieldNameSetter.Add(serverValue);
						valueSetter.Add(text4);
					}
				}
			}
			output.Append(text);
			output.Append("|");
			output.Append(text2);
		}

		/// <summary>
		/// Returns whether any parent folder id was appended. AND and OR nodes are walked alike,
		/// and each side adds its own ids. Only "ParentFolderId = value" contributes, so for
		/// example ParentFolderId='A' OR ParentFolderId='B' gives "A,B".
		/// </summary>
		private bool BuildParentFolderIds(SqlExpression condition, TextBuilder output, SqlCollection<SqlColumn> values)
		{
			bool result = false;
			if (condition != null)
			{
				if (condition is SqlCondition)
				{
					SqlCondition sqlCondition = (SqlCondition)condition;
					bool flag = this.BuildParentFolderIds(sqlCondition.GetLeft(), output, values);
					bool flag2 = this.BuildParentFolderIds(sqlCondition.GetRight(), output, values);
					TextBuilder tP = null;
					if (flag)
					{
						tP = output;
					}
					if (flag2)
					{
						tP = output;
					}
					if (tP != null)
					{
						result = true;
					}
				}
				else if (condition is SqlCriteria)
				{
					SqlCriteria sqlCriteria = (SqlCriteria)condition;
					ComparisonType @operator = sqlCriteria.GetOperator();
					if (!this.IsSupportedOperator(@operator))
					{
						result = false;
					}
					else
					{
						TextSlot xu = new TextSlot();
						TextSlot xu2 = new TextSlot();
						// ReadComparison fills the column name into the first slot and the value
						// into the second; when it fails, the criterion adds nothing.
						if (!QueryHelpers.ReadComparison(sqlCriteria, xu, xu2, this.cache, @operator, ""))
						{
							result = false;
						}
						else
						{
							string a = xu.Ut();
							string text = xu2.Ut();
							if (!a.ToLower().Equals("parentfolderid") || @operator != ComparisonType.EQUAL)
							{
								result = false;
							}
							else
							{
								if (!AL.IsNullOrEmpty(output.ToString()))
								{
									output.Append(",");
								}
								output.Append(text);
								result = true;
							}
						}
					}
				}
			}
			else
			{
				// With no condition, only the first non-formula ParentFolderId column in the
				// values is used, which covers the INSERT case.
				using (EvdeFen.Sql.SqlCollectionEnum<SqlColumn> sqlCollectionEnum = values.GetEnumerator())
				{
					while (sqlCollectionEnum.MoveNext())
					{
						SqlColumn sqlColumn = sqlCollectionEnum.Current;
						if (!(sqlColumn is EvdeFen.Sql.SqlFormulaColumn))
						{
							string text2;
							try
							{
								text2 = sqlColumn.GetValueExpr().Evaluate().GetOriginalValue().ToString();
							}
							catch (Exception)
							{
								throw new OperationException("BuildExchangeData", "The value can not be evaluated");
							}
							if (sqlColumn.GetColumnName().ToLower().Equals("parentfolderid"))
							{
								if (!AL.IsNullOrEmpty(output.ToString()))
								{
									output.Append(",");
								}
								output.Append(text2);
								result = true;
								break;
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Returns whether this node wrote anything to output. Each side of a binary node is built
		/// into its own buffer, so a side that fails leaves no partial XML behind. Example:
		/// Subject='x' AND ParentFolderId='y' writes only the Subject IsEqualTo element, with no
		/// And wrapper.
		/// </summary>
		private bool BuildRestriction(SqlExpression condition, TextBuilder output, OperationItem restriction)
		{
			bool result = false;
			if (condition is SqlCondition)
			{
				SqlCondition sqlCondition = (SqlCondition)condition;
				// With SupportEnhancedSQL, only the sides of an AND bound the calendar view and an OR of a side left out is not sent (the rest of the query applies it).
				bool and = !this.enhancedSql || sqlCondition.GetLogicOp() == SqlLogicalOperator.And;
				OperationItem view = and ? restriction : null;
				TextBuilder tP = new TextBuilder();
				bool flag = this.BuildRestriction(sqlCondition.GetLeft(), tP, view);
				TextBuilder tP2 = new TextBuilder();
				bool flag2 = this.BuildRestriction(sqlCondition.GetRight(), tP2, view);
				if (flag && flag2)
				{
					SqlLogicalOperator logicOp = sqlCondition.GetLogicOp();
					// A logical operator other than And or Or writes both sides with no wrapper
					// element.
					if (logicOp != SqlLogicalOperator.And)
					{
						if (logicOp == SqlLogicalOperator.Or)
						{
							output.Append("<t:Or>");
						}
					}
					else
					{
						output.Append("<t:And>");
					}
					output.Append(tP.ToString());
					output.Append(tP2.ToString());
					SqlLogicalOperator logicOp2 = sqlCondition.GetLogicOp();
					if (logicOp2 != SqlLogicalOperator.And)
					{
						if (logicOp2 == SqlLogicalOperator.Or)
						{
							output.Append("</t:Or>");
						}
					}
					else
					{
						output.Append("</t:And>");
					}
					result = true;
				}
				else
				{
					TextBuilder tP3 = null;
					if (flag)
					{
						tP3 = tP;
					}
					if (flag2)
					{
						tP3 = tP2;
					}
					// When only one side was written, that side stands alone. Without
					// SupportEnhancedSQL this applies to OR nodes as well as AND nodes.
					if (tP3 != null && and)
					{
						output.Append(tP3.ToString());
						result = true;
					}
				}
			}
			else
			{
				SqlCriteria sqlCriteria;
				if (condition is SqlConditionNot)
				{
					// With SupportEnhancedSQL, a NOT over AND or OR is left out (the rest of the query applies it).
					if (this.enhancedSql && !(((SqlConditionNot)condition).GetCondition() is SqlCriteria))
					{
						return false;
					}
					sqlCriteria = (SqlCriteria)((SqlConditionNot)condition).GetCondition();
				}
				else
				{
					sqlCriteria = (SqlCriteria)condition;
				}
				// QueryHelpers.ReadComparison puts the column first, so the operator is mirrored
				// to match that order before the element name and the calendar bound test are
				// chosen.
				ComparisonType @operator = Mirrored(sqlCriteria);
				if (!this.IsSupportedOperator(@operator))
				{
					result = false;
				}
				else
				{
					TextSlot xu = new TextSlot();
					TextSlot xu2 = new TextSlot();
					if (!QueryHelpers.ReadComparison(sqlCriteria, xu, xu2, this.cache, @operator, ""))
					{
						result = false;
					}
					else
					{
						string text = xu.Ut();
						string value = xu2.Ut();
						this.isLikeComparison = false;
						// GetOperatorName sets isLikeComparison again for LIKE, after the reset
						// above. NOT_IN and IS_NOT pass IsSupportedOperator but have no name, so
						// they reach "EXEC MODEL" or an exception.
						string text2 = this.GetOperatorName(@operator);
						if (text2.Equals("EXEC MODEL"))
						{
							result = false;
						}
						else
						{
							text = text.ToLower();
							// An impersonationuser criterion is consumed here and never written to
							// the restriction; a second one throws.
							if (text.Equals("impersonationuser"))
							{
								if (this.hasImpersonationUser)
								{
									throw new OperationException("", "Only one impersonation user can be set.");
								}
								this.hasImpersonationUser = true;
								result = false;
							}
							else if (text.Equals("parentfolderid") || (this.enhancedSql && text.Equals("itemid") && text2.Equals("IN")))
							{
								result = false;
							}
							else
							{
								// Only Start >= value and End <= value on the calendar table
								// record bounds. For example, Start >= 'a' AND End <= 'b' sets
								// CalendarStartValue to a, CalendarEndValue to b, and
								// UseCalendarView to true once the second bound is seen.
								if (restriction != null && !(this.enhancedSql && condition is SqlConditionNot) && this.statement.GetTableName().ToLower().Equals("calendar") && object.Equals(@operator, text.Equals("start") ? ComparisonType.BIGGER_EQUAL : ComparisonType.SMALLER_EQUAL))
								{
									if (text.Equals("start"))
									{
										this.hasCalendarStart = true;
										if (this.hasCalendarEnd) restriction.SetAttribute("UseCalendarView", "true");
										restriction.SetAttribute("CalendarStartValue", value);
									}
									else if (text.Equals("end"))
									{
										this.hasCalendarEnd = true;
										if (this.hasCalendarStart) restriction.SetAttribute("UseCalendarView", "true");
										restriction.SetAttribute("CalendarEndValue", value);
									}
								}
								// Once both bounds are recorded, this criterion and every later
								// one in the same call return false and are left out. A criterion
								// handled before that point, such as the first bound, is still
								// written.
								if (this.hasCalendarStart && this.hasCalendarEnd)
								{
									result = false;
								}
								else
								{
									// A column whose name matches, ignoring case, an entry of
									// ExchangeSelectProcedure.v is never written to the
									// restriction.
									for (int i = 0; i < ExchangeSelectProcedure.v.Length; i = i + 1)
									{
										if (ExchangeSelectProcedure.v[i].ToLower().Equals(text))
										{
											result = false;
											return result;
										}
									}
									string text3 = "";
									string text4 = "";
									string text5 = "";
									ColumnInfo[] columnInfos = this.cache.A();
									for (int j = 0; j < columnInfos.Length; j = j + 1)
									{
										ColumnInfo columnInfo = columnInfos[j];
										if (columnInfo.GetColumnName() != null && NameComparison.SameName(columnInfo.GetColumnName(), text))
										{
											text3 = ExchangeProcedureBase.SentTypeName(columnInfo);
											text3 = text3.ToLower();
											text4 = columnInfo.GetExtraInfo("other:fieldURI");
											text5 = columnInfo.GetExtraInfo("other:fieldIndex");
											break;
										}
									}
									// The criterion is written only when the cached column has a
									// field URI and a type name that is neither empty nor
									// "aggregate"; a column missing from the cache therefore
									// returns false.
									if (!AL.IsNullOrEmpty(text4) && !text3.Equals("") && !text3.Equals("aggregate"))
									{
										value = FormatValue(value, text3);
										if (this.isLikeComparison)
										{
											if (text2.ToUpper().Equals("LIKE"))
											{
												text2 = "Contains";
												string text6 = "";
												string text7 = "Exact";
												// %abc% selects Substring mode, abc% selects
												// Prefixed with the trailing % removed, plain abc
												// selects FullString, and %abc is unsupported. A
												// lone "%" takes the Prefixed branch with an empty
												// constant.
												if (value.StartsWith("%") && StringHelpers.Substring(value, 1).EndsWith("%"))
												{
													text6 = "Substring";
													value = StringHelpers.Substring(value, 1, value.Length - 1);
												}
												else if (value.EndsWith("%"))
												{
													text6 = "Prefixed";
													value = StringHelpers.Substring(value, 0, value.Length - 1);
												}
												else if (value.StartsWith("%"))
												{
													if (this.skipUnsupported)
													{
														result = false;
														return result;
													}
													throw new OperationException("Exchange Error", AL.Format("Unsupported comparison: {0}", new string[]
													{
														value
													}));
												}
												else
												{
													if (!value.EndsWith("%") && !value.StartsWith("%"))
													{
														text6 = "FullString";
													}
												}
												// A negated criterion is wrapped in Not; the
												// matching close tag is written after either branch.
												if (condition is SqlConditionNot)
												{
													output.Append("<t:Not>");
												}
												output.Append(string.Concat(new string[]
												{
													"<t:",
													text2,
													" ContainmentMode=\"",
													text6,
													"\" ContainmentComparison=\"",
													text7,
													"\" >"
												}));
												if (AL.IsNullOrEmpty(text5))
												{
													output.Append("<t:FieldURI FieldURI=\"" + text4 + "\" />");
												}
												else
												{
													output.Append(string.Concat(new string[]
													{
														"<t:IndexedFieldURI FieldURI=\"",
														text4,
														"\" FieldIndex=\"",
														text5,
														"\" />"
													}));
												}
												output.Append("<t:Constant Value=\"" + AL.EscapeXml(value) + "\" />");
												output.Append("</t:" + text2 + ">");
											}
										}
										else
										{
											if (condition is SqlConditionNot)
											{
												output.Append("<t:Not>");
											}
											// IN values arrive joined by "||" in one string and
											// are expanded by BuildInRestriction.
											if (text2.Equals("IN"))
											{
												output.Append(this.BuildInRestriction(text, value, text5, text4));
											}
											else
											{
												output.Append("<t:" + text2 + ">");
												if (AL.IsNullOrEmpty(text5))
												{
													output.Append("<t:FieldURI FieldURI=\"" + text4 + "\" />");
												}
												else
												{
													output.Append(string.Concat(new string[]
													{
														"<t:IndexedFieldURI FieldURI=\"",
														text4,
														"\" FieldIndex=\"",
														text5,
														"\" />"
													}));
												}
												output.Append("<t:FieldURIOrConstant><t:Constant Value=\"" + AL.EscapeXml(value) + "\" /></t:FieldURIOrConstant>");
												output.Append("</t:" + text2 + ">");
											}
										}
										if (condition is SqlConditionNot)
										{
											output.Append("</t:Not>");
										}
										result = true;
									}
									else
									{
										result = false;
									}
								}
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Same tree walk as BuildParentFolderIds, except that only equality on itemchangekey or
		/// folderchangekey counts. Several matches are appended with no separator between them.
		/// </summary>
		private bool BuildChangeKey(string kind, SqlExpression condition, TextBuilder output)
		{
			bool result = false;
			string a = kind.Equals("ITEM") ? "itemchangekey" : "folderchangekey";
			if (condition is SqlCondition)
			{
				SqlCondition sqlCondition = (SqlCondition)condition;
				bool flag = this.BuildChangeKey(kind, sqlCondition.GetLeft(), output);
				bool flag2 = this.BuildChangeKey(kind, sqlCondition.GetRight(), output);
				TextBuilder tP = null;
				if (flag)
				{
					tP = output;
				}
				if (flag2)
				{
					tP = output;
				}
				if (tP != null)
				{
					result = true;
				}
			}
			else
			{
				SqlCriteria sqlCriteria = (SqlCriteria)condition;
				ComparisonType @operator = sqlCriteria.GetOperator();
				if (!this.IsSupportedOperator(@operator))
				{
					result = false;
				}
				else
				{
					TextSlot xu = new TextSlot();
					TextSlot xu2 = new TextSlot();
					if (!QueryHelpers.ReadComparison(sqlCriteria, xu, xu2, this.cache, @operator, ""))
					{
						result = false;
					}
					else
					{
						string text = xu.Ut();
						string value = xu2.Ut();
						this.isLikeComparison = false;
						if (!text.ToLower().Equals(a) || @operator != ComparisonType.EQUAL)
						{
							result = false;
						}
						else
						{
							output.Append(value);
							result = true;
						}
					}
				}
			}
			return result;
		}

		private string BuildInRestriction(string columnName, string values, string fieldIndex, string fieldUri)
		{
			string text = "";
			// An itemid IN list yields an empty string here, even though the caller still reports
			// the criterion as written.
			if (!columnName.Equals("itemid"))
			{
				string[] array = AL.Split(values, true, "||");
				for (int i = 0; i < array.Length; i = i + 1)
				{
					// The values are nested pairwise. For a||b||c the result is Or(a, Or(b, c)):
					// each value except the last opens an Or, and the closing tags are added after
					// the loop. A single value gives a bare IsEqualTo.
					if (i < array.Length - 1)
					{
						text += "<t:Or>";
					}
					text += "<t:IsEqualTo>";
					if (AL.IsNullOrEmpty(fieldIndex))
					{
						text = text + "<t:FieldURI FieldURI=\"" + fieldUri + "\" />";
					}
					else
					{
						string text2 = text;
						text = string.Concat(new string[]
						{
							text2,
							"<t:IndexedFieldURI FieldURI=\"",
							fieldUri,
							"\" FieldIndex=\"",
							fieldIndex,
							"\" />"
						});
					}
					text = text + "<t:FieldURIOrConstant><t:Constant Value=\"" + AL.EscapeXml(array[i]) + "\" /></t:FieldURIOrConstant>";
					text += "</t:IsEqualTo>";
				}
				for (int j = 0; j < array.Length - 1; j = j + 1)
				{
					text += "</t:Or>";
				}
			}
			return text;
		}

		private string GetColumnDataType(SqlColumn column)
		{
			string result = "";
			// The DataSourceDataType extra info is preferred, and SentTypeName is the fallback.
			// The result is lowercased so FormatValue can compare it exactly.
			ColumnInfo columnInfo = QueryHelpers.ColumnByName(column.GetColumnName(), this.cache);
			result = columnInfo.GetExtraInfo("other:DataSourceDataType");
			if (AL.IsNullOrEmpty(result))
			{
				result = ExchangeProcedureBase.SentTypeName(columnInfo);
			}
			return result.ToLower();
		}

		private static string FormatValue(string value, string dataType)
		{
			// Date-time values are parsed and rewritten in the pattern shown; time values go
			// through Format with an empty pattern; values of any other type come back unchanged.
			if (dataType.Equals("edm.datetime"))
			{
				value = ServiceDateTime.Parse(value, false, true).Format("yyyy-MM-dd'T'HH:mm:ssZ");
			}
			else if (dataType.Equals("edm.time"))
			{
				value = ServiceDateTime.Parse(value, false, true).Format("");
			}
			return value;
		}

		/// <summary>The operator of a comparison as read with its column first (QueryHelpers.ReadComparison puts the column on the left): 20 &lt; x is x &gt; 20.</summary>
		private static ComparisonType Mirrored(SqlCriteria criteria)
		{
			ComparisonType comparison = criteria.GetOperator();
			// Mirroring applies only when the column stands on the right and the left side is not
			// a column; equality operators come back unchanged.
			if (criteria.GetLeft() is SqlColumn || !(criteria.GetRight() is SqlColumn))
			{
				return comparison;
			}
			switch (comparison)
			{
				case ComparisonType.BIGGER: return ComparisonType.SMALLER;
				case ComparisonType.SMALLER: return ComparisonType.BIGGER;
				case ComparisonType.BIGGER_EQUAL: return ComparisonType.SMALLER_EQUAL;
				case ComparisonType.SMALLER_EQUAL: return ComparisonType.BIGGER_EQUAL;
				default: return comparison;
			}
		}

		private bool IsSupportedOperator(ComparisonType comparison)
		{
			// Passing this check only means the operator can be read further. NOT_IN and IS_NOT
			// have no name in GetOperatorName.
			switch (comparison)
			{
				case ComparisonType.BIGGER:
				case ComparisonType.LIKE:
				case ComparisonType.IN:
				case ComparisonType.NOT_IN:
				case ComparisonType.SMALLER:
				case ComparisonType.BIGGER_EQUAL:
				case ComparisonType.IS_NOT:
				case ComparisonType.SMALLER_EQUAL:
				case ComparisonType.EQUAL:
				case ComparisonType.NOT_EQUAL:
					return true;
				default:
					return false;
			}
		}

		private string GetOperatorName(ComparisonType comparison)
		{
			string result;
			// The comparison operators map to Exchange element names. "IN" and "LIKE" are markers
			// that BuildRestriction expands. "EXEC MODEL" marks an operator to leave out when
			// skipUnsupported is set; otherwise an OperationException is thrown.
			if (comparison == ComparisonType.EQUAL)
			{
				result = "IsEqualTo";
			}
			else if (comparison == ComparisonType.NOT_EQUAL)
			{
				result = "IsNotEqualTo";
			}
			else if (comparison == ComparisonType.SMALLER)
			{
				result = "IsLessThan";
			}
			else if (comparison == ComparisonType.SMALLER_EQUAL)
			{
				result = "IsLessThanOrEqualTo";
			}
			else if (comparison == ComparisonType.BIGGER)
			{
				result = "IsGreaterThan";
			}
			else if (comparison == ComparisonType.BIGGER_EQUAL)
			{
				result = "IsGreaterThanOrEqualTo";
			}
			else if (comparison == ComparisonType.IN)
			{
				result = "IN";
			}
			else if (comparison == ComparisonType.LIKE)
			{
				this.isLikeComparison = true;
				result = "LIKE";
			}
			else if (this.skipUnsupported)
			{
				result = "EXEC MODEL";
			}
			else
			{
				string text = "Unsupported operator in filter criteria: [" + comparison.ToString() + "]";
				string text2 = "ExchangeQueryItem";
				throw new OperationException(text2, text);
			}
			return result;
		}

	}
}
