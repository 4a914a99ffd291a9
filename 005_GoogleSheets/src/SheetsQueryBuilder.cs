/*
 * Translates a parsed SQL statement into filter entries and a request string for a sheet. After
 * SetStatement, SetKind and SetSchema, BuildStatement dispatches on the kind: SELECT visits
 * columns, criteria, limit, offset and order, UPDATE and DELETE translate their criteria, and
 * INSERT and UPDATE collect column values, each ending in GetQueryText, which subclasses must
 * override. Translatable comparisons are stored in Conditions under lower-case column names, and
 * anything that cannot be translated goes to UnsupportedConditions. The Visit, TryCustomOperator
 * and SupportsContains hooks accept or reject by default, and subclasses can override them.
 */
using EvdeFen;
using EvdeFen.Sql;
using GoogleSheets;
using System;

namespace GoogleSheets
{
  internal class SheetsQueryBuilder
  {
    #region Members

    protected internal EvdeFen.Sql.SqlStatement Statement;
    protected internal EvdeFen.Sql.StatementType Kind;

    protected internal ColumnSet Schema; //Columns associated with the file that we are working with directly.
    protected internal string TableName;
    protected internal string Query;
    protected internal string Alias;
    protected internal int ScanDepth;
    /// <summary>
    /// Shared by criteria translation and value collection, so an UPDATE's WHERE filters and SET
    /// values go into one map.
    /// </summary>
    protected internal KeyIndexMap<string, FilterEntry> Conditions = new KeyIndexMap<string, FilterEntry>();
    protected internal bool HasDeferredFilters = false;

    /// <summary>
    /// Stays false within this class, so NULL values are left out when column values are collected.
    /// </summary>
    private bool includeNulls = false;

    protected internal ExpressionList<ExpressionEntry> UnsupportedConditions = new ExpressionList<ExpressionEntry>(); //Explicitly added unsupported clauses.

    #endregion//Members

    //Constructors
    public SheetsQueryBuilder()
    {
    }
    #region Methods

    public virtual void BuildStatement()
    {
      // Kinds other than these four leave Query unchanged.
      if (Kind == EvdeFen.Sql.StatementType.SELECT)
      {
        this.BuildSelect(Statement);
      }
      else if (Kind == EvdeFen.Sql.StatementType.INSERT)
      {
        this.BuildInsert();
      }
      else if (Kind == EvdeFen.Sql.StatementType.UPDATE)
      {
        this.BuildUpdate();
      }
      else if (Kind == EvdeFen.Sql.StatementType.DELETE)
      {
        this.BuildDelete();
      }
    }

    //DELETE Entities
    public virtual void BuildDelete()
    {
      ExpressionList<FilterEntry> filters;

      bool hasCriteria = Statement.GetCriteria() != null;

      if (hasCriteria)
      {
        filters = new ExpressionList<FilterEntry>();
        // Translation results land in Conditions and UnsupportedConditions through TryAddFilter
        // and TryAddFilterOrDefer.
        this.TranslateCondition(Statement.GetCriteria(), filters, false);
      }

      Query = this.GetQueryText();
    }

    //UPDATE Entities.
    public virtual void BuildUpdate()
    {
      ExpressionList<FilterEntry> filters;

      bool hasCriteria = (Statement.GetCriteria() != null);
      if (hasCriteria)
      {
        filters = new ExpressionList<FilterEntry>();
        this.TranslateCondition(Statement.GetCriteria(), filters, false);
      }

      // Criteria are translated before SET values are collected, both into Conditions.
      this.CollectInsertValues();
      Query = this.GetQueryText(); //Return the query string.
    }

    //INSERT Requests
    public virtual void BuildInsert()
    {
      this.CollectInsertValues();
      Query = this.GetQueryText();
    }

    public virtual void CollectInsertValues()
    {
      this.CollectColumnValues(Conditions);
    }

