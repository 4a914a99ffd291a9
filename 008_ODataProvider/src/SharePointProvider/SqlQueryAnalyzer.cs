/*
 * Inspects parsed SQL statements from the EvdeFen.Sql model. SqlQueryAnalyzer holds static checks
 * over a statement's columns, its table list and its join chains, which it walks through
 * GetJoin().GetTable() and GetNestedJoin(). SqlQueryChecker is a visitor that fills its own table
 * list through SqlQueryAnalyzer.CollectTables when it visits a statement, then checks each column
 * it later visits against that list. SqlToken is a typed lexical token whose equality depends on
 * its text and type, with shared instances for NULL, the argument marker and punctuation.
 */
using System;

namespace SharePointProvider {
  internal sealed class SqlQueryAnalyzer {
    
    /// <summary>
    /// Returns the first candidate when the column is a wildcard, otherwise the first candidate
    /// whose alias equals the column's name ignoring case. The result is null when no candidate
    /// matches or when the collection is empty.
    /// </summary>
    protected internal static EvdeFen.Sql.SqlColumn FindMatchingColumn(EvdeFen.Sql.SqlColumn column, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns) {
      EvdeFen.Sql.SqlColumn match = null;
      foreach (EvdeFen.Sql.SqlColumn candidate in columns) {
        if (column is EvdeFen.Sql.SqlWildcardColumn) {
          match = candidate;
          
          break;
        }
        if (StringUtil.EqualsIgnoreCase(column.GetColumnName(), candidate.GetAlias())) {
          match = candidate;
          
          break;
        }
      }

      return match;
    }

    /// <summary>
    /// Appends every table reachable from the given one to tables. Nested query tables are added as
    /// they are, a nested join table only when it has an alias, before descending into its inner
    /// join. Plain tables are added as new SqlTable objects built from name and alias. The join
    /// chain is then followed, so "FROM a x JOIN b" yields [a x, b].
    /// </summary>
    protected internal static void CollectTables(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables, EvdeFen.Sql.SqlTable table) {
      if (table.IsNestedQueryTable()) {
        tables.Add(table);
      } else if (table.IsNestedJoinTable()) {
        if (table.HasAlias()) {
          tables.Add(table);
        }
        CollectTables(tables, table.GetNestedJoin());
      } else {
        if (table.HasAlias()) {
          tables.Add(new EvdeFen.Sql.SqlTable(table.GetName(), table.GetAlias()));
        } else {
          tables.Add(new EvdeFen.Sql.SqlTable(table.GetName()));
        }
      }

      if (table.HasJoin()) {
        CollectTables(tables, table.GetJoin().GetTable());
      }
    }

    protected internal static EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> CollectQueryTables(EvdeFen.Sql.SqlQueryStatement statement) {
      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable>();
      // The cast below holds because HasMultipleTables is true only for a SqlSelectStatement.
      if (HasMultipleTables(statement)) {
        EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> selectTables = ((EvdeFen.Sql.SqlSelectStatement)statement).GetTables();
        foreach (EvdeFen.Sql.SqlTable table in selectTables) {
          CollectTables(tables, table);
        }
      } else {
        CollectTables(tables, statement.GetTable());
      }
      return tables;
    }

    /// <summary>
    /// True only for a select statement listing more than one table; any other statement type gives
    /// false.
    /// </summary>
    protected internal static bool HasMultipleTables(EvdeFen.Sql.SqlQueryStatement statement) {
      bool isJoinSameDsn = false;
      
      if (statement is EvdeFen.Sql.SqlSelectStatement) {
        EvdeFen.Sql.SqlSelectStatement selectStatement = (EvdeFen.Sql.SqlSelectStatement)statement;

        if (selectStatement.GetTables().Size() > 1) {
          isJoinSameDsn = true;
        }
      }
      
      return isJoinSameDsn;
    }

