using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Security.Permissions;
using System.Drawing.Design;
using System.Data;
using System.Data.Common;
using System.Xml.Serialization;
using System.Data.SqlTypes;
using EvdeFen.Sql;
using ODataProvider;

namespace System.Data.CData.SharePoint {
  /// Represents a SQL statement or stored procedure to execute against a SharePoint data source.
  [System.ComponentModel.Designer("System.Data.CData.SharePoint.SharePointCommandDesigner, System.Data.CData.SharePoint.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class SharePointCommand : CommandBase, IDbCommand, IDisposable, ICloneable {

    /// <summary>
    /// Shared by the CommandText, Connection and DbConnection setters; DbConnection casts, so a
    /// connection of another type throws InvalidCastException there.
    /// </summary>
    private SharePointConnection providersharepointConnection;

    internal UpdateRowSource updatedRowSource = UpdateRowSource.None;

    private SharePointTransaction transaction = null;

    private SharePointParameterCollection parameters = new SharePointParameterCollection();

    private bool _designTimeVisible = true;

    private string _commandText = "";

    private int _commandTimeout = 60;

    private int _commandType = (int) CommandType.Text;

    /// <summary>
    /// Built lazily on first execution and reused while CommandText stays the same; rebuilt when
    /// the text changes.
    /// </summary>
    private StatementExecutor _adoStatement = null;

    /// <summary>
    /// Used by VerifyConnectionPresentAndOpen to build the statement when the connection has no
    /// open settings yet.
    /// </summary>
    private static readonly DataConnectionImpl DEFAULT_CONNECTION = new DataConnectionImpl(ConnectionProperties.ProviderFramework);

    private object SyncObject = new object();

    /// <summary>
    /// Guarded by SyncObject; set by either Begin method and cleared by either End method, so only
    /// one asynchronous call of either kind may be pending per command.
    /// </summary>
    private bool _pendingAsyncRequest = false;

    private delegate int NonQueryEventHandler(CommandBehavior behavior);

    private delegate SharePointDataReader ReaderQueryEventHandler(CommandBehavior behavior);

    private NonQueryEventHandler _nonQueryEvent;
    private ReaderQueryEventHandler _readerQueryEvent;

    /// <summary>
    /// Parsed statements cached by exact text, so texts differing only in letter case get separate
    /// parser entries.
    /// </summary>
    private StringDictionary<string, global::EvdeFen.Sql.SqlParser> _sqlParsers = new StringDictionary<string, global::EvdeFen.Sql.SqlParser>();

    /// <summary>
    /// Information about the component. Click to visit the product web page.
    /// </summary>
    [ParenthesizePropertyName(true),
    DefaultValue("CData ADO.NET Provider for SharePoint 2019 - www.provider-vendor.example"),
    Editor(typeof(AboutSharePointConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor)),
    Description("Information about the component. Click to visit the product web page.")]
    public string About {
      // The getter always returns this fixed text, and the setter ignores assignments.
      get { return "CData ADO.NET Provider for SharePoint 2019 [Build 7285]"; }
      set { }
    }

    /// <overload>
    ///  Initializes a new instance of the SharePointCommand class.
    /// </overload>
    /// <summary>
    ///  Creates a new instance of a SharePointCommand object.
    /// </summary>
    /// <remarks>
    /// </remarks>
    public SharePointCommand() : this((string) null, (SharePointConnection) null) {
    }

    /// <summary>
    /// Creates a new instance of a SharePointCommand object.
    /// </summary>
    ///
    /// <param name="commandText">The text of the query.</param>
    public SharePointCommand(string commandText) : this(commandText, (SharePointConnection) null) {
    }

    /// <summary>
    /// Creates a new instance of a SharePointCommand object.
    /// </summary>
    ///
    /// <param name="commandText">The text of the query.</param>
    /// <param name="connection">A SharePointConnection that represents the connection to a data source.</param>
    public SharePointCommand(string commandText, SharePointConnection connection) : this(commandText, connection, (SharePointTransaction) null) {
    }

    /// <summary>
    /// Creates a new object that is a copy of the current instance.
    /// </summary>
    ///
    /// <param name="cmd">A SharePointCommand object that will be cloned.</param>
    public SharePointCommand(SharePointCommand cmd) : this(cmd.CommandText, cmd.Connection) {
      // Copies each setting after the chained constructor has set text and connection; the
      // transaction is shared, not copied.
      CommandTimeout = cmd.CommandTimeout;
      CommandType = cmd.CommandType;
      DesignTimeVisible = cmd.DesignTimeVisible;
      Transaction = cmd.Transaction;
      UpdatedRowSource = cmd.UpdatedRowSource;
      // Parameters are cloned one by one so the copy's parameter values can change without
      // touching the source command.
      foreach(SharePointParameter parameter in cmd.Parameters) {
        this.Parameters.Add(parameter.Clone());
      }
    }

    /// <summary>
    /// Creates a new instance of a SharePointCommand object.
    /// </summary>
    ///
    /// <param name="commandText">The text of the query.</param>
    /// <param name="connection">A SharePointConnection that represents the connection to a data source.</param>
    /// <param name="transaction">The transaction.</param>
    public SharePointCommand(string commandText, SharePointConnection connection, SharePointTransaction transaction) {
      // Assigned in this order through the public setters; none of them validate, so null
      // connection and text are accepted here.
      Connection = connection;
      CommandText = commandText;
      Transaction = transaction;
    }

    /// <summary>
    /// Gets or sets the Transact-SQL statement, table name or stored procedure to execute at the data source. The default value is an empty string.
    /// </summary>
    ///
    /// <value>
    /// The text of the query.
    /// </value>
    public override string CommandText {
      get { return _commandText; }
      set { _commandText = value; }
    }

    /// <summary>
    /// Gets or sets the connection used by this command.
    /// </summary>
    protected override DbConnection DbConnection {
      get { return this.providersharepointConnection; }
      set { this.providersharepointConnection = (SharePointConnection) value; }
    }

    /// <summary>
    /// Gets or sets the SharePointConnection used by this instance.
    /// </summary>
    public SharePointConnection Connection {
      get { return this.providersharepointConnection; }
      set { this.providersharepointConnection = value; }
    }

    /// <summary>
    /// Gets or sets the wait time before terminating the attempt to execute a command and generating an error.
    /// </summary>
    ///
    /// <value>
    /// The time in seconds to wait for the command to execute.
    /// </value>
    public override int CommandTimeout{
      get { return _commandTimeout; }
      set { _commandTimeout = value; }
    }

    /// <summary>
    /// Indicates how the CommandText property is to be interpreted. The default value is System.Data.CommandType.Text.
    /// </summary>
    ///
    /// <value>
    /// One of the System.Data.CommandType values.
    /// </value>
    public override System.Data.CommandType CommandType {
      get { return (CommandType)_commandType; }
      set { _commandType = (int)value; }
    }

    /// <summary>
    /// Gets the DbParameterCollection.
    /// </summary>
    protected override DbParameterCollection DbParameterCollection {
      get { return this.Parameters; }
    }

    /// <summary>
    /// Gets the parameters related to the command object's CommandText field.
    /// </summary>
    ///
    /// <value>
    /// A DbParameterCollection of the parameters.
    /// </value>
    public SharePointParameterCollection Parameters {
      get { return this.parameters; }
    }

    /// <summary>
    /// Gets or sets a value indicating whether the command should be visible in a customized interface.
    /// </summary>
    ///
    /// <value>
    /// true if the control should be visible, otherwise false.
    /// </value>
    [DesignOnly(true),
    Browsable(false),
    DefaultValue(true),
    EditorBrowsable(EditorBrowsableState.Never)]
    public override bool DesignTimeVisible {
      get { return _designTimeVisible; }
      set { _designTimeVisible = value; }
    }

    /// <summary>
    /// Gets or sets the DbTransaction within which the command executes.
    /// </summary>
    protected override DbTransaction DbTransaction {
      get { return this.Transaction; }
      set { this.Transaction = (SharePointTransaction) value; }
    }

    /// <summary>
    /// Gets or sets the DataProviderTransaction within which the command executes.
    /// </summary>
    public SharePointTransaction Transaction {
      get { return transaction; }
      set { transaction = value; }
    }

    /// <summary>
    /// Gets or sets how command results are applied to the DataRow when used by the Update method of a data adapter.
    /// </summary>
    ///
    /// <value>
    /// One of the System.Data.UpdateRowSource values.
    /// </value>
    public override UpdateRowSource UpdatedRowSource {
      get { return updatedRowSource; }
      set { updatedRowSource = value; }
    }

    /// <summary>
    /// Cancellation is not supported; this method has no effect.
    /// </summary>
    ///
    /// <remarks>
    /// </remarks>
    public override void Cancel() {
    }

    /// <summary>
    /// Creates a new instance of a SharePointParameter object in the requested protected class type.
    /// </summary>
    ///
    /// <returns>
    /// A SharePointParameter object.
    /// </returns>
    protected override DbParameter CreateDbParameter() {
      return new SharePointParameter();
    }

    /// <summary>
    /// Creates a new instance of a SharePointParameter object.
    /// </summary>
    ///
    /// <returns>
    /// A SharePointParameter object.
    /// </returns>
    public SharePointParameter CreateParameter() {
      return new SharePointParameter();
    }

    /// <overloads>
    /// Executes a Transact-SQL statement against the connection and returns the number of rows affected.
    /// </overloads>
    ///
    /// <summary>
    /// Executes a statement against the connection and returns the number of rows affected.
    /// </summary>
    ///
    /// <returns>
    /// The number of rows affected.
    /// </returns>
    public override int ExecuteNonQuery() {
      return ExecuteNonQuery(CommandBehavior.Default);
    }

    /// <summary>
    /// Executes the query, and returns the first column of the first row in the top result set returned by the query.
    /// </summary>
    ///
    /// <returns>
    /// The first column of the first row in the top result set.
    /// </returns>
    ///
    /// <remarks>
    /// Only the first column of the first row is returned by this method. All other values, columns, and rows are ignored.
    /// </remarks>
    public override object ExecuteScalar() {
      Object rslt;
      // Checked before ExecuteReader so a missing connection fails here rather than inside the
      // reader path.
      VerifyConnectionPresentAndOpen();
      // Returns null both when there are no rows and when the first value is null; the reader is
      // closed in either case.
      using (DbDataReader reader = ExecuteReader()) {
        if (reader.Read()) {
          rslt = reader.GetValue(0);
        } else {
          rslt = null;
        }
      }

      return rslt;
    }

    #region Async APIs
    /// <overloads>
    /// Returns a Task object.
    /// </overloads>
    /// <summary>
    /// Initiates an asynchronous version of the SharePointCommand.ExecuteNonQuery() member.
    /// </summary>
    ///
    /// <returns>
    /// The Task object containing the value.
    /// </returns>
    public IAsyncResult BeginExecuteNonQuery() {
      return BeginExecuteNonQuery(CommandBehavior.Default, null, null);
    }

    /// <summary>
    /// Initiates an asynchronous version of the SharePointCommand.ExecuteNonQuery() member.
    /// </summary>
    ///
    /// <param name="callback">The delegate that is called when {mem:UseResults} method is invoked.</param>
    /// <param name="state">The user-provided state object that is passed to the callback delegate.</param>
    ///
    /// <returns>
    /// The Task object containing the value.
    /// </returns>
    public IAsyncResult BeginExecuteNonQuery(AsyncCallback callback, object state) {
      return BeginExecuteNonQuery(CommandBehavior.Default, callback, state);
    }

    /// <summary>
    /// Finishes asynchronous execution of a Transact-SQL statement against the connection and returns the number of rows affected.
    /// </summary>
    ///
    /// <param name="asyncResult">The value returned by a call to BeginExecuteNonQuery or BeginExecuteNonQuery.</param>
    ///
    /// <returns>
    /// The number of rows affected.
    /// </returns>
    public int EndExecuteNonQuery(IAsyncResult asyncResult) {
      int rslt;

      // The pending flag is cleared before EndInvoke, so a new Begin call is allowed even if this
      // one rethrows.
      lock (SyncObject)
      {
          _pendingAsyncRequest = false;
      }

      // _nonQueryEvent holds the delegate stored by the last BeginExecuteNonQuery; EndInvoke waits
      // for it and rethrows its exception.
      rslt = _nonQueryEvent.EndInvoke(asyncResult);
      return rslt;
    }

    #endregion
    protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) {
      return ExecuteDataReader(behavior);
    }

    #region Execute Methods
    private SharePointDataReader ExecuteDataReader(CommandBehavior behavior) {
      SharePointDataReader rslt;

      VerifyConnectionPresentAndOpen();
      try {
        rslt = null;
        // Only when CloseConnection is requested does closing the reader also dispose the
        // statement and close the connection.
        EventHandler connectionCloser = ((behavior & CommandBehavior.CloseConnection) != 0)?(new EventHandler(OnDataReaderClosed)):(null);

        // Must be set before Execute so the statement runs with the requested behavior.
        this._adoStatement.SetCommandBehavior(ColumnProvider.ConvertBehavior(behavior));
        String resultAlias;
        // The alias getter is called twice; when it returns null the default alias is used.
        if (_adoStatement.GetOutputColumnAlias() == null) {
          resultAlias = TypeMapper.DefaultAlias;
        } else {
          resultAlias = _adoStatement.GetOutputColumnAlias().GetAlias();
        }
        // Parameters are rebuilt from the Parameters collection on each execution, so values
        // changed since the last run are sent.
        rslt = new SharePointDataReader(_adoStatement.Execute(DeriveParameters()), resultAlias, ColumnProvider.ConvertBehavior(behavior));
        // Output parameter values are copied back only when the reader raises this event.
        rslt.AddOutputResultFetched(new EventHandler(OnSPOutputResultFetched));
        // Adding a null handler does nothing, so without CloseConnection the connection stays open
        // after the reader closes.
        rslt.Closed += connectionCloser;
        rslt.AddCapabilityListener(Connection.GetConnectionSettings().GetDataTypeExtension());
        rslt.Open();
      }
      catch(Exception e) {
        // Every failure, including one from the connection check's callees below, comes out
        // wrapped with code 500 and the inner exception kept.
        throw ExceptionFactory.BuildException(500, ErrorFactory2.Format("Could not execute the specified command: {0}", new object[] { e.Message }), e);
      }

      return rslt;
    }

    // ExecuteNonQuery (SELECT, table name, or stored procedure), return affected rows
    private int ExecuteNonQuery(CommandBehavior behavior) {
      int rslt;

      // Runs outside the try block, so its exceptions are not wrapped with the execution message.
      VerifyConnectionPresentAndOpen();
      try {
        this._adoStatement.SetCommandBehavior(ColumnProvider.ConvertBehavior(behavior));
        IResultSet results = _adoStatement.Execute(DeriveParameters());
        // A null result set counts as zero rows affected.
        if (results != null) {
            rslt = results.GetRowsAffected();
        } else {
          rslt = 0;
        }

      } catch(Exception e) {
        throw ExceptionFactory.BuildException(500, ErrorFactory2.Format("Could not execute the specified command: {0}", new object[] { e.Message }), e);
      } finally {
          // The statement is disposed after each run unless it has a cancel token; the next run
          // then reuses or rebuilds it in VerifyConnectionPresentAndOpen.
          if (_adoStatement.GetCancelToken() == null)
          {
              _adoStatement.Dispose();
          }
      }

      return rslt;
    }

    private IAsyncResult BeginExecuteNonQuery(CommandBehavior behavior, AsyncCallback callback, object state) {
      IAsyncResult rslt;

      // The check and set happen under one lock so two callers cannot both start an asynchronous
      // run.
      lock (SyncObject)
      {
          if (_pendingAsyncRequest) throw ExceptionFactory.CreateExceptionWithText(500, ErrorFactory2.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.", new object[] { "" }));
          _pendingAsyncRequest = true;
      }
      // The delegate field is replaced on each call; EndExecuteNonQuery relies on it still
      // pointing to this invocation.
      _nonQueryEvent = ExecuteNonQuery;
      rslt = _nonQueryEvent.BeginInvoke(behavior, callback, state);

      return rslt;
    }

    /// <summary>
    /// Executes a SELECT statement against the DbDataReader and builds a cursor in the memory of the database server for returning a single result set.
    /// </summary>
    ///
    /// <returns>
    /// An instance of SharePointDataReader that can be used to retrieve the returned rows.
    /// </returns>
    public SharePointDataReader ExecuteReader() {
      SharePointDataReader rslt;

      // A reader left open by this command is closed first, so each command has at most one open
      // reader.
      if (providerdataReader != null && !providerdataReader.IsClosed) {
        providerdataReader.Close();
      }

      // base.ExecuteReader goes through ExecuteDbDataReader, and the cast holds because that path
      // always creates a SharePointDataReader.
      this.providerdataReader = base.ExecuteReader();
      rslt = (SharePointDataReader) this.providerdataReader;
      return rslt;
    }

    /// <summary>
    /// Executes a SELECT statement against the DbDataReader with the specified SharePointCommandBehavior value, and builds a cursor in the memory of the database server for returning a single result set.
    /// </summary>
    ///
    /// <param name="behavior">Describes the results of the query and its effect on the database.</param>
    ///
    /// <returns>
    /// An instance of SharePointDataReader that can be used to retrieve the returned rows.
    /// </returns>
    public SharePointDataReader ExecuteReader(CommandBehavior behavior) {
      SharePointDataReader rslt;

      if (providerdataReader != null && !providerdataReader.IsClosed) {
        providerdataReader.Close();
      }

      this.providerdataReader = base.ExecuteReader(behavior);
      rslt = (SharePointDataReader) this.providerdataReader;
      return rslt;
    }

    /// <overloads>
    /// Initiates the asynchronous execution of a SELECT statement against the DbDataReader and builds a cursor in the memory of the database server for returning a single result set.
    /// </overloads>
    ///
    /// <param name="behavior">Describes the results of the query and its effect on the database.</param>
    ///
    /// <returns>
    /// Zero or more objects that can be used to monitor and manage the asynchronous operation.
    /// </returns>
    public IAsyncResult BeginExecuteReader(CommandBehavior behavior) {
      return BeginExecuteReader(null, null, behavior);
    }

    /// <summary>
    /// Initiates the asynchronous execution of a SELECT statement against the DbDataReader and builds a cursor in the memory of the database server for returning a single result set.
    /// </summary>
    ///
    /// <returns>
    /// Zero or more objects that can be used to monitor and manage the asynchronous operation.
    /// </returns>
    public IAsyncResult BeginExecuteReader() {
      return BeginExecuteReader(null, null, CommandBehavior.Default);
    }

    /// <summary>
    /// Initiates the asynchronous execution of a SELECT statement against the DbDataReader and builds a cursor in the memory of the database server for returning a single result set.
    /// </summary>
    ///
    /// <param name="callback">The delegate that is called when {mem:UseResults} method is invoked.</param>
    /// <param name="state">The user-provided state object that is passed to the callback delegate.</param>
    ///
    /// <returns>
    /// Zero or more objects that can be used to monitor and manage the asynchronous operation.
    /// </returns>
    public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state) {
      return BeginExecuteReader(callback, state, CommandBehavior.Default);
    }

    /// <summary>
    /// Initiates the asynchronous execution of a SELECT statement against the DbDataReader with the specified value of CommandBehavior and builds a cursor in the memory of the database server for returning a single result set.
    /// </summary>
    ///
    /// <param name="callback">The delegate that is called when {mem:UseResults} method is invoked.</param>
    /// <param name="state">The user-provided state object that is passed to the callback delegate.</param>
    /// <param name="behavior">Describes the results of the query and its effect on the database.</param>
    ///
    /// <returns>
    /// Zero or more objects that can be used to monitor and manage the asynchronous operation.
    /// </returns>
    public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state, CommandBehavior behavior) {
      IAsyncResult rslt;

      lock (SyncObject)
      {
          if (_pendingAsyncRequest) throw ExceptionFactory.CreateExceptionWithText(500, ErrorFactory2.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.", new object[] { "" }));
          _pendingAsyncRequest = true;
      }
      // Binds the ExecuteReader(CommandBehavior) overload that matches the delegate signature.
      _readerQueryEvent = ExecuteReader;
      rslt = _readerQueryEvent.BeginInvoke(behavior, callback, state);

      return rslt;
    }

    /// <summary>
    /// Finishes asynchronous execution of a SELECT statement against the DbDataReader which returns a single cursor built in the memory of the database server.
    /// </summary>
    ///
    /// <param name="asyncResult">The value returned by a call to BeginExecuteReader or BeginExecuteReader.</param>
    ///
    /// <returns>
    /// A SharePointDataReader.
    /// </returns>
    public SharePointDataReader EndExecuteReader(IAsyncResult asyncResult) {
      SharePointDataReader rslt;

      lock (SyncObject)
      {
          _pendingAsyncRequest = false;
      }

      // EndInvoke rethrows any exception from the background ExecuteReader call.
      rslt = _readerQueryEvent.EndInvoke(asyncResult);
      return rslt;
    }
    #endregion

    /// <summary>
    /// Creates a prepared or compiled version of the command on the data source.
    /// </summary>
    ///
    /// <remarks>
    /// </remarks>
    public override void Prepare() {

      // only call prepare with an open connection that is setup correctly
      if (Connection == null || Connection.State != ConnectionState.Open) {
        // Without an open connection the call returns without doing anything, and no exception is
        // thrown.
        return;
      }

      // only build the ADOStatement if none exists, or the text has changed
      // since the last Execute*
      if (_adoStatement == null) {
        _adoStatement = providersharepointConnection.BuildStatement(_commandType, _commandText);
      } else if (_adoStatement.GetQuery().GetOriginal() != _commandText) {
        _adoStatement.Dispose();
        _adoStatement = providersharepointConnection.BuildStatement(_commandType, _commandText);
      }

      _adoStatement.Prepare();
    }


    public void BuildParameters() {
    }

    /// <summary>
    /// Retrieves a list of warnings returned by the underlying data provider.
    /// </summary>
    ///
    /// <returns>
    /// A list of SQLWarnings returned by the underlying data provider.
    /// </returns>
    public List<SQLWarning> GetWarnings() {
      List<SQLWarning> warnings = new List<SQLWarning>();

      // Throws NullReferenceException when Connection is null; no connection check is done here.
      SharePointConnection2 settings = this.Connection.GetConnectionSettings();
      if (settings != null) {
        IDataAccess dataAccess = settings.GetDataAccess();
        // Walks the data-access chain through GetNext and gathers warnings from every link that
        // supports them, in chain order.
        while (dataAccess != null) {
          if (dataAccess is IWarningsSupport) {
            // The cast assumes GetWarnings returns a List; another collection type would throw
            // InvalidCastException here.
            List<SQLWarning> dataAccessWarnings = (List<SQLWarning>)((IWarningsSupport)dataAccess).GetWarnings();
            if (dataAccessWarnings != null) {
              warnings.AddRange(dataAccessWarnings);
            }
          }
          dataAccess = dataAccess.GetNext();
        }
      }

      return warnings;
    }

    /// <summary>
    /// Clears the warnings collection.
    /// </summary>
    public void ClearWarnings() {
      SharePointConnection2 settings = this.Connection.GetConnectionSettings();
      if (settings != null) {
        IDataAccess dataAccess = settings.GetDataAccess();
        while (dataAccess != null) {
          if (dataAccess is IWarningsSupport) {
            ((IWarningsSupport)dataAccess).ClearWarnings();
          }
          dataAccess = dataAccess.GetNext();
        }
      }
    }


    #region GetSqlParser
    internal override global::EvdeFen.Sql.SqlParser GetSqlParser(String commandText) {
      // The exact text is the cache key, so letter case is kept.
      String sql = commandText;
      if (!_sqlParsers.ContainsKey(sql)) {
        _sqlParsers.Add(sql, global::EvdeFen.Sql.SqlParser.Parse(commandText));
      }
      return _sqlParsers.Get(sql);
    }
    #endregion
    #region FillDeriveParameters
    internal void FillDeriveParameters() {
      var sql = CommandText;

      if (string.IsNullOrEmpty(sql)) {
        throw ExceptionFactory.CreateExceptionWithText(500, ErrorFactory2.Format("{0} property has not been initialized", new object[] { "CommandText" }));
      }

      try {
        // Existing parameters are cleared before the lookup, so a failed lookup leaves the
        // collection empty.
        parameters.Clear();
        // CommandText is passed as the procedure name restriction for the ProcedureParameters
        // schema.
        DataTable schema = this.Connection.GetSchema(SchemaCollections.ProcedureParameters, new String[] { sql });
        foreach (DataRow row in schema.Rows) {
          var name = row["PARAMETER_NAME"] as string;
          var type = ColumnProvider.ToDbType(row["DATA_TYPE"] as Type);
          var parameter = new SharePointParameter(name, type);
          var mode = row["PARAMETER_MODE"] as string;
          var direction = ParameterDirection.Input;
          // A null or unrecognized mode defaults to Input; the comparison ignores case, so "out"
          // and "OUT" both mean Output.
          if (mode != null) {
            var comparison = StringComparison.InvariantCultureIgnoreCase;
            if (mode.Equals("OUT", comparison)) {
              direction = ParameterDirection.Output;
            }
            else if (mode.Equals("INOUT", comparison)) {
              direction = ParameterDirection.InputOutput;
            }
          }
          parameter.Direction = direction;
          parameters.Add(parameter);
        }
      } catch (Exception e) {
        throw ExceptionFactory.WrapException(e);
      }
    }
    #endregion

    #region DeriveParameters
    internal override QueryParameterCollection DeriveParameters() {
      QueryParameterCollection qp = new QueryParameterCollection();

      foreach (SharePointParameter item in Parameters) {
        // Maps directions to 0 for Input, 2 for InputOutput and 1 for everything else, ReturnValue
        // included.
        int direction = 1;
        switch (item.Direction) {
          case ParameterDirection.Input:
            direction = 0;
            break;
          case ParameterDirection.InputOutput:
            direction = 2;
            break;
          case ParameterDirection.Output:
            direction = 1;
            break;
          default:
            direction = 1;
            break;
        }

        var value = item.Value;
        if (item.Value is DateTime) {
          var dt = (DateTime) item.Value;

          // With UseConnectionTimezone set, non-UTC values become UTC; without it, UTC values
          // become local time. Unspecified kinds are treated as local by ToUniversalTime.
          if (Connection != null) {
            var convertToUtc = Connection.GetConnectionSettings().settings.ConvertDateTimeToGmt;
            if (convertToUtc && dt.Kind != DateTimeKind.Utc) {
              dt = dt.ToUniversalTime();
            }
            else if (!convertToUtc && dt.Kind == DateTimeKind.Utc) {
              dt = dt.ToLocalTime();
            }
          }

          value = new DateTimeParser(dt);
        }
        else if (item.Value is TimeSpan) {
          var ts = (TimeSpan) item.Value;
          // A TimeSpan is sent as its tick count, so 1 second becomes 10,000,000.
          value = new DateTimeParser(ts.Ticks);
        }
        else if (item.Value == DBNull.Value) {
          value = null;
        }

        // Null and DBNull values keep the type code 13; otherwise an Object DbType is inferred
        // from the value's runtime type.
        int type = 13;
        if (value != null) {
          type = (int) (item.DbType == DbType.Object?ColumnProvider.ToDbType(value.GetType()):item.DbType);
        }

        var queryParameter = new QueryParameter(item.GetParameterName(), type, direction, value);
        // The preferred date formats are read from configuration for every parameter, with an
        // empty list as the default.
        queryParameter.SetPreferredDateFormats(ConfigAccess.Instance.GetConfigAsStringArray(DbOptions.PreferredDateFormats, new string[0]));
        qp.Add(queryParameter);
      }

      return qp;
    }
    #endregion

    object ICloneable.Clone() {
      return new SharePointCommand(this);
    }


    #region VerifyConnectionPresentAndOpen
    private void VerifyConnectionPresentAndOpen() {
      if (Connection == null) {
        // A missing connection always fails before any statement is built.
        throw ExceptionFactory.CreateException(240);
      }
      
      SharePointConnection2 connectionSettings = Connection.GetConnectionSettings();
      ExecutionTypes executionType;
      
      // When the connection has no open settings, the statement is built against the default
      // connection until the real one is opened below.
      if (connectionSettings == null || !connectionSettings.IsOpen()) {
      executionType = DEFAULT_CONNECTION.CreateProviderInfo();
      connectionSettings = DEFAULT_CONNECTION;  
      }
      else {
      executionType = Connection.GetExecutionType();
      }
      
      if (_adoStatement == null) {
        _adoStatement = executionType.GetStatement(connectionSettings, _commandType, _commandText);
      } else if (_adoStatement.GetQuery().GetOriginal() != _commandText) {
        _adoStatement.Dispose();
        _adoStatement = executionType.GetStatement(connectionSettings, _commandType, _commandText);
      } else if ((object) _adoStatement.GetSource() != (object) connectionSettings) {
        _adoStatement.SetSource(connectionSettings);
      }
      
      int connectionState = _adoStatement.GetExecutionState();
      
      if (!connectionSettings.IsOpen()) {
        // Bit 2 of the execution state asks for a full Open; otherwise only Initialize is called.
        if ((connectionState & 2) > 0) {
          Connection.Open();
        } else {
          Connection.Initialize();
        }
        // After opening, the statement is moved from the default settings to the connection's own
        // settings and its query, type and schema are set again.
        _adoStatement.SetSource(Connection.GetConnectionSettings());
        _adoStatement.SetParsedSQL(_adoStatement.GetQuery());
        _adoStatement.SetType(_adoStatement.GetCommandType());
        _adoStatement.BuildBrowsableSchema();
      }
      
      // Bit 4 of the execution state requires the runtime key to be validated before execution.
      if ((connectionState & 4) > 0) {
        Connection.ValidateRuntimeKey();
      }
    }
    #endregion
    #region OnDataReaderClosed
    private void OnDataReaderClosed(object sender, EventArgs e) {
      if(_adoStatement != null){
        _adoStatement.Dispose();
      }

      if (Connection != null) {
        Connection.Close();
      }
    }
    #endregion
    #region OnOutputResultFetched
    private void OnSPOutputResultFetched(object sender, EventArgs e) {
      // The sender is assumed to be an ISPResultSet; any other sender throws InvalidCastException.
      ISPResultSet rs = (ISPResultSet) sender;
      if (parameters != null) {
        foreach (SharePointParameter parameter in parameters) {
          // Only non-input parameters receive values; a failed lookup leaves that parameter's
          // value unchanged.
          if (parameter.Direction == ParameterDirection.Output || parameter.Direction == ParameterDirection.InputOutput || parameter.Direction == ParameterDirection.ReturnValue) {
            try {
              parameter.Value = rs.GetOutputValue(parameter.GetParameterName(), -99);
            } catch (Exception) {
            }
          }
        }
      }
    }
    #endregion

  } // SharePointCommand
} // System.Data.CData.SharePoint
