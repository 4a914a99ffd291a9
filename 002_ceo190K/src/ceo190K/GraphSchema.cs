/*
 * Maps SQL-style queries and procedure calls onto REST requests and their metadata.
 * GraphListViewsProcedure publishes view rows whose expansion templates and flags are read later
 * by GraphQueryTranslator. The translator collects column values from the WHERE clause and builds
 * the request path from an owner prefix (users/, groups/ or me/) plus a path for the statement
 * type. The dependency filter data access classes add an IN condition so that child tables are
 * fetched under a parent. QuerySlicerBase splits a SELECT into one query per value of a configured
 * column. The procedure subclasses fill the target URL and JSON body for their POST calls.
 */
using System;
using System.ComponentModel;

using EvdeFen.Sql;

namespace ceo190K {
  internal class GraphListViewsProcedure : ODataEntityLister, IOperation {
    /// <summary>
    /// Each call to i publishes one row, giving three rows. Every href starts with the connection's
    /// GraphRoot followed by a me-based path. The last argument is an expansion template whose
    /// braced column name is later replaced with a value taken from the query.
    /// </summary>
    public void Run(OperationContext output) {
      UseIdUrl = false;

      i(output, "EventInstances", GraphHelpers.GraphRoot((ExchangeDataConnection)output.GetObject("connection")) + "me/events/{id}/instances", "EntitySet", "event", null, "events/{eventId}/instances");

      i(output, "MessageAttachments", GraphHelpers.GraphRoot((ExchangeDataConnection)output.GetObject("connection")) + "me/mail/attachments", "EntitySet", "attachment", null, "messages/{messageId}/attachments");
      i(output, "EventAttachments", GraphHelpers.GraphRoot((ExchangeDataConnection)output.GetObject("connection")) + "me/events/attachments", "EntitySet", "attachment", null, "events/{eventId}/attachments");
    }

    /// <summary>
    /// Writes one row's outputs and publishes it, so each call emits exactly one row.
    /// supportsOffset and expansionUrl are written only when non-empty; every call in Run passes
    /// null for supportsOffset.
    /// </summary>
    public static void i(OperationContext output, string tableName, string href, string kind, string entity, string supportsOffset, string expansionUrl) {
      output.SetOutput("TableName", tableName);
      output.SetOutput("other:TableRealName", tableName);
      output.SetOutput("Description", tableName + " view for Outlook data provider.");

      output.SetOutput("other:TableHref", href);
      output.SetOutput("other:TableKind", kind);

      if (AL.IsNullOrEmpty(supportsOffset) == false) {
        output.SetOutput("other:SupportsOffset", supportsOffset);
      }

      if (AL.IsNullOrEmpty(expansionUrl) == false) {
        output.SetOutput("other:ExpansionUrl", expansionUrl);
      }

      // This flag makes GraphQueryTranslator.Y fail with "Column ... is required" when a query on
      // EventInstances gives no value for its reference column.
      if (StringHelpers.EqualsIgnoreCase(tableName, "EventInstances")) {
        output.SetOutput("other:requiredReferenceId", "true");
      }

      output.SetOutput("entity", entity);

      output.Publish();
    }

    public string Describe() {
      TextBuilder mirorelEntity = new TextBuilder();

      mirorelEntity.Append("<mirorel:info               desc='Lists the entities in OData.'>");
      mirorelEntity.Append("<input name='*'         desc='There may be several inputs.' />");
      mirorelEntity.Append("<output name='name'     desc='The name of the item.' />");
      mirorelEntity.Append("<output name='href'     desc='The URL to the item.' />");
      mirorelEntity.Append("<output name='kind'     desc='The kind of item.' />");
      mirorelEntity.Append("</mirorel:info>");

      return mirorelEntity.ToString();
    }
  }
  internal class GraphMoveMailProcedure : GraphJsonProcedure {
    private string resultPath;
    /// <summary>
    /// Builds the move call. For example, with O "me/" and MessageId "a b", g is url followed by
    /// "me/messages/a%20b/move". A null MessageId yields an empty segment, and the body becomes
    /// {"DestinationId":"..."} with the value escaped.
    /// </summary>
    public override void gs() {
      resultPath = "/json/";

      string url = Input.GetAttribute("url");
      string DestinationId = Input.GetAttribute("DestinationId");
      string MessageId = Input.GetAttribute("MessageId");

      g = url + O + "messages/" + Uri.EscapeDataString(MessageId ?? "") + "/move";
      M = "{\"DestinationId\":\"" + EscapeJson(DestinationId) + "\"}";
    }

    private static string EscapeJson(string value) {
      System.Text.StringBuilder sb = new System.Text.StringBuilder();
      foreach (char c in value ?? "") {
        if (c == '"') {
          sb.Append("\\\"");
        } else if (c == '\\') {
          sb.Append("\\\\");
        } else if (c < 0x20) {
          sb.Append("\\u").Append(((int)c).ToString("x4"));
        } else {
          sb.Append(c);
        }
      }
      return sb.ToString();
    }

