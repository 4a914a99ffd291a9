/*
 * Adds file-defined views on top of the next IDataAccess layer. Handlers registered with
 * AddHandler are consulted in order. GetViews lists their view names ahead of the next layer's,
 * and GetColumns answers for a view from the first handler that knows it. ExecuteQuery rewrites
 * view references into nested queries through NestedQueryModifier before running the statement.
 * Anything that does not match a view goes to the next layer or the base class.
 */
using System;
using EvdeFen.Sql;

namespace RssDataProvider {
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal class ViewFilteringDataAccess : ProxyIDataAccess
{
  private IQueryRequest _connection;
  private ItemList<TableMetadataHandler> _views;

  public ViewFilteringDataAccess(IQueryRequest connection, IDataAccess next) : base(connection, next) {
    _connection = connection;
    _views = new ItemList<TableMetadataHandler>();
  }

  public void AddHandler(TableMetadataHandler view) {
    _views.Add(view);
  }

  public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
    string _catalog = _connection.GetCatalogName();
    string _schema = _connection.GetSchemaName();
    // Handlers are asked only when a table name is given and the requested catalog and schema are
    // null or equal the connection's, ignoring case.
    if ((catalog == null || JsonText.EqualsIgnoreCase(catalog, _catalog))
      && (schema == null || JsonText.EqualsIgnoreCase(schema, _schema))
      && !JsonText.IsNullOrWhitespace(table))
    {
      string _view = table;
      ColumnInfo[] columns = null;
      foreach (TableMetadataHandler view in _views)
      {
        string[] v = view.GetNames(TableMetadataHandler.ViewsKeyword);
        int k = JsonText.LookupIgnoreCase(v, _view);
        if (k >= 0) {
          // The name is taken as the handler stores it, so the returned columns carry its case
          // rather than the caller's.
          _view = v[k];
          columns = view.GetColumnInfo(_view);
          break;
        }
      }
      if (columns != null)
      {
        for (int i=0; i<columns.Length; ++i)
        {
          ColumnInfo ci = columns[i];
          // Each column is rebuilt so that its table name is the view and its catalog is the
          // connection's, keeping its alias, type and flags.
          columns[i] = ColumnInfo.CreateFrom(ci, ci.GetOrdinal(), _catalog, _catalog, _view, _view, ci.GetColumnAlias(), ci.GetColumnAlias(), ci.GetDataType(), ci.GetBinaryDataType(), ci.GetColumnSize(), ci.GetPrecision(), ci.GetScale(), ci.GetIsDbGenerated(), ci.GetIsOwnedByDB(), ci.GetIsHidden(), ci.GetIsNullable(), ci.GetIsReadonly(), ci.GetIsKey(), ci.GetIsAutoIncrement(), ci.GetDescription(), ci.GetReference());
        }
        return columns;
      }
    }
    return _next.GetColumns(catalog, schema, table);
  }

  public override TableInfo[] GetViews(string catalog, string schema, string view) {
    TableInfoList list = new TableInfoList();
    string _catalog = _connection.GetCatalogName();
    string _schema = _connection.GetSchemaName();
    // Handler views are reported under the connection's catalog and schema, whatever catalog and
    // schema were requested. A null view name lists them all.
    if (_views!=null) {
      for (int i=0; i<_views.Count(); ++i)
      {
        TableMetadataHandler v = _views.Get(i);
        string[] viewNames = v.GetNames(TableMetadataHandler.ViewsKeyword);
        foreach (string viewName in viewNames)
        {
          if (view==null || JsonText.EqualsIgnoreCase(view, viewName)) {
            list.Add(new TableInfo(_catalog, _schema, viewName, "VIEW", null, null, false, null));
          }
        }
      }
    }
    if (_next != null) {
      list.AddRange(_next.GetViews(catalog, schema, view));
    }
    return list.ToArray();
  }

  public override IResultSet ExecuteQuery(SQLQuery q, QueryParameterCollection parameters, int pageSize) {
    // Rewrites the parsed statement in place; when a view was found the rewritten query runs here
    // with the caller's parameters.
    bool processView = new NestedQueryModifier().ModifyQuery(_views, q.GetQuery());
    if (processView) {
      QueryExecutor qry = new QueryExecutor();
      qry.SetConnection(_connection);
      qry.SetQuery(q.GetQuery());
      qry.SetMode(1);
      qry.Prepare();
      return qry.Execute(parameters);
    }
    return base.ExecuteQuery(q, parameters, pageSize);
  }

  internal sealed class NestedQueryModifier : SqlModifier
  {
    private ItemList<TableMetadataHandler> _views;
    public bool ModifyQuery(ItemList<TableMetadataHandler> views, SqlParser p) {
      _views = views;
      return this.Modify(p);
    }
    /// <summary>
    /// Plain table references pass through every handler in order, each handler getting the
    /// previous result. Nested join and nested query tables are left to the base class.
    /// </summary>
    protected override SqlTable Visit(SqlTable table) {
      if (!table.IsNestedJoinTable() && !table.IsNestedQueryTable())
      {
        SqlTable ret = table;
        foreach (TableMetadataHandler v in _views)
        {
          ret = v.RewriteTable(ret);
        }
        return ret;
      }
      return base.Visit(table);
    }
    protected override SqlColumn Visit(SqlColumn col) {
      // A column with no table is tied to the statement's main table. A wildcard is bound to that
      // table as it is. Other columns are bound to its rewritten form when some handler turned it
      // into a nested query.
      if ((col is SqlGeneralColumn) && col.GetTable() == null) {
        SqlTable table = _statement.GetTable();
        if (table!=null) {
          if (col is SqlWildcardColumn) {
            return new SqlWildcardColumn(table);
          }
          SqlTable origTable = table;
          foreach (TableMetadataHandler v in _views)
          {
            table = v.RewriteTable(table);
          }
          if (origTable!=table) {
            return new SqlGeneralColumn(table, col.GetColumnName(), col.GetAlias(), col.GetValueExpr(), col.HasAlias());
          }
        }
      }
      return base.Visit(col);
    }
  }
}

}
