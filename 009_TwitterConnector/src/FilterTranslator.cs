/*
 * Turns the criteria of a parsed SQL statement into an ItemBag of filter values by walking the
 * expression tree recursively. TranslateStatement resets the pushdown flag and picks one of two
 * walkers by the detailed-translation setting. buildRequest keeps only "id" filters, under keys
 * that carry the operator. GetQueryPlan keeps any column whose metadata lists the operator used.
 * When enhanced SQL support is on, either walker clears the pushdown flag instead of throwing on a
 * construct it cannot translate. Callers read that flag afterwards through IsPushdownSupported, so
 * it describes only the most recent translation.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using EvdeFen.Sql;

namespace Twitter.Connector 
{
	class FilterTranslator 
	{
	  
	  /// <summary>
	  /// Returns true before any translation has run, because the field starts true.
	  /// </summary>
	  public bool IsPushdownSupported() {
	  	
	  	 bool supported;
	  	 supported = this.pushdownSupported;
	  	
	  	return supported;
	  	
	  }
	  public void SetEnhancedSqlSupport(bool enabled) {
	  	
	  	 this.enhancedSqlSupport = enabled;
	  	
	  }
	  public void SetDetailedTranslation(bool enabled) {
	  	
	  	 this.detailedTranslation = enabled;
	  	
	  }
	  
	  public ItemBag TranslateStatement(SqlStatement statement, QueryParameterCollection parameters, ColumnSource columns) {
	  	
	  	 // Resets the flag so that a value cleared by an earlier statement does not carry over
	  	 // into this one.
	  	 this.pushdownSupported = true;
	  	
	  	 ItemBag items;
	  	 items = new ItemBag();
	  	
	  	 ItemBag result;
	  	
	  	if (this.detailedTranslation) {
	  		
	  		 // The parameters collection is not passed on this path; only buildRequest receives
	  		 // it.
	  		 GetQueryPlan((SqlExpression)(statement.GetCriteria()), items, columns);
	  	} else {
	  		
	  		 buildRequest(statement.GetCriteria(), items, parameters, columns);
	  	}
	  	
	  	 result = items;
	  	
	  	return result;
	  	
	  }
	    
	  /// <summary>
	  /// A null expression, meaning no criteria, adds nothing. A condition node has its two
	  /// operands checked at the operator boundary, then both children are visited, left before
	  /// right. A leaf criterion may add one entry.
	  /// </summary>
	  private void buildRequest(SqlExpression expression, ItemBag items, QueryParameterCollection parameters, ColumnSource columns) {
	  	if (expression == null) {
	  		return;
	  	} 
	  	else if (expression is SqlCondition) {
	  		 SqlCondition condition;
	  		 condition = (SqlCondition) expression;
	  		
	  		 SqlExpression leftExpression = condition.GetLeft();
	  		// Descends to the rightmost leaf of the left subtree, which is the criterion next to
	  		// the operator. For (a AND b) AND c, b is compared with c.
	  		while ((leftExpression is SqlCondition)) {
	  			leftExpression = ((SqlCondition) leftExpression).GetRight();
	  		}
	  		
	  		 string leftName = "";
	  		// Whichever side holds the column supplies the name. If neither side does, the name
	  		// stays empty.
	  		if ((((SqlCriteria) leftExpression).GetLeft() is SqlColumn)) {
	  			leftName = ((SqlCriteria) leftExpression).GetResolvedLeftName();
	  		} else if ((((SqlCriteria) leftExpression).GetRight() is SqlColumn)) {
	  			leftName = ((SqlCriteria) leftExpression).GetResolvedRightName();
	  		}
	  		
	  		 SqlExpression rightExpression = condition.GetRight();
	  		// Mirrors the left-hand walk by taking the leftmost leaf of the right subtree.
	  		while((rightExpression is SqlCondition)) {
	  			rightExpression = ((SqlCondition) rightExpression).GetLeft();
	  		}
	  		
	  		// A NOT on the right side stops the whole subtree without an error and clears the
	  		// pushdown flag.
	  		if ((rightExpression is SqlConditionNot)) {
	  			this.pushdownSupported = false;
	  			return;
	  		}
	  		
	  		 string rightName = "";
	  		if ((((SqlCriteria) rightExpression).GetLeft() is SqlColumn)) {
	  			rightName = ((SqlCriteria) rightExpression).GetResolvedLeftName();
	  		} else if ((((SqlCriteria) rightExpression).GetRight() is SqlColumn)) {
	  			rightName = ((SqlCriteria) rightExpression).GetResolvedRightName();
	  		}
	  		
	  		switch (condition.GetLogicOp())
	  		{
	  			case SqlLogicalOperator.And:
	  			{
	  				// An empty right name skips the check, and names are compared
	  				// case-insensitively.
	  				if (rightName.Length > 0 && leftName.ToLower().Equals(rightName.ToLower())) 
	  				{
	  					 string leftOperator = ((SqlCriteria) leftExpression).GetOperatorAsString();
	  					 string rightOperator = ((SqlCriteria) rightExpression).GetOperatorAsString();
	  					// Throws when both operators are equal or either one is "=". id > 1 AND id
	  					// < 5 passes; id = 1 AND id > 0 throws; id > 1 AND id > 2 throws.
	  					if (!(!leftOperator.Equals(rightOperator) && !leftOperator.Equals("=") && !rightOperator.Equals("="))) 
	  					{
	  						throw new ConnectorException("TwitterAttributeBuilder", "Invalid use of AND operator.  An AND cannot be performed on the same column using the specified operators: " + leftName + " AND " + rightName);
	  					}
	  				}
	  				break;
	  			}
	  			case SqlLogicalOperator.Or:
	  			{
	  				// Returning here skips the recursion below, so nothing under this OR node is
	  				// added. Entries from subtrees already visited stay in items.
	  				if ((this.enhancedSqlSupport)) {
	  					this.pushdownSupported = false;
	  					return;
	  				} else {
	  					throw new ConnectorException("TwitterAttributeBuilder", "The OR operator is not supported unless the SupportEnhancedSql option is enabled.");
	  				}
	  			}
	  			default: 
	  			{
	  				if ((this.enhancedSqlSupport)) {
	  					this.pushdownSupported = false;
	  					return;
	  				} else {
	  					throw new ConnectorException("TwitterAttributeBuilder", "Invalid logical operator.  Only the AND operator is supported unless the SupportEnhancedSql option is enabled.");
	  				}
	  			}
	  		}
	  		
	  		// Recursion is reached only for AND, since every other operator returns or throws
	  		// above.
	  		buildRequest(condition.GetLeft(), items, parameters, columns);
	  		buildRequest(condition.GetRight(), items, parameters, columns);
	  	} else if (expression is SqlCriteria) {
	  		
	  		 SqlCriteria criteria;
	  		 criteria = (SqlCriteria) expression;
	  		
	  		 SqlColumn column;
	  		 SqlExpression valueExpression;
	  		// The column may be on either side, and the value is taken from the other side.
	  		if (criteria.GetLeft() is SqlColumn) {
	  			column = (SqlColumn) criteria.GetLeft();
	  			valueExpression = criteria.GetRight();
	  		} else if (criteria.GetRight() is SqlColumn) {
	  			column = (SqlColumn) criteria.GetRight();
	  			valueExpression = criteria.GetLeft();
	  		} else {
	  			// A criterion with no column on either side adds nothing and leaves the flag
	  			// unchanged.
	  			return;
	  		}
	  		
	  		if ((column is SqlFormulaColumn)) 
	  		{
	  			if ((this.enhancedSqlSupport))
	  			{
	  				this.pushdownSupported = false;
	  				return;
	  			}
	  			else
	  			{
	  				throw new ConnectorException("TwitterAttributeBuilder", "The Twitter API does not support functions in the filter.");
	  			}
	  		} 
	  		
	  		 string columnName = column.GetColumnName().ToLower();
	  		 int columnIndex = columns.GetColumnIndex(columnName);
	  		 int columnId = columns.GetId(columnIndex);
	  		 bool required = StringHelper.GetBool(columns.GetColumnInfo(columnIndex, "Required"), false);
	  		
	  		 ComparisonType comparison = criteria.GetOperator();
	  		
	  		// Only the id column produces entries. Other columns clear the flag when enhanced
	  		// support is on and are skipped without an error when it is off.
	  		if (columnName.Equals("id")) 
	  		{
	  			 string value = "";
	  			// For an IN list, each element is evaluated, a NULL element becomes an empty
	  			// string, and the text is trimmed and escaped. The elements are joined as "[x,y]",
	  			// so IN (1, 2) gives "[1,2]" before escaping. An empty list leaves the value
	  			// empty, with no brackets.
	  			if ((valueExpression is SqlExpressionList)) {
	  				 SqlExpressionList list = (SqlExpressionList)valueExpression;
	  				
	  				 int index = 0;
	  				while(index < list.GetExprList().Length) {
	  					 SqlValue sqlValue;
	  					try {
	  						sqlValue = list.GetExprList()[index].Evaluate();
	  					} catch (System.Exception ex) {
	  						// Evaluation failures are rethrown as ConnectorException with an empty
	  						// source name.
	  						throw new ConnectorException("", ErrorFormatter.GetExceptionMessage(ex));
	  					}
	  					
	  					 string itemValue = "";
	  					if (sqlValue.GetValueType() != SqlValueType.NULL) {
	  						itemValue = sqlValue.GetValueAsString("").Trim();
	  						
	  					}
	  					
	  					if (value.Equals("")) {
	  						value += "[";
	  					} else {
	  						value += ",";
	  					}
	  					
	  					value += StringHelper.EscapeString(itemValue);
	  					
	  					index++;
	  				}
	  				
	  				if (!value.Equals(""))
	  				{
	  					value += "]";
	  				}
	  				
	  			} else {
	  				try {
	  					// A single value is neither trimmed nor escaped, unlike IN-list elements.
	  					// A NULL value becomes an empty string.
	  					if (valueExpression.Evaluate().GetValueType() == SqlValueType.NULL) {
	  						value = "";
	  					} else {
	  						SqlValue sqlValue = valueExpression.Evaluate();
	  						value = sqlValue.GetValueAsString("");
	  					}
	  					
	  				} catch (System.Exception ex) {
	  					throw new ConnectorException("", ErrorFormatter.GetExceptionMessage(ex));
	  				}
	  			}
	  			
	  			 string key = columnName;
	  			// The key carries the operator text, for example "id[=]" or "id[>]".
	  			key = key + "[" + criteria.GetOperatorAsString() + "]";
	  			// Repeated filters with the same key are joined with a comma. id = 1 AND id = 2
	  			// passes the AND check and yields "id[=]" = "1,2".
	  			if ((items.ContainsKey(key)))
	  			{
	  				 string existing = (string)items.Get(key);
	  				items.Remove(key);
	  				items.Add(key, existing + "," + value);
	  			}
	  			else
	  			{
	  				items.Add(key, value);
	  			}
	  		}
	  		else 
	  		{
	  			if ((this.enhancedSqlSupport))
	  			{
	  				this.pushdownSupported = false;
	  				return;
	  			}
	  		}
	  	} 
	  }
	    
	  /// <summary>
	  /// Walks the tree like buildRequest, but AND gets no same-column check. A leaf is kept or
	  /// rejected by the operators listed in that column's metadata.
	  /// </summary>
	  private void GetQueryPlan(SqlExpression expression, ItemBag items, ColumnSource columns) {
	  	if (expression == null) {
	  		return;
	  	} else if (expression is SqlCondition) {
	  		 SqlCondition condition;
	  		 condition = (SqlCondition) expression;
	  		
	  		 SqlExpression leftExpression = condition.GetLeft();
	  		while ((leftExpression is SqlCondition)) {
	  			leftExpression = ((SqlCondition) leftExpression).GetRight();
	  		}
	  		
	  		 SqlExpression rightExpression = condition.GetRight();
	  		while((rightExpression is SqlCondition)) {
	  			rightExpression = ((SqlCondition) rightExpression).GetLeft();
	  		}
	  		
	  		switch (condition.GetLogicOp()) 
	  		{
	  			case SqlLogicalOperator.And: 
	  			{
	  			}
	  			break;
	  			case SqlLogicalOperator.Or:
	  			{
	  				if ((this.enhancedSqlSupport)) {
	  					this.pushdownSupported = false;
	  					return;
	  				} else {
	  					throw new ConnectorException("TwitterAttributeBuilder", "The OR operator is not supported unless the SupportEnhancedSql option is enabled.");
	  				}
	  			}
	  			
	  			default: 
	  			{
	  				if ((this.enhancedSqlSupport)) {
	  					this.pushdownSupported = false;
	  					return;
	  				} else {
	  					throw new ConnectorException("TwitterAttributeBuilder", "Invalid logical operator. Only the AND operator is supported unless the SupportEnhancedSql option is enabled.");
	  				}
	  			}
	  		}
	  		
	  		GetQueryPlan(condition.GetLeft(), items, columns);
	  		GetQueryPlan(condition.GetRight(), items, columns);
	  	} else if (expression is SqlCriteria) {
	  	
	  		 SqlCriteria criteria;
	  		 criteria = (SqlCriteria) expression;
	  		
	  		 SqlColumn column;
	  		 SqlExpression valueExpression;
	  		if (criteria.GetLeft() is SqlColumn) {
	  			column = (SqlColumn) criteria.GetLeft();
	  			valueExpression = criteria.GetRight();
	  		} else if (criteria.GetRight() is SqlColumn) {
	  			column = (SqlColumn) criteria.GetRight();
	  			valueExpression = criteria.GetLeft();
	  		} else {
	  			return;
	  		}
	  		
	  		if ((column is SqlFormulaColumn)) 
	  		{
	  			if ((this.enhancedSqlSupport)) {
	  				this.pushdownSupported = false;
	  				return;
	  			} else {
	  				throw new ConnectorException("TwitterAttributeBuilder", "The Twitter API does not support functions in the filter.");
	  			}
	  		}
	  		 string columnName = column.GetColumnName().ToLower();
	  		 string operatorText = criteria.GetOperatorAsString();
	  		
	  		 // The operator check uses the column's real name, before any renaming below.
	  		 bool supported = SupportsOperator(ColumnResolver.GetColumn(columnName, columns), operatorText);
	  		// BackfillCount is stored under the key "count".
	  		if ((StringHelper.EqualsIgnoreCase(columnName, "BackfillCount")))
	  		{
	  			columnName = "count";
	  		}
	  		if ((supported))
	  		{
	  			 string value = "";
	
	  			try {
	  				if (valueExpression.Evaluate().GetValueType() == SqlValueType.NULL) {
	  					value = "";
	  				} else {
	  					SqlValue sqlValue = valueExpression.Evaluate();
	  					value = sqlValue.GetValueAsString("");
	  				}
	  			} catch (System.Exception ex) {
	  				throw new ConnectorException("", ErrorFormatter.GetExceptionMessage(ex));
	  			}
	  			// The key is the bare column name with no operator suffix.
	  			items.Add(columnName, value);
	  		}
	  		else
	  		{
	  			// With enhanced SQL on, an unsupported operator is skipped and the pushdown
	  			// flag is cleared.
	  			this.pushdownSupported = false;
	  			if ((!this.enhancedSqlSupport))
	  			{
	  				throw new ConnectorException("TwitterAttributeBuilder", "The " + columnName + " column does not support the " + operatorText + " operator unless the SupportEnhancedSql option is enabled.");
	  			}
	  		}
	  	}
	  	  	
	  
	  }
	 
	  /// <summary>
	  /// Matches the operator text exactly against the comma-separated "other:supportedoperators"
	  /// entry. With "=,&gt;", "&gt;" is accepted and "&lt;" is not. A missing entry supports no
	  /// operator.
	  /// </summary>
	  private bool SupportsOperator(ColumnInfo columnInfo, string operatorText) {
	  	 string supportedOperators = columnInfo.GetExtraInfo("other:supportedoperators");
	  	if (!(StringHelper.IsNull(supportedOperators)))	{
	  		 string[] operators = StringHelper.Split(supportedOperators, ",");
	  		 int count = operators.Length;
	  		 int index = 0;
	  		while (index < count) {
	  			 string op = operators[index];
	  			if (op.Equals(operatorText)) {
	  				return true;
	  			}
	  			index++;
	  		}
	  	}
	  	
	  	return false;
	  }
	  
	 
	  /// <summary>
	  /// Because this defaults to true, unsupported constructs clear the pushdown flag rather than
	  /// throw, unless SetEnhancedSqlSupport(false) is called.
	  /// </summary>
	  private bool enhancedSqlSupport = true;
	  private bool pushdownSupported = true;
	  /// <summary>
	  /// Defaults to false, which selects the buildRequest path.
	  /// </summary>
	  private bool detailedTranslation = false;
	}
}