    /// <summary>
    /// Replaces the base Success output: the JSON response in Q is read into rows from the "/json/"
    /// path.
    /// </summary>
    public override void gJ() {
      ODataJsonRowReader writer = new ODataJsonRowReader(Context);
      writer.m(false);
      writer.D(Q, resultPath);
    }
  }
  /// <summary>
  /// Builds the REST path for one parsed statement. u loads the table, columns, reference column
  /// and user/group; p fills s with column-to-value pairs; B joins GraphRoot, the owner prefix from
  /// m and the statement path. While the path is built, hrefType, tableKind and useHref are set,
  /// and they are read back through W, r and S.
  /// </summary>
  internal class GraphQueryTranslator : ODataQueryTranslator {
    protected internal EvdeFen.Sql.TableInfo i;
    protected internal string dju;
    private string userId;
    private string groupId;
    private bool noCurrentUser;
    public TypedHashtable<string, string> s = new TypedHashtable<string, string>();
    protected internal EvdeFen.Sql.SqlParser djv = null;

    public GraphQueryTranslator() {
      SetConvertToGmt(true);
      SetDateTimeOffsetFormat("");
    }
    /// <summary>
    /// Only this constructor calls p, so s stays empty when the parameterless one is used unless p
    /// is called later.
    /// </summary>
    public GraphQueryTranslator(EvdeFen.Sql.SqlExpression criteria) {
      SetConvertToGmt(true);
      SetDateTimeOffsetFormat("");
      p(criteria);
    }

    private ExchangeDataConnection graph;
    /// <summary>
    /// Must run before B, because it sets graph, djv, dju, i, C and djw. For UPDATE and DELETE it
    /// also takes recordId from the "id" input.
    /// </summary>
    public void u(OperationContext input) {
      ExchangeDataConnection connection = graph = (ExchangeDataConnection)input.GetObject("connection");
      djv = (EvdeFen.Sql.SqlParser)input.GetObject("query");

      dju = djv.GetStatement().GetTableName();
      i = QueryHelpers.FindTable(connection, connection.GetCatalogName(), connection.GetSchemaName(), dju, true, false);

      C = QueryHelpers.GetTableColumns(connection, dju);
      LoadUserAndGroup(input);

      djw = GraphHelpers.ReferenceColumn(connection, dju);
      if (djv.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE
          || djv.GetStatementType() == EvdeFen.Sql.StatementType.DELETE) {
        recordId = input.GetInput("id");
      }
    }
    /// <summary>
    /// Picks the entity id from the values p collected. EventInstances prefers eventid, and every
    /// table falls back to id. It returns null when neither was seen.
    /// </summary>
    public string V(string tableName) {
      if (AL.EqualsIgnoreCase(tableName, "EventInstances") && s.ContainsKey("eventid")) {
        return s.Get("eventid");
      }

      if (s.ContainsKey("id")) {
        return s.Get("id");
      }

      return null;
    }
    /// <summary>
    /// Only EventInstances gets a query string. For example, the two date columns give
    /// "StartDateTime=&lt;start&gt;&amp;EndDateTime=&lt;end&gt;&amp;", each parsed and reformatted
    /// through ServiceDateTime. Any other table gets an empty string.
    /// </summary>
    public string D(string tableName) {
      TextBuilder mirorelEntity = new TextBuilder();
      if (AL.EqualsIgnoreCase(tableName, "EventInstances")) {
        mirorelEntity.Append("StartDateTime=");
        mirorelEntity.Append(ServiceDateTime.Parse(s.Get("start_datetime"), false, true).Format(""));
        mirorelEntity.Append("&EndDateTime=");
        mirorelEntity.Append(ServiceDateTime.Parse(s.Get("end_datetime"), false, true).Format(""));
        mirorelEntity.Append("&");
      }

      return mirorelEntity.ToString();
    }

    /// <summary>
    /// Walks every condition (AND or OR alike) and records each column/literal comparison, with
    /// either side order, under the lowercased column name. The operator is not inspected. For
    /// example, "Id = 'A1' AND EventId = 'E9'" fills s with id=A1 and eventid=E9; null values are
    /// skipped.
    /// </summary>
    public void p(EvdeFen.Sql.SqlExpression expression) {
      if (expression is EvdeFen.Sql.SqlCondition) {
        EvdeFen.Sql.SqlCondition sqlCondition = (EvdeFen.Sql.SqlCondition)expression;
        p(sqlCondition.GetLeft());
        p(sqlCondition.GetRight());
      } else if (expression is EvdeFen.Sql.SqlCriteria) {
        EvdeFen.Sql.SqlCriteria sqlCriteria = (EvdeFen.Sql.SqlCriteria)expression;

        if (sqlCriteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn
            && sqlCriteria.GetRight() is EvdeFen.Sql.SqlValueExpression) {
          string v = ((EvdeFen.Sql.SqlValueExpression)sqlCriteria.GetRight()).Evaluate().GetValueAsString(null);
          if (v != null) {
            s.Put(((EvdeFen.Sql.SqlGeneralColumn)sqlCriteria.GetLeft()).GetColumnName().ToLower(), v);
          }
        } else if (sqlCriteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn
            && sqlCriteria.GetLeft() is EvdeFen.Sql.SqlValueExpression) {
          string v = ((EvdeFen.Sql.SqlValueExpression)sqlCriteria.GetLeft()).Evaluate().GetValueAsString(null);
          if (v != null) {
            s.Put(((EvdeFen.Sql.SqlGeneralColumn)sqlCriteria.GetRight()).GetColumnName().ToLower(), v);
          }
        }
      }
    }

    protected internal override bool tO(EvdeFen.Sql.SqlExpression left, ComparisonType op, EvdeFen.Sql.SqlExpression right) {
      return true;
    }

