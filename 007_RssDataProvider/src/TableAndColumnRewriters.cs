/*
 * Rewrites parsed SQL statements as the SqlModifier base walks them. TableNameRewriter fixes table
 * references in the table clause by keeping or dropping the catalog and schema and optionally
 * shortening the name, and it re-runs itself on subqueries in the select list. ColumnRewriter
 * holds a list of ColumnRule objects in the order they were added. For each visited column it
 * picks out every rule that matches that column's resolved table and clause, then applies those
 * rules one after another.
 */
using System;

using EvdeFen.Sql;

namespace RssDataProvider
{
  internal sealed class TableNameRewriter : SqlModifier
  {
    public TableNameRewriter()
    {
      this.maxNameLength = -1;
      // Bit 4 keeps the catalog and bit 2 keeps the schema; when a bit is clear that part is set
      // to null. The default of 7 keeps both.
      this.overrideMask = 7;
      this.catalogOverride = null;
      this.schemaOverride = null;
    }
    public void SetOverrideMask(int mask)
    {
      this.overrideMask = mask;
    }
    public void SetCatalogOverride(string catalog)
    {
      this.catalogOverride = catalog;
    }
    public void SetSchemaOverride(string schema)
    {
      this.schemaOverride = schema;
    }
    protected override SqlTable Visit(SqlTable table)
    {
      if (this._clause == SqlModifier.CLAUSE_TYPE.TABLE)
      {
        string newCatalog = null;
        string catalog = table.GetCatalog();
        // An existing catalog wins and the override only fills a null one. With the mask bit
        // clear, newCatalog stays null, so the catalog is removed.
        if ((this.overrideMask & 4) > 0)
        {
          newCatalog = catalog;
          if (newCatalog == null)
          {
            newCatalog = this.catalogOverride;
          }
        }
        string newSchema = null;
        string schema = table.GetSchema();
        if ((this.overrideMask & 2) > 0)
        {
          newSchema = schema;
          if (newSchema == null)
          {
            newSchema = this.schemaOverride;
          }
        }
        string name = table.GetName();
        string newName = name;
        // Truncation runs only when the limit is positive, so the default of -1 leaves names as
        // they are. For example, with a limit of 8 the name "customer_orders" becomes "customer".
        if (this.maxNameLength > 0)
        {
          if (newName != null && newName.Length > this.maxNameLength)
          {
            newName = StringHelper.Substring(newName, 0, this.maxNameLength);
          }
        }
        bool changed = false;
        // Case-only differences do not count as a change. In that case the original SqlTable
        // object is passed on unchanged.
        if (!JsonText.EqualsIgnoreCase(catalog, newCatalog) || !JsonText.EqualsIgnoreCase(schema, newSchema) || !JsonText.EqualsIgnoreCase(name, newName))
        {
          changed = true;
        }
        if (changed)
        {
          // If the table had no alias, its original name becomes the alias, so a truncated table
          // can still be referenced by its old name.
          table = new SqlTable(newCatalog, newSchema, newName, (table.HasAlias() ? table.GetAlias() : name), table.GetJoin(), table.GetNestedJoin(), table.GetQuery(), table.GetTableValueFunction(), table.GetCrossApply());
        }
      }
      return base.Visit(table);
    }
    protected override SqlColumn Visit(SqlColumn column)
    {
      if (column is SqlSubQueryColumn)
      {
        // The rewrite runs on a clone of the subquery, and the column is rebuilt only when Modify
        // reports success. Otherwise the original subquery is kept.
        SqlQueryStatement sqlQueryStatement = (SqlQueryStatement)((SqlSubQueryExpression)column.GetExpr()).GetQuery().Clone();
        if (this.Modify(new SqlParser(sqlQueryStatement)))
        {
          column = new SqlSubQueryColumn(column.GetAlias(), new SqlSubQueryExpression(sqlQueryStatement));
        }
      }
      return base.Visit(column);
    }
    private int maxNameLength;
    private int overrideMask;
    private string catalogOverride;
    private string schemaOverride;
  }