    /// <summary>
    /// True only when the statement has exactly one column and that column is either an AVG, MIN or
    /// MAX formula with a single value-expression argument, or a constant with no real table. For
    /// example MAX(5) gives true, while COUNT(5) and SUM(5) give false because of the exclusion
    /// below.
    /// </summary>
    protected internal static bool IsSingleAggregateQuery(EvdeFen.Sql.SqlQueryStatement statement) {
      bool isFunction = false;

      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = statement.GetColumns();
      if (1 == columns.Size()) {
        EvdeFen.Sql.SqlColumn column = columns.Get(0);
        if (column is EvdeFen.Sql.SqlFormulaColumn) {
          EvdeFen.Sql.SqlFormulaColumn formulaColumn = (EvdeFen.Sql.SqlFormulaColumn)column;
          string name = formulaColumn.GetColumnName();
          bool isSumOrCount = StringUtil.Equals2("SUM", StringUtil.ToUpperText(name)) || StringUtil.Equals2("COUNT", StringUtil.ToUpperText(name));
          
          if (IsAggregateFunction(name) && !isSumOrCount) {
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> arguments = formulaColumn.GetParameters();
            if (1 == arguments.Size() && arguments.Get(0) is EvdeFen.Sql.SqlValueExpression) {
              isFunction = true;
            }
          }
        }
        else
        {
          if (column is EvdeFen.Sql.SqlConstantColumn)
          {
            // A constant column counts only for a statement without a table or one whose table
            // name is the NO_TABLE_QUERY_TABLE marker.
            if (statement.GetTable() == null || StringUtil.Equals2("NO_TABLE_QUERY_TABLE", statement.GetTableName()))
            {
              isFunction = true;
            }
          }
        }
      }

      return isFunction;
    }

    /// <summary>
    /// Matches the name against AVG, SUM, MIN, MAX and COUNT through StringHelper.Compare2; a null
    /// name gives false.
    /// </summary>
    protected internal static bool IsAggregateFunction(string name) {
      bool isAggregateFunction = false;
      
      string[] svrfunc = { "AVG", "SUM", "MIN", "MAX", "COUNT" };
      
      if (name != null) {
        foreach( string str in svrfunc ) {
          if (StringHelper.Compare2(str, name)) {
            isAggregateFunction = true;
            
            break;
          }
        }
      }

      return isAggregateFunction;
    }

    /// <summary>
    /// Follows the join chain from the given table and returns true as soon as any table on it is a
    /// nested join table, false when the chain ends without one.
    /// </summary>
    protected internal static bool IsNestedJoinChain(EvdeFen.Sql.SqlTable table) {
      bool isJoinSameDSN = false;
    
      if (table.IsNestedJoinTable()) {
        isJoinSameDSN = true;
      } else if (table.HasJoin()) {
        EvdeFen.Sql.SqlJoin join = table.GetJoin();
        isJoinSameDSN = IsNestedJoinChain(join.GetTable());
      }

      return isJoinSameDSN;
    }
    
    /// <summary>
    /// True when every join reachable from this table is a non-RIGHT join whose condition is one
    /// column-to-column comparison linking its two sides. A nested join table is first checked
    /// inside. A table without a join passes.
    /// </summary>
    protected internal static bool HasRightJoinCondition(EvdeFen.Sql.SqlTable table) {
      bool isJoinSameTable = false;
      
      if (table.IsNestedJoinTable()) {
        isJoinSameTable = HasRightJoinCondition(table.GetNestedJoin());
      }
      else {
        isJoinSameTable = true;
      }
    
      if (isJoinSameTable) {
        if (table.HasJoin()) {
          EvdeFen.Sql.SqlJoin join = table.GetJoin();
          // For a nested join the left side of the outer join is the last table in the inner
          // chain, and the right side is the innermost head of a nested joined table. For "(a JOIN
          // b) JOIN c ON b.x = c.y" this compares b with c.
          EvdeFen.Sql.SqlTable leftTable = table;
          if (table.IsNestedJoinTable()) {
            leftTable = GetLastJoinedTable(table.GetNestedJoin());
          }

          EvdeFen.Sql.SqlTable rightTable = UnwrapNestedJoin(join.GetTable());
          // A compound ON clause such as "a.x = b.y AND a.z = b.w" is a SqlCondition, not a
          // SqlCriteria, so it fails here.
          bool conditionMatches = IsJoinOnTablesCriteria(join.GetCondition(), leftTable, rightTable);
          bool isRight = join.GetJoinType() == EvdeFen.Sql.JoinType.RIGHT;
          if (!isRight && conditionMatches) {
            isJoinSameTable = true;
          } else {
            isJoinSameTable = false;
          }
          
          // Only a passing join lets the check continue with the next table, so one failure makes
          // the whole chain false.
          if (isJoinSameTable) {
            isJoinSameTable = HasRightJoinCondition(join.GetTable());
          }
        }
        
        else {
          isJoinSameTable = true;
        }
      }

      return isJoinSameTable;
    }