    /// <summary>
    /// The full request path is the GraphRoot, then the owner prefix, then the statement path, for
    /// example root + "users/u1/" + "messages/X".
    /// </summary>
    public string B() {
      return GraphHelpers.GraphRoot(graph) + m() + BuildStatementPath();
    }

    /// <summary>
    /// A user or group prefix is used when the table has a userId or groupId column and a userId
    /// other than "me" is known, or whenever a groupId is known; the group wins. For example,
    /// userId "u1" gives "users/u1/" and switches to entityhref. Otherwise "me/" is used, unless
    /// the connection is app-only or the table is users or groups, in which case the prefix is
    /// empty.
    /// </summary>
    protected internal string m() {
      string result = "";

      if (((C.H("userId") || C.H("groupId")) && AL.IsNullOrEmpty(userId) == false && !"me".Equals(userId))
        || AL.IsNullOrEmpty(groupId) == false) {

        useHref = true;
        hrefType = "entityhref";
        if (AL.IsNullOrEmpty(groupId) == false) {
          result += "groups/" + groupId + "/";
        } else if (AL.IsNullOrEmpty(userId) == false) {
          result += "users/" + userId + "/";
        }
      } else if (!noCurrentUser && !AL.EqualsIgnoreCase(dju, "users") && !AL.EqualsIgnoreCase(dju, "groups")) {
        result += "me/";
      }
      return result;
    }
    /// <summary>
    /// SELECT, INSERT, UPDATE and DELETE each get their own path builder; any other statement type
    /// yields an empty path.
    /// </summary>
    private string BuildStatementPath() {
      EvdeFen.Sql.StatementType type = djv.GetStatementType();

      string result;
      if (type.Equals(EvdeFen.Sql.StatementType.SELECT)) {
        result = Y();
      } else if (type.Equals(EvdeFen.Sql.StatementType.INSERT)) {
        result = BuildInsertPath();
      } else if (type.Equals(EvdeFen.Sql.StatementType.UPDATE) || type.Equals(EvdeFen.Sql.StatementType.DELETE)) {
        result = BuildUpdatePath();
      } else
        result = "";

      return result;
    }
    /// <summary>
    /// When the criteria give a value for the reference column and the expansion template names
    /// that column, the value is substituted. For example, "events/{eventId}/attachments" with
    /// eventId 'E1' gives "events/E1/attachments". A missing value on a view that requires a
    /// reference id raises an error. Otherwise the path is the lowercased table name.
    /// </summary>
    protected internal string Y() {
      string result = "";

      string entityId = V(dju);
      if (djw != null && AL.IsNullOrEmpty(QueryHelpers.ColumnValue(djv.GetSelect().GetCriteria(),
          djw.GetColumnName())) == false) {
        referencedColumns.Add(djw.GetColumnName());
        if (AL.Contains(i.GetExtraInfo("other:ExpansionUrl"), djw.GetColumnName(), true)) {
          result = i.GetExtraInfo("other:ExpansionUrl")
            .Replace("{" + djw.GetColumnName() + "}",
              QueryHelpers.ColumnValue(djv.GetSelect().GetCriteria(), djw.GetColumnName()));

          hrefType = "entityhref";
          useHref = true;
        }
      } else if (djw != null &&
        AL.IsNullOrEmpty(QueryHelpers.ColumnValue(djv.GetSelect().GetCriteria(),djw.GetColumnName())) == true &&
        AL.ParseBool(i.GetExtraInfo("other:requiredReferenceId"), false)) {
        throw GraphResources.K("500", "Column {0} is required", djw.GetColumnName());
      } else {
        result = dju.ToLower();
      }

      // An entity id turns the path into a single-item read ("/id", Singleton). For EventInstances
      // it instead appends the date query string and stays an EntitySet, which is why both date
      // columns are required.
      if (AL.IsNullOrEmpty(entityId) == false) {
        string sr;
        hrefType = "id";
        if (AL.EqualsIgnoreCase(dju, "EventInstances")) {
          if (s.ContainsKey("start_datetime") == false) {
            throw GraphResources.K("500", "Column {0} is required", "Start_DateTime");
          }
          if (s.ContainsKey("end_datetime") == false) {
            throw GraphResources.K("500", "Column {0} is required", "End_DateTime");
          }

          sr = D(dju);
          result += '?' + sr;
          hrefType = "direct";
          tableKind = "EntitySet";
        } else {
          result += '/' + entityId;
          useHref = true;
          tableKind = "Singleton";
        }
      }

      return result;
    }
    /// <summary>
    /// Fills the expansion template only when the INSERT names the reference column exactly once
    /// with a non-empty value. It then removes "/" plus the lowercased table name from the result.
    /// In every other case it returns an empty path.
    /// </summary>
    private string BuildInsertPath() {
      string result = "";

      if (djw != null) {
        EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> cols = djv.GetStatement().GetColumns(djw.GetColumnName(), djw.GetColumnAlias());
        if (cols.Size() == 1) {
          string v = cols.Get(0).IsValueNull() ? "" : cols.Get(0).GetValueExpr().Evaluate().GetValueAsString("");
          if (AL.IsNullOrEmpty(v) == false) {
            result = AL.Replace(i.GetExtraInfo("other:ExpansionUrl"), "{" + djw.GetColumnName() + "}", v);
            result = AL.Replace(result, "/" + dju.ToLower(), "");
          }
        }
      }

      return result;
    }
    /// <summary>
    /// The id comes from the "id" input read in u; failing that, from an Id comparison in the
    /// criteria; otherwise an error is raised. For example, table Messages with id X gives
    /// "messages/X".
    /// </summary>
    private string BuildUpdatePath() {
      if (AL.IsNullOrEmpty(recordId)) {
        if (AL.IsNullOrEmpty(QueryHelpers.ColumnValue(djv.GetStatement().GetCriteria(), "Id")) == false) {
          recordId = QueryHelpers.ColumnValue(djv.GetStatement().GetCriteria(), "Id");
        } else {
          throw GraphResources.K("500", "Column {0} is required", "Id");
        }
      }

      return dju.ToLower() + "/" + recordId;
    }