    public virtual void CollectColumnValues(KeyIndexMap<string, FilterEntry> values)
    {
      EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> columns = Statement.GetColumns().GetEnumerator();
      
      while (columns.MoveNext())
      {
        EvdeFen.Sql.SqlColumn column = columns.Current;
        ComparisonOperand operand = new ComparisonOperand(); //(Table value source)
        bool check = column.GetValueExpr() == null;

        if (check)
        {
          // A column with no value expression is skipped; the columns after it are still
          // collected.
          continue;
        }

        SqlApiHelpers.ApplyValueFilter((EvdeFen.Sql.SqlValueExpression)(column.GetValueExpr()), operand);
        check = operand.i != null || this.includeNulls; //Only send null when explicitly allowed.

        if (check) //Value must not be null. Specifying INSERT INTO test([col1], [col2]) VALUES(NULL, 1)
        {
          FilterEntry entry = new FilterEntry();
          // The entry key takes the ColumnInfo's spelling from Schema.R while the map key is
          // lower-cased, so a column written NAME and stored as Name is kept under "name" with key
          // "Name".
          EvdeFen.Sql.ColumnInfo columnInfo = Schema.R(column.GetColumnName());
          entry.SetKey(columnInfo.GetColumnName());
          entry.SetColumnInfo(columnInfo);
          entry.SetValue((operand.i));
          this.NormalizeValue(entry);
          values.R(entry.GetKey().ToLower(), entry); //Do not force users to use caps.
        }
      }
    }

    public virtual void NormalizeValue(FilterEntry entry)
    {
      String value = entry.GetValue();

      int dataType = entry.GetColumnInfo().GetDataType();

      // Null values and columns whose data type is neither 5 nor 6 keep their text; the rest go
      // through NumberFormatter.m and are rewritten with the yyyy-MM-dd'T'HH:mm:ssZ pattern.
      bool keep = value == null || (dataType != 5) && (dataType != 6); //Date format

      if (!keep)
      {
        value = NumberFormatter.m(value, false, true).Mv("yyyy-MM-dd'T'HH:mm:ssZ");
      }

      entry.SetValue(value);
    }

    public virtual void BuildSelect(EvdeFen.Sql.SqlStatement statement)
    {
      this.VisitColumns(statement.GetColumns());

      ExpressionList<FilterEntry> filters;

      bool check = (statement.GetCriteria() != null);
      if (check)
      {
        filters = new ExpressionList<FilterEntry>();
        this.TranslateCondition(statement.GetCriteria(), filters, false);
      }

      // Limit, offset and order are read through a cast to SqlQueryStatement, so any other
      // statement type fails here with InvalidCastException.
      check = (((EvdeFen.Sql.SqlQueryStatement)statement).GetLimitExpr() != null);

      if (check)
      {
        this.VisitLimit(((EvdeFen.Sql.SqlQueryStatement)statement).GetLimitExpr());
      }

      check = (((EvdeFen.Sql.SqlQueryStatement)statement).GetOffsetExpr() != null);

      if (check)
      {
        this.VisitOffset(((EvdeFen.Sql.SqlQueryStatement)statement).GetOffsetExpr());
      }

      check = ((EvdeFen.Sql.SqlQueryStatement)statement).GetOrderBy() != null;

      if (check)
      {
        EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlOrderSpec> orders = ((EvdeFen.Sql.SqlQueryStatement)statement).GetOrderBy().GetEnumerator();

        EvdeFen.Sql.SqlOrderSpec order;
        while (orders.MoveNext())
        {
          order = orders.Current;
          this.VisitOrder(order);
        }
      }

      Query = this.GetQueryText();
    }

    public virtual string GetQueryText()
    {
      // Every build path ends here, so a builder without an override fails on any BuildStatement
      // call of the four supported kinds.
      throw new ApiException("Generic Core", "You must override this method.");
    }

    public virtual void VisitColumns(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns)
    {
      EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> items = columns.GetEnumerator();

      while (items.MoveNext())
      {
        EvdeFen.Sql.SqlColumn column = items.Current;
        this.VisitColumn(column);
      }
    }

    /// <summary>
    /// Evaluates whether the selected column is supported or parsable.
    /// </summary>
    public virtual bool VisitColumn(EvdeFen.Sql.SqlColumn column)
    {
      return true;
    }