    /// <summary>
    /// True only for a single criterion with a column on each side whose table names equal the
    /// valid names of l and r, in either order.
    /// </summary>
    protected internal static bool IsJoinOnTablesCriteria(EvdeFen.Sql.SqlConditionNode condition, EvdeFen.Sql.SqlTable l, EvdeFen.Sql.SqlTable r) {
      bool isOnColumn = false;
      if (condition is EvdeFen.Sql.SqlCriteria) {
        if (IsColumnComparisonCondition(condition)) {
          EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)condition;

          // These casts are sound because IsColumnComparisonCondition has just confirmed that both
          // sides are SqlGeneralColumn.
          EvdeFen.Sql.SqlGeneralColumn leftColumn = (EvdeFen.Sql.SqlGeneralColumn) criteria.GetLeft();
          EvdeFen.Sql.SqlGeneralColumn rightColumn = (EvdeFen.Sql.SqlGeneralColumn) criteria.GetRight();
          
          bool left = StringUtil.Equals2(l.GetValidName(), leftColumn.GetTableName())
                      && StringUtil.Equals2(r.GetValidName(), rightColumn.GetTableName());
          bool right = StringUtil.Equals2(l.GetValidName(), rightColumn.GetTableName())
                       && StringUtil.Equals2(r.GetValidName(), leftColumn.GetTableName());
          if (left || right) {
            isOnColumn = true;
          }
        }
      }

      return isOnColumn;
    }
    
    /// <summary>
    /// Walks the join chain starting at this join; a null join ends the walk with true. Each
    /// condition must pass IsColumnComparisonCondition, and the first failure stops the walk.
    /// </summary>
    protected internal static bool AreJoinConditionsValid(EvdeFen.Sql.SqlJoin join_left) {
      bool isOK = true;

      if (join_left != null) {
        isOK = IsColumnComparisonCondition(join_left.GetCondition());
        if (isOK) {
          isOK = AreJoinConditionsValid(join_left.GetTable().GetJoin());
        }
      }

      return isOK;
    }
    