    /// <summary>
    /// Columns that carry References info or a reference are left out of the selected-column list.
    /// Only columns with neither reach the base placement.
    /// </summary>
    protected internal override void PlaceSelectedColumn(EvdeFen.Sql.ColumnInfo column, string name, TextBuilder builder, SimpleList<string> values) {
      if (!(AL.IsNullOrEmpty(column.GetExtraInfo("References")) && AL.IsNullOrEmpty(column.GetReference()))) {
        return;
      }
      base.PlaceSelectedColumn(column, name, builder, values);
    }
    internal EvdeFen.Sql.ColumnInfo djw = null;
    private string recordId = null;

    /// <summary>
    /// SELECT reads UserId and GroupId from the WHERE clause, while other statements read them from
    /// the inputs. The connection properties are used only when both are empty.
    /// </summary>
    private void LoadUserAndGroup(OperationContext input) {
      ExchangeDataConnection connection = (ExchangeDataConnection)input.GetObject("connection");
      noCurrentUser = GraphSignIn.IsApplication(connection);

      // On an app-only connection, a table with a userId column needs a userid from the input or
      // the connection, and this check fails before any path is built.
      if (noCurrentUser && C.H("userId") && AL.IsNullOrEmpty(input.GetInput("userid")) && AL.IsNullOrEmpty(connection.GetConnectionProperty("UserId"))) {
        throw GraphResources.K("500", "Required Input or Connection Property: [{0}] is missing, or not supported by this query.", "UserId");
      }

      if (djv.GetStatementType() == EvdeFen.Sql.StatementType.SELECT) {
        userId = QueryHelpers.ColumnValue(djv.GetSelect().GetCriteria(), "UserId");
        groupId = QueryHelpers.ColumnValue(djv.GetSelect().GetCriteria(), "GroupId");
      } else {
        userId = input.GetInput("userId");
        groupId = input.GetInput("groupId");
      }

      if (AL.IsNullOrEmpty(userId) && AL.IsNullOrEmpty(groupId)) {
        userId = connection.GetConnectionProperty("UserId");
        groupId = connection.GetConnectionProperty("GroupId");
      }
    }

    public string W() {
      return hrefType;
    }

    public string r() {
      return tableKind;
    }

    public bool S() {
      return useHref;
    }

    /// <summary>
    /// These start empty and false, so a plain table path leaves them unset. m and Y change them as
    /// the path is built.
    /// </summary>
    private string hrefType = "";
    private string tableKind = "";
    private bool useHref = false;
    public string[] j() {
      return referencedColumns.ToArray();
    }

    private SimpleList<string> referencedColumns = new SimpleList<string>();
    private bool enabled = true;
    public bool A() {
      return enabled;
    }

  }
  /// <summary>
  /// Wraps another data access and, before each non-passthrough query, collects the = and IN
  /// filters from the WHERE clause into dke. It then adds an IN condition linking each table to the
  /// table it depends on, when no such filter already exists.
  /// </summary>
  internal class DependencyFilterDataAccess : EvdeFen.Sql.ProxyIDataAccess {
    protected internal ExchangeDataConnection i = null;
    protected internal TypedHashtable<string, ColumnCondition> dke = new TypedHashtable<string, ColumnCondition>();

    public bool j = false;

    public DependencyFilterDataAccess(EvdeFen.Sql.IDataConnection connection, EvdeFen.Sql.IDataAccess dataAccess)
      : base(connection, dataAccess) {
      i = (ExchangeDataConnection)connection;
    }

