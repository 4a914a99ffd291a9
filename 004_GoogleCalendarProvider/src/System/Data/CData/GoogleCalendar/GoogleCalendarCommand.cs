/*
 * Implements an ADO.NET command for the Google Calendar provider: it keeps command text, type,
 * timeout, transaction and parameters, and runs them through a provider Statement held in
 * _adoStatement. Every execution path first calls VerifyConnectionPresentAndOpen, which creates or
 * rebuilds that statement when the text changed and initializes or opens the connection as the
 * statement's type hints require. DeriveParameters then turns the public parameters into a
 * QueryParameterCollection for Statement.Execute. Readers come from the base ExecuteReader through
 * ExecuteDbDataReader, and they report back through OnSPOutputResultFetched and
 * OnDataReaderClosed. The asynchronous Begin methods share one _pendingAsyncRequest flag guarded
 * by SyncObject.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using EvdeFen.Sql;
using System.Data;
using System.Data.Common;
using System.Drawing.Design;
using System.Globalization;
using System.IO;
using System.Security;
using GoogleCalendarProvider;
using Statement = GoogleCalendarProvider.Statement;

namespace System.Data.CData.GoogleCalendar {
  /// <summary>
  ///   A class that facilitates executing SQL commands in a GoogleCalendar data source.
  /// </summary>
  [Designer("System.Data.CData.GoogleCalendar.GoogleCalendarCommandDesigner, System.Data.CData.GoogleCalendar.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class GoogleCalendarCommand : CommandBase, IDbCommand, ICloneable {
    /// <summary>
    /// Backing field shared by Connection and DbConnection; it stays null until one of them or a
    /// constructor sets it.
    /// </summary>
    private GoogleCalendarConnection providergooglecalendarConnection;
    /// <summary>
    /// Shared by all commands; VerifyConnectionPresentAndOpen falls back to it when the command's
    /// connection has no initialized internal connection, so a statement can still be created
    /// before the connection is ready.
    /// </summary>
    private static readonly NativeConnectionImpl DEFAULT_CONNECTION = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);

    /// <summary>
    /// Created lazily by Prepare or VerifyConnectionPresentAndOpen and replaced whenever
    /// CommandText no longer equals the statement's original query text.
    /// </summary>
    private Statement _adoStatement;
    /// <summary>
    /// Kept so EndExecuteNonQuery calls EndInvoke on the same delegate instance that BeginInvoke
    /// started; the pending flag stops a second Begin from overwriting it mid-call.
    /// </summary>
    private NonQueryEventHandler _nonQueryEvent;
    /// <summary>
    /// Same role as _nonQueryEvent, for the BeginExecuteReader/EndExecuteReader pair.
    /// </summary>
    private ReaderQueryEventHandler _readerQueryEvent;
    /// <summary>
    /// Keyed by the exact command text, so commands that differ only in letter case each keep
    /// their own parsed result.
    /// </summary>
    private KeyedRows<string, global::EvdeFen.Sql.SqlParser> _sqlParsers;

    /// <summary>
    /// The getter returns a fixed string and the setter discards its input, so the value only
    /// serves the designer's property grid.
    /// </summary>
    [Editor(typeof(AboutGoogleCalendarConnectionTypeEditor), typeof(UITypeEditor))]
    [ParenthesizePropertyName(true)]
    [DefaultValue("CData ADO.NET Provider for Google Calendar 2019 - www.provider.example")]
    [Description("Information about the component. Click to visit the product web page.")]
    public string About
    {
      get { return "CData ADO.NET Provider for Google Calendar 2019 [Build 7285]"; }
      set { }
    }

    /// <summary>
    /// Both short constructors chain to the three-argument one with null connection and
    /// transaction; since the CommandText setter stores null as is, _commandText ends up null
    /// rather than the field's empty-string default.
    /// </summary>
    public GoogleCalendarCommand() : this(null, null) {}
    public GoogleCalendarCommand(string commandText) : this(commandText, null) {}
    /// <summary>
    /// Copy constructor used by ICloneable.Clone; a null cmd throws NullReferenceException while
    /// the chained arguments are read.
    /// </summary>
    public GoogleCalendarCommand(GoogleCalendarCommand cmd)
      : this(cmd.CommandText, cmd.Connection) {
      this.CommandTimeout = cmd.CommandTimeout;
      this.CommandType    = cmd.CommandType;
      this.DesignTimeVisible = cmd.DesignTimeVisible;
      this.Transaction = cmd.Transaction;
      this.UpdatedRowSource = cmd.UpdatedRowSource;
      // The new command's parameter collection starts empty from its field initializer, so each
      // source parameter is added once through its own Clone.
      foreach (GoogleCalendarParameter parameter in cmd.Parameters)
      {
        this.Parameters.Add(parameter.Clone());
      }
    }

    public GoogleCalendarCommand(string commandText, GoogleCalendarConnection connection) : this(commandText, connection, null) {}

    internal UpdateRowSource updatedRowSource = UpdateRowSource.None;
    private GoogleCalendarTransaction transaction = null;
    private GoogleCalendarParameterCollection parameters = new GoogleCalendarParameterCollection();
    private bool _designTimeVisible = true;
    private string _commandText = "";
    private int _commandTimeout = 60;
    /// <summary>
    /// Stored as an int because the statement factories take the command type as an int; the
    /// CommandType property casts in both directions.
    /// </summary>
    private int _commandType = (int)CommandType.Text;

    /// <summary>
    /// Locks only the _pendingAsyncRequest flag; the delegate fields are assigned outside the lock.
    /// </summary>
    private Object SyncObject = new Object();
    private bool _pendingAsyncRequest = false;

    /// <summary>
    ///   Initializes a new instance of the <see cref="GoogleCalendarCommand"/> class.
    /// </summary>
    public GoogleCalendarCommand(string commandText, GoogleCalendarConnection connection, GoogleCalendarTransaction transaction)
    {
      // Each command gets its own parser cache, so parsed text is never shared between command
      // instances.
      _sqlParsers = new KeyedRows<string, global::EvdeFen.Sql.SqlParser>();

      Connection = connection;
      CommandText = commandText;
      Transaction = transaction;
    }

    /// <summary>
    ///   Gets or sets the SQL statement to execute against the data source.
    /// </summary>
    /// <returns>The text of the command. The default value is an empty string.</returns>
    override public String CommandText
    {
      get { return _commandText; }
      set
      {
        // No statement is rebuilt here; the next Prepare or execution notices the change by
        // comparing with the statement's original query text.
        _commandText = value;
      }
    }

    protected override DbConnection DbConnection
    {
      get { return providergooglecalendarConnection; }
      // Throws InvalidCastException when given a DbConnection of another provider type.
      set { providergooglecalendarConnection = (GoogleCalendarConnection)value; }
    }

    public GoogleCalendarConnection Connection
    {
      get { return providergooglecalendarConnection; }
      set { providergooglecalendarConnection = value; }
    }

    /// <summary>
    ///   Gets or sets the wait time before terminating the attempt to execute a command and generating an error.
    /// </summary>
    /// <returns>The time in seconds to wait for the command to execute. The default is 60 seconds.</returns>
    override public int CommandTimeout
    {
      get { return _commandTimeout; }
      set { _commandTimeout = value; }
    }

    /// <summary>
    ///   Gets or sets the type of this <see cref="GoogleCalendarCommand"/>.
    /// </summary>
    /// <returns>One of the <see cref="CommandType"/> values. The default is Text.</returns>
    override public CommandType CommandType
    {
      get { return (CommandType) _commandType; }
      set { _commandType = (int) value; }
    }

    protected override DbParameterCollection DbParameterCollection
    {
      get { return Parameters; }
    }

    /// <summary>
    ///   Gets the <see cref="GoogleCalendarParameter"/> objects used by this <see cref="GoogleCalendarCommand"/>.
    /// </summary>
    /// <returns>The parameters of the command.</returns>
    public GoogleCalendarParameterCollection Parameters { get { return parameters; } }

    /// <summary>
    ///   Gets or sets a value indicating whether the databound control that <see cref="GoogleCalendarCommand"/> is bound is visible at design time.
    /// </summary>
    /// <returns>true to make the control visible at design time; otherwise false. The default is true.</returns>
    [Browsable(false), DesignOnly(true), EditorBrowsable(EditorBrowsableState.Never), DefaultValue(true)]
    override public bool DesignTimeVisible
    {
      get { return _designTimeVisible; }
      set { _designTimeVisible = value; }
    }

    protected override DbTransaction DbTransaction
    {
      get { return Transaction; }
      // Same cast rule as DbConnection: only a GoogleCalendarTransaction or null is accepted.
      set { Transaction = (GoogleCalendarTransaction)value; }
    }

    public GoogleCalendarTransaction Transaction
    {
      get { return transaction; }
      set { transaction = value; }
    }

    /// <summary>
    ///   Gets or sets how command results are applied to the <see cref="DataRow"/> when used by the Update method of the <see cref="DbDataAdapter"/>.
    /// </summary>
    /// <returns>One of the <see cref="UpdateRowSource"/> values.</returns>
    override public UpdateRowSource UpdatedRowSource
    {
      get { return updatedRowSource; }
      set { updatedRowSource = value; }
    }


    override public void Cancel()
    {
    }

    protected override DbParameter CreateDbParameter()
    {
      return new GoogleCalendarParameter();
    }

    public GoogleCalendarParameter CreateParameter()
    {
      return new GoogleCalendarParameter();
    }

    /// <summary>
    ///   For UPDATE, INSERT, and DELETE statements, the return value is the number of rows affected by the command.
    ///   For select statements, the return value is -1.
    /// </summary>
    /// <returns>The number of rows affected.</returns>
    /// <exception cref="InvalidOperationException">connection does not exist or connection is not open.</exception>
    /// <exception cref="GoogleCalendarException">An error returned by GoogleCalendar.</exception>
    public override int ExecuteNonQuery()
    {
      // Routes through the private overload with default behavior, which also closes the statement
      // when it holds no open result.
      return ExecuteNonQuery(CommandBehavior.Default);
    }

    public override object ExecuteScalar()
    {
      // Returns the first column of the first row, or null when there is no row; other rows and
      // columns are ignored and the reader is disposed before returning.
      VerifyConnectionPresentAndOpen();
      using (var reader = ExecuteReader())
      {
        return reader.Read() ? reader.GetValue(0) : null;
      }
    }

    public IAsyncResult BeginExecuteNonQuery()
    {
      return BeginExecuteNonQuery(CommandBehavior.Default, null, null);
    }

      public IAsyncResult BeginExecuteNonQuery(AsyncCallback callback, object state)
      {
          return BeginExecuteNonQuery(CommandBehavior.Default, callback, state);
      }


      public int EndExecuteNonQuery(IAsyncResult asyncResult)
      {
          int result;
          lock (SyncObject)
          {
              _pendingAsyncRequest = false;
          }
          // Blocks until the background ExecuteNonQuery finishes; any exception it raised is
          // rethrown here by EndInvoke.
          result = _nonQueryEvent.EndInvoke(asyncResult);
          return result;
      }

    protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
    {
      // Reached from DbCommand.ExecuteReader, so both public ExecuteReader overloads end up in
      // ExecuteDataReader.
      return ExecuteDataReader(behavior);
    }

    private GoogleCalendarDataReader ExecuteDataReader(CommandBehavior behavior)
    {
      VerifyConnectionPresentAndOpen();

      GoogleCalendarDataReader reader = null;

      try
      {
        // bind the create delegate to the reader's closed event
        // for additional cleaning after the reader is closed
        EventHandler handler = (behavior & CommandBehavior.CloseConnection) != 0 ? OnDataReaderClosed : (EventHandler)null;

        // Behavior flags are converted to the provider's integer form before execution, so
        // SchemaOnly or KeyInfo requests reach the statement.
        _adoStatement.SetBehavior(QueryHelper.CommandBehaviorToInt(behavior));

        // The alias of the statement's table becomes the reader's schema name; a statement without
        // a table yields the empty constant.
        var schemaName = (_adoStatement.GetTable() == null ? StringConstants.Empty : _adoStatement.GetTable().GetAlias());

        // create a statement context (as required)
        reader = new GoogleCalendarDataReader(
          _adoStatement.Execute(DeriveParameters()),
          schemaName,
          QueryHelper.CommandBehaviorToInt(behavior));

        // Lets the reader push output and return values back into Parameters once stored-procedure
        // results are fetched.
        reader.AddStoredProcedureMonitor(OnSPOutputResultFetched);
        // Subscribing a null handler adds nothing, so only CommandBehavior.CloseConnection makes
        // closing the reader close the statement and connection.
        reader.Closed += handler;
        reader.ConnectionOpen(Connection.GetInternalConnection().GetContext());
        reader.Execute();

        return reader;
      }
      catch(Exception ex)
      {
        // Any failure, including one while setting up the reader, is rewrapped as error 500 with
        // the original exception kept as the inner one.
        throw ExceptionMapper.Create(500, MessageFormatter.Format("Could not execute the specified command: {0}", ex.Message), ex);
      }
    }

    private int ExecuteNonQuery(CommandBehavior behavior)
    {
      VerifyConnectionPresentAndOpen();

      try
      {
        _adoStatement.SetBehavior(QueryHelper.CommandBehaviorToInt(behavior));

        var results = _adoStatement.Execute(DeriveParameters());
        // A null result set counts as zero rows affected.
        return results != null ? results.GetRowsAffected() : 0;
      }
      catch (Exception ex)
      {
        throw ExceptionMapper.Create(500, MessageFormatter.Format("Could not execute the specified command: {0}", ex.Message), ex);
      }
      finally
      {
        // Runs on success and failure alike; the statement is closed only when it has no open
        // result, so a statement still holding one stays usable.
        if(_adoStatement.GetOpenResult() == null)
          _adoStatement.Close();
      }
    }

    private IAsyncResult BeginExecuteNonQuery(CommandBehavior behavior, AsyncCallback callback, object state)
    {
      IAsyncResult result;
      lock (SyncObject)
      {
        // Test and set happen under one lock, so two concurrent Begin calls cannot both pass; the
        // second gets error 500.
        if (_pendingAsyncRequest)
        {
            throw ExceptionMapper.Create(500, MessageFormatter.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.", ""));
        }
        _pendingAsyncRequest = true;
      }

      // The delegate's BeginInvoke runs the private ExecuteNonQuery on a thread-pool thread with
      // the chosen behavior.
      _nonQueryEvent = new NonQueryEventHandler(ExecuteNonQuery);
      result = _nonQueryEvent.BeginInvoke(behavior, callback, state);
      return result;
    }

    private delegate int NonQueryEventHandler(CommandBehavior behavior);

    public new GoogleCalendarDataReader ExecuteReader()
    {
      // Only one reader per command: an open previous reader is closed before a new one is
      // created.
      if (CurrentReader != null && !CurrentReader.IsClosed)
        CurrentReader.Close();

      // CurrentReader comes from CommandBase; storing the new reader there lets the next call
      // close it.
      CurrentReader = base.ExecuteReader();
      return (GoogleCalendarDataReader)CurrentReader;
    }

    new public GoogleCalendarDataReader ExecuteReader(CommandBehavior behavior)
    {
      if (CurrentReader != null && !CurrentReader.IsClosed)
        CurrentReader.Close();

      CurrentReader = base.ExecuteReader(behavior);
      return (GoogleCalendarDataReader)CurrentReader;
    }

    public IAsyncResult BeginExecuteReader(CommandBehavior behavior)
    {
      return BeginExecuteReader(null, null, behavior);
    }

    public IAsyncResult BeginExecuteReader()
    {
      return BeginExecuteReader(null, null, CommandBehavior.Default);
    }

    public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state)
    {
      return BeginExecuteReader(callback, state, CommandBehavior.Default);
    }

    public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state, CommandBehavior behavior)
    {
      IAsyncResult result;
      lock (SyncObject)
      {
        if (_pendingAsyncRequest)
        {
            throw ExceptionMapper.Create(500, MessageFormatter.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.", ""));
        }
        _pendingAsyncRequest = true;
      }

      // Binds to the public overload, so asynchronous readers also close the previous reader and
      // set CurrentReader.
      _readerQueryEvent = new ReaderQueryEventHandler(ExecuteReader);
      result = _readerQueryEvent.BeginInvoke(behavior, callback, state);
      return result;
    }

    public GoogleCalendarDataReader EndExecuteReader(IAsyncResult asyncResult)
    {
      GoogleCalendarDataReader result;
      lock (SyncObject)
      {
        _pendingAsyncRequest = false;
      }
      // Blocks until the background ExecuteReader returns the reader, rethrowing any exception it
      // raised.
      result = _readerQueryEvent.EndInvoke(asyncResult);
      return result;
    }

    private delegate GoogleCalendarDataReader ReaderQueryEventHandler(CommandBehavior behavior);

    /// <summary>
    ///   Creates a prepared version of the command on an instance of GoogleCalendar.
    /// </summary>
    /// <exception cref="InvalidOperationException">connection does not exist or connection is not open.</exception>
    override public void Prepare()
    {
      // Without a connection, or when it is not open, Prepare returns without doing anything; the
      // statement is then created on the next execution.
      if (Connection == null || Connection.State != ConnectionState.Open)
      {
        return;
      }

      if (this._adoStatement == null)
      {
        _adoStatement = providergooglecalendarConnection.CreateStatement(_commandType, _commandText);
      }
      else if (_adoStatement.GetQuery().GetOriginal() != _commandText)
      {
        _adoStatement.Close();
        _adoStatement = providergooglecalendarConnection.CreateStatement(_commandType, _commandText);
      }

      this._adoStatement.Prepare();
    }

    /// <summary>
    ///   Re-builds the current statement's list of parameters, if neccessary.
    /// </summary>
    public void BuildParameters()
    {
      // Always do nothing :)
    }

    /// <summary>
    /// Gets a list of informational messages that were sent in the last executed command.
    /// </summary>
    /// <returns>A list of SQLWarning objects</returns>
    public List<SQLWarning> GetWarnings()
    {
      // Walks the chain of data-access objects through GetNext and gathers warnings from each one
      // implementing IWarningsSupport; Connection must be set, and a missing internal connection
      // yields an empty list.
      var warnings = new List<SQLWarning>();

      NativeConnection2 connectionInternal = Connection.GetInternalConnection();
      if (connectionInternal != null)
      {
        global::EvdeFen.Sql.IDataAccess dataAccess = connectionInternal.GetDataAccess();
        while (dataAccess != null)
        {
          if (dataAccess is global::EvdeFen.Sql.IWarningsSupport)
          {
            var messages = ((global::EvdeFen.Sql.IWarningsSupport)dataAccess).GetWarnings();
            if (messages != null) warnings.AddRange(messages);
          }

          dataAccess = dataAccess.GetNext();
        }
      }

      return warnings;
    }

    /// <summary>
    /// Clears out the list of informational messages sent in the last executed command.
    /// </summary>
    public void ClearWarnings()
    {
      // Uses the same GetNext chain as GetWarnings, clearing each link that supports warnings.
      NativeConnection2 connectionInternal = Connection.GetInternalConnection();
      if (connectionInternal != null)
      {
        global::EvdeFen.Sql.IDataAccess dataAccess = connectionInternal.GetDataAccess();
        while (dataAccess != null)
        {
          if (dataAccess is global::EvdeFen.Sql.IWarningsSupport)
          {
            ((global::EvdeFen.Sql.IWarningsSupport)dataAccess).ClearWarnings();
          }
          dataAccess = dataAccess.GetNext();
        }
      }
    }

    internal override global::EvdeFen.Sql.SqlParser GetSqlParser(string commandText)
    {
      // The cache is keyed by the exact text. For example, "SELECT 1" and "select 1" return
      // separate parsers.
      string key = commandText;

      // Check then parse: when Parse throws, nothing is stored, so the next call tries again.
      if (_sqlParsers.ContainsKey(key))
      {
        return _sqlParsers.Get(key);
      }

      _sqlParsers.Put(key, global::EvdeFen.Sql.SqlParser.Parse(commandText));
      return _sqlParsers.Get(key);
    }

    internal void FillDeriveParameters()
    {
      // Called by GoogleCalendarCommandBuilder.DeriveParameters; the command text is used as the
      // procedure name in the schema restriction.
      String text = CommandText;

      if (String.IsNullOrEmpty(text))
      {
        throw ExceptionMapper.Create(500, MessageFormatter.Format("{0} property has not been initialized", "CommandText"));
      }

      try
      {
        // Clears the collection before the schema query, so a failure leaves the command with no
        // parameters.
        this.parameters.Clear();
        DataTable table = Connection.GetSchema(SchemaCollectionNames.ProcedureParameters, new String[] { text });
        foreach (DataRow row in table.Rows)
        {
          string name = row["PARAMETER_NAME"] as String;
          DbType dbType = QueryHelper.ToDbType(row["DATA_TYPE"] as Type);
          GoogleCalendarParameter param = new GoogleCalendarParameter(name, dbType);

          // Mapping, ignoring case: OUT gives Output, INOUT gives InputOutput, and anything else,
          // including IN or a null mode, stays Input.
          string mode = row["PARAMETER_MODE"] as String;
          ParameterDirection direction = ParameterDirection.Input;
          if (mode != null)
          {
            StringComparison comparison = StringComparison.InvariantCultureIgnoreCase;
            if (mode.Equals("OUT", comparison))
            {
              direction = ParameterDirection.Output;
            }
            else if (mode.Equals("INOUT", comparison))
            {
              direction = ParameterDirection.InputOutput;
            }
          }
          param.Direction = direction;

          this.parameters.Add(param);
        }
      }
      catch (Exception ex)
      {
        // Any failure is rewrapped by ExceptionMapper.Wrap, including the schema call and type
        // conversions.
        throw ExceptionMapper.Wrap(ex);
      }
    }

    internal override QueryParameterCollection DeriveParameters()
    {
      var collection = new QueryParameterCollection();
      foreach (GoogleCalendarParameter param in Parameters)
      {
        // Direction codes sent to the statement: Input 0, Output 1, InputOutput 2; ReturnValue
        // falls to the default and is sent as 1 like Output.
        int dir = 1;
        switch (param.Direction)
        {
          case ParameterDirection.Input:
            dir = 0;
            break;
          case ParameterDirection.InputOutput:
            dir = 2;
            break;
          case ParameterDirection.Output:
            dir = 1;
            break;
          default:
            dir = 1;
            break;
        }

        var value = param.Value;

        // Example with ConvertToUtc true on a machine at UTC+2: a Local 10:00 becomes 08:00 UTC;
        // with it false, a Utc value is turned into local time instead, and matching kinds are
        // left unchanged.
        if (param.Value is DateTime)
        {
          // The outgoing value should have help up to the client's assumption.
          DateTime dt = (DateTime)param.Value;

          // Without a connection the DateTime keeps its kind and value untouched before wrapping.
          if (Connection != null)
          {
            var dateTimeKind = Connection.GetInternalConnection().Settings.ConvertToUtc;

            if (dateTimeKind && dt.Kind != DateTimeKind.Utc)
              dt = dt.ToUniversalTime();
            else if (!dateTimeKind && dt.Kind == DateTimeKind.Utc)
              dt = dt.ToLocalTime();
          }

          value = new TimeStamp(dt);
        }
        else if (param.Value is TimeSpan)
        {
          TimeSpan ts = (TimeSpan)param.Value;
          // TimeSpan values travel as ticks; for example 1.5 hours becomes a TimeStamp of
          // 54,000,000,000 ticks.
          value = new TimeStamp(ts.Ticks);
        }
        else if (param.Value == DBNull.Value)
        {
          // DBNull becomes null, so dbType below stays Object for that parameter.
          value = null;
        }

        int dbType = (int)DbType.Object;

        if (value != null)
        {
          // An explicit DbType wins; Object means infer from the converted value's runtime type,
          // so DateTime and TimeSpan inputs are inferred from TimeStamp.
          dbType = (int)(param.DbType != DbType.Object ? param.DbType : QueryHelper.ToDbType(value.GetType()));
        }

        var parameter = new QueryParameter(param.GetQueryName(), dbType, dir, value);
        // Preferred date formats are read from provider configuration for each parameter,
        // defaulting to an empty array.
        parameter.SetPreferredDateFormats(ProviderConfig.OptionsBuilder.GetConfigAsStringArray(DbOptions.PreferredDateFormats, new string[0]));
        collection.Add(parameter);
      }

      return collection;
    }

        object ICloneable.Clone()
    {
      return new GoogleCalendarCommand(this);
    }

      private void VerifyConnectionPresentAndOpen()
      {
          if (Connection == null)
          {
              // Error code 240 is thrown when no connection was assigned, before any statement
              // work.
              throw ExceptionMapper.FromCode(240);
          }

          NativeConnection2 connectionInternal = Connection.GetInternalConnection();

          PlatformServices cps;

          // An uninitialized connection cannot yet create statements, so the shared default
          // connection supplies the platform services and is bound to the statement for now.
          if (connectionInternal == null || !connectionInternal.IsInitialized())
          {
              connectionInternal = DEFAULT_CONNECTION;
              cps = connectionInternal.GetPlatformServices();
          }
          else
          {
              cps = Connection.GetPlatformServices();
          }

          if(_adoStatement == null)
          {
              _adoStatement = cps.CreateStatement(connectionInternal, _commandType, _commandText);
          }
          else if (_adoStatement.GetQuery().GetOriginal() != _commandText)
          {
              _adoStatement.Close();
              _adoStatement = cps.CreateStatement(connectionInternal, _commandType, _commandText);
          }
          else if ((object)_adoStatement.GetConnection() != (object)connectionInternal)
              _adoStatement.SetConnection(connectionInternal);

          var typeHint = _adoStatement.GetTypeHints();

          // initialize the statement
          if (connectionInternal.IsInitialized() == false)
          {
              // Type-hint bit 2 requests a full Open, otherwise Initialize is enough; bit 4,
              // checked below, applies the license state. A hint of 6 does both.
              if ((typeHint & 2) > 0)
                  Connection.Open();
              else
                  Connection.Initialize();

              // After initialization the statement is rebound to the connection's new internal
              // connection and its query and command type are set again before it is initialized.
              _adoStatement.SetConnection(Connection.GetInternalConnection());
              _adoStatement.SetQuery(_adoStatement.GetQuery());
              _adoStatement.SetCommandType(_adoStatement.GetCommandType());
              _adoStatement.Initialize();
          }

          if ((typeHint & 4) > 0)
              Connection.ApplyLicenseState();
      }

    private void OnDataReaderClosed(object sender, EventArgs e)
    {
      // Runs only when the reader was created with CommandBehavior.CloseConnection, closing the
      // statement first and then the connection.
      if (_adoStatement != null)
      {
        _adoStatement.Close();
      }

      if (Connection != null)
      {
        Connection.Close();
      }
    }

    private void OnSPOutputResultFetched(object sender, EventArgs e)
    {
      // The sender must be an ISPResultSet; any other sender throws InvalidCastException here.
      ISPResultSet sp = (ISPResultSet)sender;

      if (parameters != null)
      {
        foreach(GoogleCalendarParameter p in parameters)
        {
          if (p.Direction == ParameterDirection.Output || p.Direction == ParameterDirection.InputOutput || p.Direction == ParameterDirection.ReturnValue)
          {
            // Failures are swallowed per parameter, so a value the result cannot supply leaves
            // that parameter unchanged while the rest are still updated.
            try { p.Value = sp.GetOutputValue(p.GetQueryName(), -99); } catch(Exception) { }
          }
        }
      }
    }
  }
}