    /// <summary>
    /// A single criterion passes only when both sides are general columns. A condition that is
    /// neither a SqlCriteria nor a SqlCondition, null included, passes unchecked. For example "a.x
    /// = b.y AND a.z = 5" fails on its right branch.
    /// </summary>
    protected internal static bool IsColumnComparisonCondition(EvdeFen.Sql.SqlConditionNode condition) {
      bool isOK = true;
      if (condition is EvdeFen.Sql.SqlCriteria) {
        EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)condition;
        EvdeFen.Sql.SqlExpression leftExpression = criteria.GetLeft();
        EvdeFen.Sql.SqlExpression rightExpression = criteria.GetRight();
        
        if (leftExpression is EvdeFen.Sql.SqlGeneralColumn && rightExpression is EvdeFen.Sql.SqlGeneralColumn) {
          isOK = true;
        } else {
          isOK = false;
        }
      }
      else if (condition is EvdeFen.Sql.SqlCondition) {
        EvdeFen.Sql.SqlCondition condition2 = (EvdeFen.Sql.SqlCondition) condition;
        
        // An OR node passes at once without its branches being inspected, so "a.x = 5 OR b.y = 6"
        // is accepted.
        if (EvdeFen.Sql.SqlLogicalOperator.Or == condition2.GetLogicOp()) {
          isOK = true;
        } else {
          isOK = IsColumnComparisonCondition((EvdeFen.Sql.SqlConditionNode)condition2.GetLeft());
          if (isOK) {
            isOK = IsColumnComparisonCondition((EvdeFen.Sql.SqlConditionNode)condition2.GetRight());
          }
        }
      }
      return isOK;
    }

    /// <summary>
    /// For an AND condition only its two direct children are tried, and either one matching the
    /// aliases is enough. An OR condition gives false. A single criterion is matched directly, so
    /// its two sides must be columns or the cast in CriteriaMatchesAliases throws.
    /// </summary>
    protected internal static bool MatchesJoinAliases(EvdeFen.Sql.SqlConditionNode condition, EvdeFen.Sql.SqlTable l, EvdeFen.Sql.SqlTable r) {
      bool s_OK = false;
      if (condition is EvdeFen.Sql.SqlCondition) {
        EvdeFen.Sql.SqlCondition condition2 = (EvdeFen.Sql.SqlCondition) condition;
        if (condition2.GetLogicOp() == EvdeFen.Sql.SqlLogicalOperator.And) {
          EvdeFen.Sql.SqlExpression leftExpression = condition2.GetLeft();
          EvdeFen.Sql.SqlExpression rightExpression = condition2.GetRight();
          
          if (leftExpression is EvdeFen.Sql.SqlCriteria && IsColumnComparisonCondition((EvdeFen.Sql.SqlCriteria)leftExpression)) {
            EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)leftExpression;
            s_OK = CriteriaMatchesAliases(criteria, l.GetAlias(), r.GetAlias());
          }
          if (!s_OK && rightExpression is EvdeFen.Sql.SqlCriteria && IsColumnComparisonCondition((EvdeFen.Sql.SqlCriteria)rightExpression))
          {
            EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)rightExpression;
            s_OK = CriteriaMatchesAliases(criteria, l.GetAlias(), r.GetAlias());
          }
        }
      }
      else if (condition is EvdeFen.Sql.SqlCriteria) {
        s_OK = CriteriaMatchesAliases((EvdeFen.Sql.SqlCriteria)condition, l.GetAlias(), r.GetAlias());
      }

      return s_OK;
    }

    /// <summary>
    /// Compares the aliases with the two columns' table names ignoring case, accepting either
    /// order, so "b.y = a.x" matches aliases a and b.
    /// </summary>
    protected internal static bool CriteriaMatchesAliases(EvdeFen.Sql.SqlCriteria criteria, string aliasLeft, string aliasRight) {
      bool isOK = false;
      
      EvdeFen.Sql.SqlColumn leftColumn = (EvdeFen.Sql.SqlColumn) criteria.GetLeft();
      EvdeFen.Sql.SqlColumn rightColumn = (EvdeFen.Sql.SqlColumn) criteria.GetRight();
      
      if (StringUtil.EqualsIgnoreCase(aliasLeft, leftColumn.GetTableName()) && StringUtil.EqualsIgnoreCase(aliasRight, rightColumn.GetTableName())) {
        isOK = true;
      } else if (StringUtil.EqualsIgnoreCase(aliasLeft, rightColumn.GetTableName()) && StringUtil.EqualsIgnoreCase(aliasRight, leftColumn.GetTableName())) {
        isOK = true;
      }

      return isOK;
    }

    /// <summary>
    /// Follows join links to the last table of the chain; a table without a join is its own result.
    /// </summary>
    private static EvdeFen.Sql.SqlTable GetLastJoinedTable(EvdeFen.Sql.SqlTable table) {
      EvdeFen.Sql.SqlTable result = table;
      if (table.HasJoin()) {
        EvdeFen.Sql.SqlJoin join = table.GetJoin();
        EvdeFen.Sql.SqlTable joinedTable = join.GetTable();
        result = GetLastJoinedTable(joinedTable);
      }
      return result;
    }

    /// <summary>
    /// Descends through nested joins to the innermost head table that is not a nested join.
    /// </summary>
    private static EvdeFen.Sql.SqlTable UnwrapNestedJoin(EvdeFen.Sql.SqlTable table) {
      EvdeFen.Sql.SqlTable result = table;
      if (table.IsNestedJoinTable()) {
        EvdeFen.Sql.SqlTable nestedTable = table.GetNestedJoin();
        result = UnwrapNestedJoin(nestedTable);
      }
      return result;
    }
  }