    public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows) {
      if (!i.IsQueryPassthrough()) {
        B(query);
        return base.ExecuteQuery(query, parameters, maxRows);
      }

      return base.ExecuteQuery(query, parameters, maxRows);
    }
    /// <summary>
    /// Handles the main table and then each joined table. dke builds up across all of them and is
    /// reset only at the end, so filters do not carry over to the next query.
    /// </summary>
    public virtual void B(EvdeFen.Sql.SQLQuery query) {
      if (query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.SELECT) {
        EvdeFen.Sql.SqlQueryStatement sqlQueryStatement = query.GetQuery().GetSelect();
        
        if (sqlQueryStatement.GetTable() != null) {
          B(query, sqlQueryStatement.GetTable().GetName(), sqlQueryStatement.GetTable().GetAlias());

          EvdeFen.Sql.SqlJoin join;
          foreach (EvdeFen.Sql.SqlJoin current in sqlQueryStatement.GetJoins()) {
            join = current;
            B(query, join.GetTable().GetName(), join.GetTable().GetAlias());
          }
        }
      }

      dke = new TypedHashtable<string, ColumnCondition>();
    }
    /// <summary>
    /// Adds a dependency condition only if none of the table's dependency columns is already
    /// filtered for this alias. The condition is built from the first dependency, and the ay
    /// default of null adds nothing.
    /// </summary>
    public virtual void B(EvdeFen.Sql.SQLQuery query, string tableName, string alias) {
      EvdeFen.Sql.SqlExpression criteria = query.GetQuery().GetSelect().GetCriteria();

      if (criteria != null) {
        Y(criteria, alias);
      }

      SimpleList<DependencyFilterDataAccess.TableDependency> theTable = ay(tableName);
      if (theTable != null && theTable.Size() > 0) {
        bool theResult = false;

        using (ICursor<DependencyFilterDataAccess.TableDependency> current = theTable.GetCursor()) {
          while (current.MoveNext()) {
            if (IsFilteredFor(alias, current.Current.K)) {
              theResult = true;
              break;
            }
          }
        }


        // There are four shapes. With no target table, only the dependency's filter S is used.
        // With a connection property named by A, an IN with that single value is used. With fixed
        // values in i, an IN list is used. Otherwise an IN subquery on the target table is used.
        // Quotes are doubled for SQL, and braces are doubled because the text becomes the format
        // string below.
        if (theResult == false) {
          DependencyFilterDataAccess.TableDependency qm = theTable.Get(0);

          TextBuilder sb = new TextBuilder();
          if (AL.IsNullOrEmpty(qm.x)) {
            sb.Append("Select * From Dummy {4}");
          } else if (qm.A != null && AL.IsNullOrEmpty(i.GetConnectionProperty(qm.A)) == false) {
            sb.Append("Select * From Dummy WHERE {0}.{1} IN ('").Append(i.GetConnectionProperty(qm.A).Replace("'", "''").Replace("{", "{{").Replace("}", "}}")).Append("')");
          } else if (qm.i != null && qm.i.Length > 0) {
            sb.Append("Select * From Dummy WHERE {0}.{1} IN (");
            for (int index = 0; index < qm.i.Length; index++) {
              sb.Append((index == 0 ? "" : ",")).Append("'" + AL.DefaultIfEmpty(qm.i[index], "").Replace("'", "''").Replace("{", "{{").Replace("}", "}}") + "'");

            }
            sb.Append(")");
          } else {
            sb.Append(
              "Select * From Dummy WHERE {0}.{1} IN (SELECT {2}.{3} FROM {2} {4})");
          }

          // For example, alias a, column messageId, target Messages.Id and filter "WHERE
          // UserId='u1'" give "... WHERE a.messageId IN (SELECT Messages.Id FROM Messages WHERE
          // UserId='u1')". Its criteria are then added to the statement.
          string sql = AL.Format(sb.ToString(), alias, qm.K, qm.x, qm.r, AL.DefaultIfEmpty(qm.S, ""));

          EvdeFen.Sql.SqlParser selp = EvdeFen.Sql.SqlParser.Parse(sql);

          query.GetQuery().GetStatement()
            .AddCondition(selp.GetSelect().GetCriteria());
        }
      }
    }
    /// <summary>
    /// Records each = or IN comparison between a column and a value in dke. When j is true, only
    /// conditions joined by AND are descended, so comparisons under an OR are not recorded. The
    /// returned value is always false.
    /// </summary>
    public virtual bool Y(EvdeFen.Sql.SqlExpression expression, string alias) {
      if (expression is EvdeFen.Sql.SqlCondition) {
        EvdeFen.Sql.SqlCondition sqlCondition = (EvdeFen.Sql.SqlCondition)expression;

        if (this.j == false || sqlCondition.GetLogicOp() == EvdeFen.Sql.SqlLogicalOperator.And) {
          Y(sqlCondition.GetLeft(), alias);
          Y(sqlCondition.GetRight(), alias);
        }
      } else if (expression is EvdeFen.Sql.SqlConditionNot) {
        return Y(((EvdeFen.Sql.SqlConditionNot)expression).GetCondition(), alias);
      } else {
        if (expression is EvdeFen.Sql.SqlCriteria) {
          EvdeFen.Sql.SqlCriteria sqlCriteria = (EvdeFen.Sql.SqlCriteria)expression;

          EvdeFen.Sql.ComparisonType comparison = sqlCriteria.GetOperator();
          if (m(comparison)) {
            EvdeFen.Sql.SqlGeneralColumn column = null;
            EvdeFen.Sql.SqlExpression value;

            if (sqlCriteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn) {
              column = (EvdeFen.Sql.SqlGeneralColumn)sqlCriteria.GetLeft();
              value = sqlCriteria.GetRight();
            } else if (sqlCriteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn) {
              column = (EvdeFen.Sql.SqlGeneralColumn)sqlCriteria.GetRight();
              value = sqlCriteria.GetLeft();
            } else {
              value = null;
            }

            if (column != null && value != null) {
              ColumnCondition filter = new ColumnCondition();
              filter.x(column.GetColumnName());
              filter.j(value.Evaluate().GetValueAsString(null));
              filter.H(column.GetTable());
              filter.S(comparison);
              dke.Put(filter.Y().ToLower(), filter);
            }
          }
        }
      }
      return false;
    }
    public virtual bool m(EvdeFen.Sql.ComparisonType comparison) {
      return comparison == EvdeFen.Sql.ComparisonType.EQUAL || comparison == EvdeFen.Sql.ComparisonType.IN;
    }
    /// <summary>
    /// A column counts as filtered when dke holds it and the recorded condition has no table or has
    /// a table whose alias matches.
    /// </summary>
    private bool IsFilteredFor(string alias, string columnName) {
      ColumnCondition theColumn = dke.Get(AL.DefaultIfEmpty(columnName, "").ToLower());
      bool theResult;

      if (theColumn == null) {
        theResult = false;
      } else {
        theResult = (theColumn.T() == null) || AL.EqualsIgnoreCase(theColumn.T().GetAlias(), alias);
      }
      return theResult;
    }
    /// <summary>
    /// The base returns null, so no dependency conditions are added unless a subclass overrides
    /// this.
    /// </summary>
    public virtual SimpleList<DependencyFilterDataAccess.TableDependency> ay(string tableName) {
      return null;
    }

