/*
 * Runs SQL text or a procedure name against an open GoogleSheetsConnection. It builds an engine
 * connection over the connection's data handle, asks the engine's statement factory for a
 * statement of the command type, and executes that statement with the parameters converted to
 * query parameters. ExecuteNonQuery, ExecuteScalar and ExecuteReader all go through the private
 * Run method. ExecuteNonQuery reads the affected-row count and closes the results, while the
 * reader path wraps them in a GoogleSheetsDataReader. Run first closes any reader this command
 * handed out that is still open, then records the cursor's table name, which the next reader
 * receives.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Drawing.Design;
using EvdeFen.Sql;
using global::GoogleSheets;

namespace System.Data.CData.GoogleSheets {
  /// <summary>
  /// A SQL statement or stored procedure run on a GoogleSheetsConnection. The text is parsed by
  /// the SQL engine and run through the connection's data-access chain with the command's
  /// parameters; a query gives a GoogleSheetsDataReader.
  /// </summary>
  public class GoogleSheetsCommand : DbCommand, IDbCommand, ICloneable {
    private GoogleSheetsConnection connection;
    private GoogleSheetsTransaction transaction;
    private readonly GoogleSheetsParameterCollection parameters = new GoogleSheetsParameterCollection();
    private string commandText = "";
    private int commandTimeout = 60;
    private CommandType commandType = CommandType.Text;
    private bool designTimeVisible = true;
    private UpdateRowSource updatedRowSource = UpdateRowSource.None;
    /// <summary>
    /// The last reader returned by ExecuteReader. Run closes it if it is still open, so one command
    /// never leaves two of its readers open at once.
    /// </summary>
    private GoogleSheetsDataReader currentReader;
    /// <summary>
    /// Table name of the statement's cursor from the latest Run, or null when the statement has
    /// none. ExecuteReader hands it to the reader it builds right after Run.
    /// </summary>
    private string lastTable;

    [Editor(typeof(AboutGoogleSheetsConnectionTypeEditor), typeof(UITypeEditor))]
    [ParenthesizePropertyName(true)]
    [DefaultValue("CData ADO.NET Provider for Google Sheets 2019 - www.cdata.example")]
    [Description("Information about the component. Click to visit the product web page.")]
    public string About {
      get { return "CData ADO.NET Provider for Google Sheets 2019 [Build 7285]"; }
      set { }
    }

    public GoogleSheetsCommand() : this(null, null) { }
    public GoogleSheetsCommand(string commandText) : this(commandText, null) { }
    public GoogleSheetsCommand(string commandText, GoogleSheetsConnection connection) : this(commandText, connection, null) { }

    public GoogleSheetsCommand(string commandText, GoogleSheetsConnection connection, GoogleSheetsTransaction transaction) {
      this.connection = connection;
      // Null text becomes an empty string here and in the CommandText setter, so Run never passes
      // null to the statement factory.
      this.commandText = commandText ?? "";
      this.transaction = transaction;
    }

    /// <summary>
    /// The copy keeps the same connection and transaction objects, but adds the Clone of each
    /// parameter to its own collection in the source's order.
    /// </summary>
    public GoogleSheetsCommand(GoogleSheetsCommand command) : this(command.CommandText, command.Connection, command.Transaction) {
      commandTimeout = command.CommandTimeout;
      commandType = command.CommandType;
      designTimeVisible = command.DesignTimeVisible;
      updatedRowSource = command.UpdatedRowSource;
      foreach (GoogleSheetsParameter parameter in command.Parameters) parameters.Add(parameter.Clone());
    }

    public override string CommandText {
      get { return commandText; }
      set { commandText = value ?? ""; }
    }

    public override int CommandTimeout {
      get { return commandTimeout; }
      set { commandTimeout = value; }
    }

    public override CommandType CommandType {
      get { return commandType; }
      set { commandType = value; }
    }

    public new GoogleSheetsConnection Connection {
      get { return connection; }
      set { connection = value; }
    }

    protected override DbConnection DbConnection {
      get { return connection; }
      // The cast makes assigning a DbConnection of another type throw InvalidCastException instead
      // of storing it; the DbTransaction setter below follows the same rule.
      set { connection = (GoogleSheetsConnection)value; }
    }

    public new GoogleSheetsParameterCollection Parameters { get { return parameters; } }

    protected override DbParameterCollection DbParameterCollection { get { return parameters; } }

    public new GoogleSheetsTransaction Transaction {
      get { return transaction; }
      set { transaction = value; }
    }

    protected override DbTransaction DbTransaction {
      get { return transaction; }
      set { transaction = (GoogleSheetsTransaction)value; }
    }

    [Browsable(false), DesignOnly(true), EditorBrowsable(EditorBrowsableState.Never), DefaultValue(true)]
    public override bool DesignTimeVisible {
      get { return designTimeVisible; }
      set { designTimeVisible = value; }
    }

    public override UpdateRowSource UpdatedRowSource {
      get { return updatedRowSource; }
      set { updatedRowSource = value; }
    }

    public override void Cancel() { }

    public override void Prepare() { }

    protected override DbParameter CreateDbParameter() { return new GoogleSheetsParameter(); }

    public new GoogleSheetsParameter CreateParameter() { return new GoogleSheetsParameter(); }

    public object Clone() { return new GoogleSheetsCommand(this); }

    public override int ExecuteNonQuery() {
      IResultSet results = Run(CommandBehavior.Default);
      try {
        // A null result set counts as -1 rows. The finally block closes the results even when
        // GetRowsAffected throws.
        return results == null ? -1 : results.GetRowsAffected();
      } finally {
        if (results != null) results.Close();
      }
    }

    public override object ExecuteScalar() {
      using (GoogleSheetsDataReader reader = ExecuteReader()) {
        // Returns null both when there is no row and when the row has no columns. Disposing the
        // reader at the end of the using block closes it.
        return reader.Read() && reader.FieldCount > 0 ? reader.GetValue(0) : null;
      }
    }

    public new GoogleSheetsDataReader ExecuteReader() { return ExecuteReader(CommandBehavior.Default); }

    public new GoogleSheetsDataReader ExecuteReader(CommandBehavior behavior) {
      IResultSet results = Run(behavior);
      currentReader = new GoogleSheetsDataReader(results, lastTable, (int)behavior);
      if ((behavior & CommandBehavior.CloseConnection) != 0) {
        // The connection is captured now, so assigning a different Connection before the reader
        // closes does not change which connection the Closed handler shuts.
        GoogleSheetsConnection owner = connection;
        currentReader.Closed += delegate { owner.Close(); };
      }
      return currentReader;
    }

    protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { return ExecuteReader(behavior); }

    /// <summary>The connection's engine statement for the text, run with the parameters.</summary>
    private IResultSet Run(CommandBehavior behavior) {
      if (connection == null) throw new InvalidOperationException("The Connection property has not been initialized.");
      if (connection.State != ConnectionState.Open) throw new InvalidOperationException("The connection is not open.");
      // This happens before any engine work, so the previous reader is closed even if the new
      // statement then fails.
      if (currentReader != null && !currentReader.IsClosed) currentReader.Close();
      try {
        ConnectionHandle handle = connection.DataConnection;
        // A fresh engine connection is built on every Run from the same handle and its data
        // access, with the default time-zone option.
        global::EvdeFen.Sql.Connection engine = new global::EvdeFen.Sql.Connection(handle, handle.GetDataAccess(), TimeZoneOption.Default);
        // The CommandType is passed as its enum value: Text is 1, StoredProcedure 4 and
        // TableDirect 512.
        global::EvdeFen.Sql.Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)commandType, commandText);
        statement.SetCommandBehavior((int)behavior);
        SqlTable cursor = statement.GetCursor();
        // lastTable is updated before execution, so if ExecuteResultSet throws it still names this
        // statement's cursor.
        lastTable = cursor == null ? null : cursor.GetName();
        return statement.ExecuteResultSet(parameters.ToQueryParameters());
      } catch (DbException) {
        // Provider exceptions pass through unchanged. Any other exception is handed to
        // ExceptionTranslator.Translate, and whatever that returns is thrown.
        throw;
      } catch (Exception ex) {
        throw ExceptionTranslator.Translate(ex);
      }
    }
  }
}