/**
 * Visitor that checks that table qualifiers of columns refer to tables of the query.
 */
  internal sealed class SqlQueryChecker : EvdeFen.Sql.ISqlQueryVisitor {
    /// <summary>
    /// Filled only by Visit(SqlStatement) and never cleared, so tables from both sides of a UNION
    /// collect here together. Columns visited before the statement meet an empty list and pass.
    /// </summary>
    private EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable>();

    protected internal SqlQueryChecker() {
    }

    /// <summary>
    /// Checks the ON condition of each join along the chain, which in turn checks each column in
    /// it. Nested joins are not entered here.
    /// </summary>
    public void Visit(EvdeFen.Sql.SqlTable table) {
      EvdeFen.Sql.SqlTable current = table;

      while (current != null && current.HasJoin())
      {
        EvdeFen.Sql.SqlJoin join = current.GetJoin();
        Visit(join.GetCondition());

        current = join.GetTable();
      }
    }

    public void Visit(EvdeFen.Sql.SqlStatement statement) {
      if (statement is EvdeFen.Sql.SqlSelectStatement)
      {
        EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> selectTables = ((EvdeFen.Sql.SqlSelectStatement)statement).GetTables();
        foreach ( EvdeFen.Sql.SqlTable table in selectTables )
        {
          try {
            SqlQueryAnalyzer.CollectTables(tables, table);
          }
          catch (Exception e) {
            // Failures while collecting tables are rethrown as DataException carrying the original
            // message.
            throw new DataException("SqlQueryChecker", StringUtil.GetExceptionMessage(e));
          }
        }
      }
      else if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
      {
        try
        {
          ((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft().Accept(this);
          ((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight().Accept(this);
        }
        catch (Exception e)
        {
          throw new DataException("SqlQueryChecker", StringUtil.GetExceptionMessage(e));
        }
      }
    }
  
    public void Visit(EvdeFen.Sql.SqlColumn column) {
      CheckColumnAlias(column, tables);
    }
  
    /// <summary>
    /// Walks the condition tree, unwrapping NOT and following both branches of AND/OR, and checks
    /// only the sides of a criterion that are columns, so literal values are skipped.
    /// </summary>
    public void Visit(EvdeFen.Sql.SqlConditionNode node) {
      if (node is EvdeFen.Sql.SqlCriteria) {
        EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)node;
        if (criteria.GetLeft() is EvdeFen.Sql.SqlColumn) {
          this.Visit((EvdeFen.Sql.SqlColumn)criteria.GetLeft());
        }
        if (criteria.GetRight() is EvdeFen.Sql.SqlColumn) {
          this.Visit((EvdeFen.Sql.SqlColumn)criteria.GetRight());
        }
      } else if (node is EvdeFen.Sql.SqlCondition) {
        EvdeFen.Sql.SqlCondition condition = (EvdeFen.Sql.SqlCondition)node;
        if (condition.GetLeft() is EvdeFen.Sql.SqlConditionNode) {
          this.Visit((EvdeFen.Sql.SqlConditionNode)condition.GetLeft());
        }
        if (condition.GetRight() is EvdeFen.Sql.SqlConditionNode) {
          this.Visit((EvdeFen.Sql.SqlConditionNode)condition.GetRight());
        }
      } else if (node is EvdeFen.Sql.SqlConditionNot) {
        EvdeFen.Sql.SqlConditionNot conditionNot = (EvdeFen.Sql.SqlConditionNot)node;
        this.Visit((EvdeFen.Sql.SqlConditionNode)conditionNot.GetCondition());
      }
    }
    
    /// <summary>
    /// A column without a table qualifier passes, as does any column when at most one table was
    /// collected. Otherwise the qualifier must equal a collected table's alias or name, ignoring
    /// case. With tables [orders o, items], "items.id" passes while "i.id" throws.
    /// </summary>
    private static void CheckColumnAlias(EvdeFen.Sql.SqlColumn column, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables) {
      bool found = false;
      string alias = null;
      if (column.GetTable() != null) {
        alias = column.GetTable().GetAlias();

        foreach (EvdeFen.Sql.SqlTable table in tables) {
          if (StringUtil.EqualsIgnoreCase(alias, table.GetAlias())) {
            found = true;

            break;
          }
          if (StringUtil.EqualsIgnoreCase(alias, table.GetName())) {
            found = true;

            break;
          }
        }
      } else {
        found = true;
      }

      if (tables.Size() <= 1) {
        found = true;
      }

      if (!found) {
        throw SqlErrorFactory.Create("SqlQueryChecker", "No table found with the alias '{0}'.", new object[] { alias });
      }
    }
  }

  public class SqlToken {
    public SqlTokenType TokenType;
    public string Text;
    public bool IsDelimited = false;

    /// <summary>
    /// Builds a token that is not delimited.
    /// </summary>
    public SqlToken(string s, SqlTokenType tokenType) : this(s, false, tokenType){ }
    
    public SqlToken(string s, bool delimited, SqlTokenType tokenType) {
      this.TokenType = tokenType;
      this.Text = s;
      this.IsDelimited = delimited;
    }

    /// <summary>
    /// True only when this token equals the shared Empty token under Equals, so text and type must
    /// both match.
    /// </summary>
    public bool IsEmpty() {
      return Equals(Empty);
    }
    
    public override string ToString() {
      return Text;
    }

    /// <summary>
    /// Gives true only for tokens of type EMPTY that are not delimited and whose text compares
    /// equal through StringHelper.Compare2.
    /// </summary>
    public bool MatchesText(string s)
    {
      if (this.TokenType != SqlTokenType.EMPTY)
      {
        return false;
      }
      if (IsDelimited)
      {
        return false;
      }
      return StringHelper.Compare2(this.Text, s);
    }

    /// <summary>
    /// The hash mixes the type with the lower-cased text, using 7 and 97 as seed and multiplier.
    /// </summary>
    public override int GetHashCode() {
      int hash = 7;
      hash = 97 * hash + TokenType.GetHashCode();
      hash = 97 * hash + Text.ToLower().GetHashCode();
      return hash;
    }

    /// <summary>
    /// Two tokens are equal when their texts compare equal through StringHelper.Compare2 and their
    /// types are the same. A string is compared with the text alone, ignoring the type. Any other
    /// object gives false.
    /// </summary>
    public override bool Equals(object obj) {
      bool retVal = false;

      if (obj is SqlToken) {
        SqlToken other = (SqlToken) obj;
        retVal = StringHelper.Compare2(this.Text, other.Text)
                 && other.TokenType == TokenType;
      } else if (obj is string) {
        string s = (string) obj;
        retVal = StringHelper.Compare2(this.Text, s);
      }

      return retVal;
    }
    
    /// <summary>
    /// Shared instances that are used through Equals, as IsEmpty does with Empty.
    /// </summary>
    public static SqlToken Empty = new SqlToken("", SqlTokenType.EMPTY);
    public static SqlToken Null = new SqlToken("NULL", SqlTokenType.NULL);
    public static SqlToken Question = new SqlToken("?", SqlTokenType.ARGUMENT);
    public static SqlToken OpenBrace = new SqlToken("{", SqlTokenType.LBRACE);
    public static SqlToken CloseBrace = new SqlToken("}", SqlTokenType.RBRACE);
    public static SqlToken OpenParen = new SqlToken("(", SqlTokenType.LPAREN);
    public static SqlToken CloseParen = new SqlToken(")", SqlTokenType.RPAREN);
    public static SqlToken Dot = new SqlToken(".", SqlTokenType.DOT);
  }
}