    /// <summary>
    /// K is the dependent column, x and r are the target table and column, A names a connection
    /// property holding one value, S is an extra filter clause, and i is a list of fixed values.
    /// </summary>
    public sealed class TableDependency {
      public string K;
      public string x;
      public string r;
      public string A;
      public string S;
      public string[] i;
      public TableDependency(string column, string targetTable, string targetColumn)
        : this(column, targetTable, targetColumn, null, null) {
      }
      public TableDependency(string column, string targetTable, string targetColumn, string propertyName, string filter) {
        K = column;
        x = targetTable;
        r = targetColumn;
        A = propertyName;
        S = filter;
      }
    }
  }
  internal class GraphDependencyFilterDataAccess : DependencyFilterDataAccess {
    private EvdeFen.Sql.SqlQueryStatement statement;
    private EvdeFen.Sql.IDataConnection connection = null;
    private bool dependencyAdded = false;

    public GraphDependencyFilterDataAccess(EvdeFen.Sql.IDataConnection connection, EvdeFen.Sql.IDataAccess dataAccess)
      : base(connection, dataAccess) {
      // Only AND-joined comparisons count as existing filters for this subclass.
      this.j = true;
      this.connection = connection;
    }

    /// <summary>
    /// The statement is captured before the base runs, because ay reads it while the base adds
    /// conditions.
    /// </summary>
    public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows) {
      this.statement = query.GetQuery().GetSelect();
      return base.ExecuteQuery(query, parameters, maxRows);
    }
    /// <summary>
    /// Builds one dependency from the table's reference column. The target table is the part before
    /// the first '.' of its References info, and the target column is Id. Q then adds a user or
    /// group filter to it.
    /// </summary>
    public override SimpleList<DependencyFilterDataAccess.TableDependency> ay(string tableName) {
      SimpleList<DependencyFilterDataAccess.TableDependency> result = new SimpleList<DependencyFilterDataAccess.TableDependency>();

      if (this.statement != null) {
        EvdeFen.Sql.ColumnInfo columnInfo = GraphHelpers.ReferenceColumn(connection, statement.GetTableName());

        if (RequiresDependency(columnInfo, statement)) {
          DependencyFilterDataAccess.TableDependency qm = new DependencyFilterDataAccess.TableDependency(columnInfo.GetColumnName(),
                      AL.SplitTrimmed(columnInfo.GetExtraInfo("References"), '.')[0], "Id");
          Q(qm);
          result.Add(qm);
          dependencyAdded = true;
        }
      }
      return result;
    }

    /// <summary>
    /// For Events, EventAttachments and MessageAttachments, the only condition is that the
    /// reference column is not already filtered. Other tables also need reflectvalue set and no
    /// dependency added yet on this instance, and the column must be selected or
    /// alwaysrequesttabledependencies must be on.
    /// </summary>
    private bool RequiresDependency(EvdeFen.Sql.ColumnInfo column, EvdeFen.Sql.SqlQueryStatement queryStatement) {
      if (connection == null || column == null) {
        return false;
      }

      bool gv = queryStatement.GetCriteria() == null || !dke.ContainsKey(column.GetColumnName().ToLower());

      for (int index = 0; index < directTables.Length; index++) {
        if (AL.EqualsIgnoreCase(queryStatement.GetTableName(), directTables[index])) {
          return gv;
        }
      }

      bool c1 = !dependencyAdded && AL.ParseBool(column.GetExtraInfo("other:reflectvalue"), false);
      bool c2 = (queryStatement.GetColumns(column.GetColumnName(), column.GetColumnAlias()).Size() != 0);
      bool c3 = AL.ParseBool(connection.GetConnectionProperty("alwaysrequesttabledependencies"), false);
      return column != null && c1 && (c2 || c3) && gv;
    }
    /// <summary>
    /// UserId is tried before GroupId, and the first one that is filtered in the query or set on
    /// the connection is used. The connection value wins over the WHERE value, so UserId u1 on the
    /// connection gives "WHERE UserId='u1'".
    /// </summary>
    public void Q(DependencyFilterDataAccess.TableDependency reference) {
      string[] theArray = {"UserId", "GroupId"};

      for (int index = 0; index < theArray.Length; index++) {
        string property = theArray[index];
        if (dke.ContainsKey(property.ToLower())
            || AL.IsNullOrEmpty(connection.GetConnectionProperty(property)) == false) {
          string value = AL.IsNullOrEmpty(connection.GetConnectionProperty(property))
            ? QueryHelpers.ColumnValue(statement.GetCriteria(), property) : connection.GetConnectionProperty(property);

          reference.S = "WHERE " + property + "='" + AL.DefaultIfEmpty(value, "").Replace("'", "''") + "'";

          break;
        }
      }
    }
    private static string[] directTables = new string[] {"Events", "EventAttachments", "MessageAttachments"};
  }

  internal class GraphResources : IMessageTable {

    private TypedHashtable<string, string> translations = null;

    protected internal GraphResources() {
      translations = new TypedHashtable<string, string>();
      translations.Put("Column {0} is required", "");
      translations.Put("Operator {0} not supported", "");
    }
    /// <summary>
    /// A translation is returned only for the MessageLanguage.asi language and only when it is
    /// non-empty; otherwise the message passes through unchanged.
    /// </summary>
    public string v(string language, string message) {
      string result = message;

      if (language.Equals(MessageLanguage.asi)) {
        string theReplace = translations.Get(message);
        if (AL.IsNullOrEmpty(theReplace) == false) {
          result = theReplace;
        }
      }
      return result;
    }

    public static OperationException K(string code, string message, params object[] args) {
      return MessageLanguage.B(dkf, code, message, args);
    }
    public static GraphResources dkf = new GraphResources();
  }

  internal class GraphCapabilityEvaluator : QueryCapabilityEvaluator {
    private EvdeFen.Sql.SqlQueryStatement statement = null;
    /// <summary>
    /// Resets v and dfl and keeps the statement before the base evaluation runs.
    /// </summary>
    protected internal override IQueryEvaluationResult UF(SqlQueryStatement queryStatement) {
      v = true;
      dfl = "none";
      statement = queryStatement;
      return base.UF(queryStatement);
    }

    /// <summary>
    /// A formula column named count is reported as unsupported; every other column is left to the
    /// base.
    /// </summary>
    protected internal override bool Ub(SqlColumn column) {
      bool result = true;

      if (column is SqlFormulaColumn &&
          AL.EqualsIgnoreCase(column.GetColumnName(), "count")) {
        result = false;
      } else {
        result = base.Ub(column);
      }

      return result;
    }

    /// <summary>
    /// For EventInstances, criteria here and ordering in Un are reported as unsupported; other
    /// names defer to the base.
    /// </summary>
    protected internal override bool Uh(EvdeFen.Sql.SqlExpression expression) {
      if (AL.EqualsIgnoreCase(p.GetName(), "EventInstances")) {
        return false;
      }

      return base.Uh(expression);
    }
    protected internal override bool Un(EvdeFen.Sql.SqlOrderSpec orderSpec) {
      if (AL.EqualsIgnoreCase(p.GetName(), "EventInstances")) {
        return false;
      }

      return base.Un(orderSpec);
    }
  }
  /// <summary>
  /// Splits one SELECT into several by values of a configured column. cd lets the subclass fill m
  /// (lowercased table name to columns) through gk, and O holds conditions applied by ApplyFilters.
  /// K, when positive, is passed on to the value collection and to each modifier.
  /// </summary>
  internal abstract class QuerySlicerBase : IQuerySlicer {
    protected internal EvdeFen.Sql.IDataConnection T;

    protected internal TypedHashtable<string, string[]> m =
      new TypedHashtable<string, string[]>();
    protected internal TypedHashtable<string, ColumnCondition> O =
      new TypedHashtable<string, ColumnCondition>();
    protected internal int K = -1;
    protected internal string i;
    public abstract void gk();
    /// <summary>
    /// Returns null for passthrough connections, for non-SELECT statements and when no split
    /// happens. m and O are cleared afterwards, so each call starts from an empty state.
    /// </summary>
    public EvdeFen.Sql.SQLQuery[] cd(ExchangeDataConnection connection, EvdeFen.Sql.SQLQuery query) {
      if (connection.IsQueryPassthrough()) {
        return null;
      }

      T = connection;
      EvdeFen.Sql.SqlParser theQuery = query.GetQuery();

      EvdeFen.Sql.SQLQuery[] theResult = null;
      if (theQuery.GetStatementType() == EvdeFen.Sql.StatementType.SELECT) {
        i = theQuery.GetStatement().GetTableName().ToLower();

        this.ApplyFilters((EvdeFen.Sql.SqlParser)theQuery.Clone());
        gk();

        this.SplitByColumnValues(query);

        if (splitQueries.Size() > 0) {
          theResult = splitQueries.ToArray(typeof(EvdeFen.Sql.SQLQuery));
          splitQueries.Clear();
        }

        m.Clear();
        O.Clear();
      }

      return theResult;
    }

    private SimpleList<EvdeFen.Sql.SQLQuery> splitQueries
      = new SimpleList<EvdeFen.Sql.SQLQuery>();
    /// <summary>
    /// For each configured column in order, the values found in the criteria each produce one
    /// cloned and modified query. For example, parentFolderId IN ('A','B') on messages gives two
    /// queries. The first column that yields any values ends the loop.
    /// </summary>
    private void SplitByColumnValues(EvdeFen.Sql.SQLQuery query) {
      EvdeFen.Sql.SqlParser theQuery = query.GetQuery();

      if (HasSplitColumns(i)) {
        EvdeFen.Sql.SqlConditionNode criteria = theQuery.GetSelect().GetCriteria();

        if (criteria != null) {
          //there may be several assignable fields
          string[] arrayOfStrings = m.Get(i);

          for (int index = 0; index < arrayOfStrings.Length; index++) {
            //loop .. for each column to assign
            string theCol = arrayOfStrings[index];

            SimpleList<string> columnValues = new SimpleList<string>();

            if (K > 0) {
              QueryHelpers.H(criteria, columnValues, theCol, K);
            } else {
              QueryHelpers.ColumnValues(criteria, columnValues, theCol);
            }

            if (columnValues.Size() > 0) {
              using (ICursor<string> current = columnValues.GetCursor()) {
                while (current.MoveNext()) {
                  string theValue = current.Current;

                  try {
                    ColumnConditionModifier n = new ColumnConditionModifier(theCol, theValue, K);

                    //create a copy of the initial query and modify it based on that value
                    EvdeFen.Sql.SqlParser sqlp = (EvdeFen.Sql.SqlParser)theQuery.Clone();
                    n.Modify(sqlp);

                    splitQueries.Add(new EvdeFen.Sql.SQLQuery(sqlp, 1));
                  } catch (System.Exception ex) {
                    throw new OperationException("", AL.ErrorMessage(ex));
                  }
                }
              }

              break;
            }
          }
        }
      }
    }

    private bool HasSplitColumns(string tableName) {
      return m.ContainsKey(tableName);
    }
    /// <summary>
    /// Any failure while applying the conditions is rethrown as an OperationException carrying the
    /// error message.
    /// </summary>
    private void ApplyFilters(EvdeFen.Sql.SqlParser parser) {
      ColumnConditionModifier goi = new ColumnConditionModifier(O);
      try {
        goi.Modify(parser);
      } catch (System.Exception ey) {
        throw new OperationException("", AL.ErrorMessage(ey));
      }
    }
  }

  internal class GraphQuerySlicer : QuerySlicerBase {
    /// <summary>
    /// Keys are lowercased table names so they match the lowercased name that cd stores in i.
    /// </summary>
    public override void gk() {
      m.Put("events", new string[]{"calendarId"});
      m.Put("calendars", new string[] {"calendarGroupId"});
      m.Put("messages", new string[] {"parentFolderId"});

      m.Put("messageattachments", new string[] {"messageId"});
      m.Put("eventattachments", new string[] {"eventId"});
    }
  }
  internal class GraphReplyToMessageProcedure : GraphJsonProcedure {
    /// <summary>
    /// For example, with toAll true the target ends in "/replyAll" instead of "/reply". The comment
    /// is escaped into the {"comment":...} body.
    /// </summary>
    public override void gs() {
      string url = Input.GetAttribute("url");
      string Comment = Input.GetAttribute("Comment");
      bool toAll = AL.ParseBool(Input.GetAttribute("toAll"), false);
      string MessageId = Input.GetAttribute("MessageId");
      string json = "{\"comment\":\"" + EscapeJson(Comment) + "\"}";
      
      g = url + O + "messages/" + Uri.EscapeDataString(MessageId ?? "") + "/reply" + (toAll ? "All" : "");
      M = json;
    }

    private static string EscapeJson(string value) {
      System.Text.StringBuilder sb = new System.Text.StringBuilder();
      foreach (char c in value ?? "") {
        if (c == '"') {
          sb.Append("\\\"");
        } else if (c == '\\') {
          sb.Append("\\\\");
        } else if (c < 0x20) {
          sb.Append("\\u").Append(((int)c).ToString("x4"));
        } else {
          sb.Append(c);
        }
      }
      return sb.ToString();
    }
  }

  internal class GraphRespondToEventProcedure : GraphJsonProcedure {
    internal static byte[] sm;
    /// <summary>
    /// EventId is required. ResponseType must be Accept or Decline in any case, and is sent
    /// lowercased as the last path segment. SendResponse defaults to true when it is missing or
    /// cannot be parsed.
    /// </summary>
    public override void gs() {
      string url = Input.GetAttribute("url");
      string responseType = Input.GetAttribute("ResponseType");
      string eventId = Input.GetAttribute("EventId");
      bool sendResponse = AL.ParseBool(Input.GetAttribute("SendResponse"), true);
      string comment = Input.GetAttribute("Comment");

      if (AL.IsNullOrEmpty(eventId)) {
        throw GraphResources.K("500", "Column {0} is required", "EventId");
      }

      if (AL.EqualsIgnoreCase(responseType, "Accept")) {
        responseType = "accept";
      } else if (AL.EqualsIgnoreCase(responseType, "Decline")) {
        responseType = "decline";
      } else {
        throw GraphResources.K("500", "This response type is not valid: '{0}'. Allowed responses are: Accept, Decline.", responseType);
      }
      // For example, SendResponse false with comment "ok" gives {"sendResponse":false, "comment":
      // "ok" }. With no comment, the body is just {"sendResponse":false}.
      string json = "{\"sendResponse\":" + (sendResponse ? "true" : "false");
      json += AL.IsNullOrEmpty(comment) ? "}" : ", \n \"comment\": \"" + EscapeJson(comment) + "\" }";
      
      g = url + O + "events/" + Uri.EscapeDataString(eventId) + "/" + responseType;
      M = json;
    }

    private static string EscapeJson(string value) {
      System.Text.StringBuilder sb = new System.Text.StringBuilder();
      foreach (char c in value ?? "") {
        if (c == '"') {
          sb.Append("\\\"");
        } else if (c == '\\') {
          sb.Append("\\\\");
        } else if (c < 0x20) {
          sb.Append("\\u").Append(((int)c).ToString("x4"));
        } else {
          sb.Append(c);
        }
      }
      return sb.ToString();
    }
  }
}