    /// <summary>
    /// Walks the condition tree, evaluating whether each clause is comparable and recording the filters that can be translated.
    /// </summary>
    public virtual bool TranslateCondition(EvdeFen.Sql.SqlExpression expression, ExpressionList<FilterEntry> filters, bool negated)
    {
      bool isComparable;

      bool check = (expression is SqlCondition);

      if (check)//1. If its an SqlCondition
      {
        EvdeFen.Sql.SqlCondition sc = (EvdeFen.Sql.SqlCondition)expression;
        EvdeFen.Sql.SqlLogicalOperator logicOp = sc.GetLogicOp(); //Left AND/OR RIGHT
        ExpressionList<FilterEntry> leftFilters = new ExpressionList<FilterEntry>();

        // Both sides are translated before the results are combined, so when only the left side of
        // an AND can be translated, its filter still lands in Conditions while the AND as a whole
        // returns false.
        bool leftResult = false, rightResult = false;

        // Only AND is translated. An OR is recorded as unsupported, so the whole condition counts as
        // not comparable.
        check = logicOp == EvdeFen.Sql.SqlLogicalOperator.And;
        if (check)
        {
          leftResult = this.TranslateCondition(sc.GetLeft(), leftFilters, negated);
          rightResult = this.TranslateCondition(sc.GetRight(), filters, negated);
        }
        else
        {
          this.UnsupportedConditions.Add(new ExpressionEntry(expression, EvdeFen.Sql.OperationRank.Where));
        }

        isComparable = (rightResult && leftResult);
      }
      else if (expression is SqlConditionNot)
      {
        // negated is set to true rather than flipped, so under one or more NOTs every leaf
        // comparison is rejected by TryAddFilter and deferred.
        isComparable = this.TranslateCondition(((EvdeFen.Sql.SqlConditionNot)expression).GetCondition(), filters, true);
      }
      else //Single candidate SqlCondition (Criteria).
      {
        // Any expression that is not a condition, a NOT or a SqlCriteria fails this cast with
        // InvalidCastException, which CanTranslateExpression in SheetsQueryProcessor turns into
        // false.
        EvdeFen.Sql.SqlCriteria sc = (EvdeFen.Sql.SqlCriteria)expression; //We know what it is at this point.

        check = sc.GetLeft() is SqlFormulaColumn; //Check if its CONTAINS or a function.

        if (check)
        {
          // The function name is upper-cased first, so contains(...) is handled like
          // CONTAINS(...); any other function goes to SupportsContains.
          string functionName = sc.GetResolvedLeftName().ToUpper();

          check = functionName.Equals("CONTAINS");

          if (check)
          {
            isComparable = this.TranslateContains(sc); //CONTAINS()
          }
          else
          {
            isComparable = SupportsContains(sc);
          }
        }
        else
        {
          //1. Standard comparison test.
          EvdeFen.Sql.ComparisonType comparison = sc.GetOperator(); //Comparison operator
          ComparisonOperand left = new ComparisonOperand(); //(Table and column source)
          ComparisonOperand right = new ComparisonOperand();

          check = comparison == EvdeFen.Sql.ComparisonType.CUSTOM;

          if (check)
          {
            // CUSTOM operators go to TryCustomOperator, which rejects them unless overridden, and
            // this branch does not add them to UnsupportedConditions.
            isComparable = this.TryCustomOperator(sc, left, right, this.Schema, comparison, "other:internalname", sc.GetCustomOp());
          }
          else
          {
            // ApplyCriteria fills both operands from Schema using other:internalname, and since
            // comparison is passed by ref its value can change before the filter is added.
            check = SqlApiHelpers.ApplyCriteria((SqlCriteria)expression, (FilterBuilder)left, (FilterBuilder)right, Schema, ref comparison, "other:internalname"); //left and right are sourced here.

            if (check)
            {
              isComparable = TryAddFilterOrDefer(comparison, left, right, negated, expression);
            }
            else//Unsupported action: Rank is where.
            {
              this.UnsupportedConditions.Add(new ExpressionEntry(expression, EvdeFen.Sql.OperationRank.Where));
              isComparable = false;
            }
          }
        }
      }

      return isComparable;
    }

    //Special Circumstances
    public virtual bool TryCustomOperator(EvdeFen.Sql.SqlCriteria criteria, ComparisonOperand left, ComparisonOperand right, ColumnSet schema, EvdeFen.Sql.ComparisonType comparison, string infoKey, string customOperator)
    {
      return false;
    }

    public virtual bool TryAddFilter(EvdeFen.Sql.ComparisonType comparison, ComparisonOperand left, ComparisonOperand right, bool negated)
    {
      bool added = true;

      //Filterable set- lets see whether we can translate this or not.
      bool filterable = ErrorContext.ToBool(left.F.GetExtraInfo("other:filterable"), false) && SqlApiHelpers.ContainsComparison(left.F.GetExtraInfo("other:supportedoperators"), comparison);

      if (!filterable || negated)
      {
        added = false;
      }
      else
      {
        //Pass through.
        Conditions.R(left.F.GetColumnName().ToLower(), new FilterEntry(left.i, right.i, comparison, left.F));
      }

      return added;
    }