  internal sealed class ColumnRewriter : SqlModifier
  {
    public ColumnRewriter()
    {
      this.rules = new ItemList<ColumnRule>();
    }
    public void AddRenameRule(string catalog, string schema, string table, string column, string newName)
    {
      ColumnRewriter.ColumnRenameRule rule = new ColumnRewriter.ColumnRenameRule(catalog, schema, table, column, newName);
      this.rules.Add(rule);
    }
    public void AddAliasRule(string catalog, string schema, string table, string column)
    {
      ColumnRewriter.ColumnAliasRule rule = new ColumnRewriter.ColumnAliasRule(catalog, schema, table, column);
      this.rules.Add(rule);
    }
    protected override SqlColumn Visit(SqlColumn column)
    {
      // All rules are chosen against the column as it arrives. Later rules therefore match on the
      // original name, even when an earlier rule has renamed it.
      int context = this.GetColumnContext(column);
      ColumnRule[] matching = this.FindMatchingRules(context, column);
      ColumnRule[] ruleArray = matching;
      int i = 0;
      // Rules apply in the order they were added, and each one gets the previous rule's output.
      // For example, take a rename rule a→b and an alias rule for a. Added rename-first, they give
      // "b AS b". Added alias-first, they give "b AS a".
      while (i < ruleArray.Length)
      {
        ColumnRule rule = ruleArray[i];
        column = rule.ApplyTo(column);
        i++;
      }
      return base.Visit(column);
    }
    private ColumnRule[] FindMatchingRules(int context, SqlColumn column)
    {
      ItemList<ColumnRule> matches = new ItemList<ColumnRule>();
      int count = this.rules.Size();
      // The column's qualifier is resolved against the statement. A column whose table cannot be
      // resolved is matched with a null catalog, schema and table.
      SqlTable resolvedTable = this._statement.GetResolvedTable((column.GetTable() == null) ? null : column.GetTable().GetName());
      for (int i = 0; i < count; i++)
      {
        ColumnRule rule = this.rules.Get(i);
        if ((resolvedTable == null && rule.Matches(context, null, null, null, column.GetColumnName())) || (resolvedTable != null && rule.Matches(context, resolvedTable.GetCatalog(), resolvedTable.GetSchema(), resolvedTable.GetName(), column.GetColumnName())))
        {
          matches.Add(rule);
        }
      }
      return matches.ToArray(typeof(ColumnRule));
    }
    /// <summary>
    /// Returns a code for where the column appears. It is 1 in the select list, 3 in criteria, 4 in
    /// GROUP BY, 5 in HAVING, 6 in ORDER BY, and 0 otherwise. Membership in the statement's column
    /// list is checked before the current clause.
    /// </summary>
    private int GetColumnContext(SqlColumn column)
    {
      int result = 0;
      if (this._statement.GetColumns().IndexOf(column) > -1)
      {
        result = 1;
      }
      else if (this._clause == SqlModifier.CLAUSE_TYPE.CRITERIA)
      {
        result = 3;
      }
      else if (this._clause == SqlModifier.CLAUSE_TYPE.ORDERBY)
      {
        result = 6;
      }
      else if (this._clause == SqlModifier.CLAUSE_TYPE.HAVING)
      {
        result = 5;
      }
      else if (this._clause == SqlModifier.CLAUSE_TYPE.GROUPBY)
      {
        result = 4;
      }
      return result;
    }
    internal sealed class ColumnAliasRule : ColumnRule
    {
      public ColumnAliasRule(string catalog, string schema, string table, string column)
      {
        this.catalog = catalog;
        this.schema = schema;
        this.table = table;
        this.column = column;
      }
      /// <summary>
      /// Only plain, non-wildcard columns without an alias are changed. They get their own column
      /// name as an explicit alias, so "price" becomes "price AS price".
      /// </summary>
      protected internal override SqlColumn ApplyTo(SqlColumn column)
      {
        SqlColumn result;
        if (column is SqlGeneralColumn && !(column is SqlWildcardColumn) && !column.HasAlias())
        {
          column = new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), column.GetColumnName(), column.GetValueExpr());
        }
        result = column;
        return result;
      }
      protected internal override bool Matches(int context, string catalogName, string schemaName, string tableName, string columnName)
      {
        // Alias rules fire only in the select list (context 1). A null filter field matches any
        // value.
        return context == 1 && ((this.catalog == null || JsonText.EqualsIgnoreCase(catalogName, this.catalog)) && ((this.schema == null || JsonText.EqualsIgnoreCase(schemaName, this.schema)) && ((this.table == null || JsonText.EqualsIgnoreCase(tableName, this.table)) && (this.column == null || JsonText.EqualsIgnoreCase(columnName, this.column)))));
      }
      private string catalog;
      private string schema;
      private string table;
      private string column;
    }
    internal sealed class ColumnRenameRule : ColumnRule
    {
      public ColumnRenameRule(string catalog, string schema, string table, string column, string newName)
      {
        this.catalog = catalog;
        this.schema = schema;
        this.table = table;
        this.column = column;
        this.newName = newName;
      }
      protected internal override bool Matches(int context, string catalogName, string schemaName, string tableName, string columnName)
      {
        // Catalog, schema and table act as wildcards when null, but the column name is always
        // compared. The rule applies in every clause, whatever the context.
        return !((this.catalog != null && !JsonText.EqualsIgnoreCase(catalogName, this.catalog)) || (this.schema != null && !JsonText.EqualsIgnoreCase(schemaName, this.schema)) || (this.table != null && !JsonText.EqualsIgnoreCase(tableName, this.table)) || (!JsonText.EqualsIgnoreCase(columnName, this.column)));
      }
      protected internal override SqlColumn ApplyTo(SqlColumn column)
      {
        SqlColumn result;
        // The new name replaces the column name, and an existing alias is kept. An unaliased
        // column stays unaliased.
        if (column is SqlGeneralColumn && !(column is SqlWildcardColumn))
        {
          if (column.HasAlias())
          {
            column = new SqlGeneralColumn(column.GetTable(), this.newName, column.GetAlias(), column.GetValueExpr());
          }
          else
          {
            column = new SqlGeneralColumn(column.GetTable(), this.newName, column.GetValueExpr());
          }
        }
        result = column;
        return result;
      }
      private string catalog;
      private string schema;
      private string table;
      private string column;
      private string newName;
    }
    private ItemList<ColumnRule> rules;
  }

  internal abstract class ColumnRule
  {
    protected ColumnRule()
    {
    }
    /// <summary>
    /// Returns either a replacement column or the one passed in. Callers always use the returned
    /// value.
    /// </summary>
    protected internal abstract SqlColumn ApplyTo(SqlColumn column);
    /// <summary>
    /// Context uses the codes from ColumnRewriter.GetColumnContext. The name arguments are null
    /// when the column's table could not be resolved.
    /// </summary>
    protected internal abstract bool Matches(int context, string catalogName, string schemaName, string tableName, string columnName);
  }
}