    public virtual bool TryAddFilterOrDefer(EvdeFen.Sql.ComparisonType comparison, ComparisonOperand left, ComparisonOperand right, bool negated, SqlExpression expression)
    {
      bool added = TryAddFilter(comparison, left, right, negated);

      if (!added)
      {
        // Rejected comparisons are recorded with the Where rank alongside the other untranslated
        // WHERE parts.
        this.UnsupportedConditions.Add(new ExpressionEntry(expression, EvdeFen.Sql.OperationRank.Where));
      }

      return added;
    }

    public virtual bool SupportsContains(EvdeFen.Sql.SqlCriteria criteria)
    {
      bool supported = false; //(Unsupported unless you override this method).
      return supported;
    }

    public virtual bool TranslateContains(EvdeFen.Sql.SqlCriteria criteria)
    {
      ComparisonOperand column = new ComparisonOperand();
      ComparisonOperand value = new ComparisonOperand();

      SqlCollection<EvdeFen.Sql.SqlExpression> parameters = ((EvdeFen.Sql.SqlFormulaColumn)(criteria.GetLeft())).GetParameters();
      // CONTAINS(column, value) takes its column from the first parameter, resolved through
      // other:filtername rather than other:internalname, and its value from the second.
      SqlApiHelpers.ApplyColumnInfo((EvdeFen.Sql.SqlGeneralColumn)(parameters.Get(0)), column, this.Schema, "other:filtername");
      SqlApiHelpers.ApplyValueFilter((EvdeFen.Sql.SqlValueExpression)(parameters.Get(1)), value);

      // The right-hand side is read as a boolean with true as the default: CONTAINS(Name, 'x') =
      // 'false' passes negated as true, so TryAddFilter rejects it and the clause is deferred.
      bool expected = ErrorContext.ToBool((string)((EvdeFen.Sql.SqlValueExpression)(criteria.GetRight())).GetParameterValue(), true);

      bool added = TryAddFilterOrDefer(EvdeFen.Sql.ComparisonType.CONTAINS, column, value, !expected, (EvdeFen.Sql.SqlExpression)(criteria));

      return added;
    }

    public virtual bool VisitOrder(EvdeFen.Sql.SqlOrderSpec order)
    {
      return true;
    }

    public virtual bool VisitLimit(EvdeFen.Sql.SqlExpression limit)
    {
      return true;
    }

    public virtual bool VisitOffset(EvdeFen.Sql.SqlExpression offset)
    {
      return true;
    }

    public void SetStatement(EvdeFen.Sql.SqlStatement statement)
    {
      Statement = statement;
    }

    public void SetSchema(ColumnSet schema)
    {
      Schema = schema;
    }

    public void SetTableName(string tableName)
    {
      TableName = tableName;
    }

    public void SetKind(EvdeFen.Sql.StatementType kind)
    {
      Kind = kind;
    }

    public virtual void SetAlias(string alias)
    {
      Alias = alias;
    }

    public virtual void SetScanDepth(int depth)
    {
      ScanDepth = depth;
    }

    public KeyIndexMap<string, FilterEntry> GetConditions()
    {
      return Conditions;
    }

    public ExpressionList<ExpressionEntry> GetUnsupportedConditions()
    {
      ExpressionList<ExpressionEntry> unsupported = this.UnsupportedConditions;
      return unsupported;
    }

    public virtual string BuildWhereClause(ExpressionList<FilterEntry> entries)
    {
      TextBuilder builder = new TextBuilder();

      int count = entries.GetCount();

      bool hasEntries = count > 0;

      if (hasEntries)
      {
        // No entries give an empty string; keys a and b with values 1 and 2 give ?a=1&b=2, and
        // only the values are URL-encoded.
        builder.Append("?");
      }

      int index;
      for (index = 0; index < count; index++)
      {
        string pair = entries.ItemAt(index).GetKey() + "=" + ErrorContext.UrlEncode(entries.ItemAt(index).GetValue());
        builder.Append(index == (count - 1) ? pair : pair + "&");
      }

      string clause = builder.ToString();

      return clause;
    }
    #endregion //Methods
  }
}
