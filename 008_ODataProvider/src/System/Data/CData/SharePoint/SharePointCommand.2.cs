using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Data.CData.SharePoint;
using SharePointProvider;
using System.Drawing.Design;


namespace System.Data.CData.SharePoint {
  /// <summary>
  /// Type editor for the About property is located by assembly-qualified name, so the version and
  /// key in this string must match the installed designer assembly.
  /// </summary>
  [DesignerAttribute("System.Data.CData.SharePoint.SharePointCommandDesigner, System.Data.CData.SharePoint.Designer, Version=16.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class SharePointCommand : DbCommandBase, IDbCommand, IDisposable, ICloneable {
    private SharePointConnection providersharepointConnection;
    internal UpdateRowSource updatedRowSource = UpdateRowSource.None;
    private SharePointTransaction transaction = null;
    private SharePointParameterCollection parameters = new SharePointParameterCollection();
    private Command _adoStatement;

    #region Method/Properties Specific to SharePoint
    private bool _designTimeVisible = true;

    private string _commandText = "";

    private int _commandTimeout = 60;

    private int _commandType = 1;

    [System.ComponentModel.Editor(typeof(System.Data.CData.SharePoint.AboutSharePointConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [System.ComponentModel.Description("Information about the component. Click to visit the product web page.")]
    [System.ComponentModel.ParenthesizePropertyName(true)]
    [System.ComponentModel.DefaultValue("CData ADO.NET Provider for SharePoint 2016 - www.provider.example")]
    public string About {
      get {
        return "CData ADO.NET Provider for SharePoint 2016 [Build 6254]";
      }
      set { }
    }

		/// <summary>
		///  The SharePointCommand constructor has three overload variants.
		///
		///  Overload :
		///  
		///  SharePointCommand objSpCommand = new SharePointCommand()    
		///   
		///  Description : This will create new object of class SharePointCommand.
		///  
		///  Overload : 
		///            
		///  SharePointCommand objSpCommand = new SharePointCommand(string CommandText)
		///  :param string CommandText : This will take CommandText as argument which will be used for 
		///  executing query.
		///    
		///  Description : This will create new object of class SharePointCommand with the given query.
		///  
		///  Overload :
		///  
		///  In this overload parameter we can pass object of SharePointCommand the class which will set
		///  all the properties of the current SharePointCommand class .
		///    
		///  SharePointCommand objSpCommand = new SharePointCommand(SharePointCommand)
		///   
		///  Description : This will create new object of class SharePointCommand copied from the given command.
		///    
	    /// </summary>
    public SharePointCommand() : this(null, null) {
    }

    public SharePointCommand(string commandText) : this(commandText, null) {
    }

    /// <summary>
    /// Copies settings and clones each parameter, so the new command's parameters can change
    /// without touching the source command; connection and transaction objects are shared.
    /// </summary>
    public SharePointCommand(SharePointCommand cmd) : this(cmd.CommandText, cmd.Connection) {
      CommandTimeout = cmd.CommandTimeout;
      this.CommandType = cmd.CommandType;
      DesignTimeVisible = cmd.DesignTimeVisible;
      Transaction = cmd.Transaction;
      UpdatedRowSource = cmd.UpdatedRowSource;

      foreach(SharePointParameter p in cmd.Parameters) {
        Parameters.Add(p.Clone());
      }
    }
    #endregion

    /// <summary>
    /// This overload constructor can take query and connection parameter
    /// It has two parameters :
    /// 1) string   commandText
    /// 2) SharePointConnection connection
    /// </summary>
    public SharePointCommand(string commandText, SharePointConnection providersharepointConnection) {
      Connection = providersharepointConnection;
      CommandText = commandText;
    }

    /// <summary>
    /// This property can be used to get or set the commandText.
    /// </summary>
    public override string CommandText {
      get { return _commandText; }
      set { _commandText = value; }
    }

    /// <summary>
    /// This property can be used to get or set the SharePointConnection to be used.
    /// This allows you to get or set the SharePointConnection to be used.
    /// </summary>
    protected override DbConnection DbConnection {
      get { return providersharepointConnection; }
      set {
        providersharepointConnection = (SharePointConnection)value;
        UpdateConnection();
      }
    }

    /// <summary>
    /// This property can be used to get or set the SharePointConnection to be used.
    /// This allows you to get or set the SharePointConnection to be used.
    /// </summary>
    public SharePointConnection Connection {
      get { return providersharepointConnection; }
      set {
        providersharepointConnection = value;
        UpdateConnection();
      }
    }

    /// <summary>
    /// This property can be used to get or set the command timeout.
    /// </summary>
		public override int CommandTimeout {
      get { return _commandTimeout; }
      set { _commandTimeout = value; }
    }

    /// <summary>
    /// This property can be used to get or set the command type.
    /// Command Type can be of 3 types :
    /// 1) Text
    /// 2) StoredProcedure
    /// 3) TableDirect
    /// </summary>
    public override CommandType CommandType {
      get { return (CommandType)_commandType; }
      set { _commandType = (int)value; }
    }

    /// <summary>
    /// This allows you to get the SharePointParameterCollection .
    /// </summary>
    protected override DbParameterCollection DbParameterCollection {
      get { return Parameters; }
    }

    public SharePointParameterCollection Parameters {
      get { return parameters; }
    }
    [DefaultValue(true)]
    [DesignOnly(true)]
    [Browsable(false)]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public override bool DesignTimeVisible {
      get { return _designTimeVisible; }
      set { _designTimeVisible = value; }
    }

    protected override DbTransaction DbTransaction {
      get { return Transaction; }
      set { Transaction = (SharePointTransaction)value; }
    }

    public SharePointTransaction Transaction {
      get { return transaction; }
      set { transaction = value; }
    }

    public override UpdateRowSource UpdatedRowSource {
      get { return updatedRowSource; }
      set { updatedRowSource = value; }
    }
    /// <summary>
    /// This method can be used to cancel the command execution if it has
    /// started.
    /// Right now it is unimplemented.
    /// </summary>
		public override void Cancel() {
    }

    // Concrete implementation of abstract methods

    protected override DbParameter CreateDbParameter() {
      return new SharePointParameter();
    }

    public new SharePointParameter CreateParameter() {
      return new SharePointParameter();
    }

    public override int ExecuteNonQuery() {
      return ExecuteNonQuery(CommandBehavior.Default);
    }

    /// <summary>
    /// Returns the first column of the first row, or null (not DBNull) when the result has no rows;
    /// the reader is always disposed before returning.
    /// </summary>
    public override object ExecuteScalar() {
      VerifyConnectionPresentAndOpen();

      using(DbDataReader reader = ExecuteReader()) {
        if(reader.Read()) {
          return reader.GetValue(0);

        } else {
          return null;
        }
      }
    }

    protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) {
      return ExecuteDataReader(behavior);
    }

    private SharePointDataReader ExecuteDataReader(CommandBehavior behavior) {
      VerifyConnectionPresentAndOpen();
      SharePointDataReader reader = null;

      try {
        EventHandler handler;
        String tableName;

        // Only CloseConnection behavior attaches the close handler; without it, closing the reader
        // leaves the connection open.
        if((behavior & CommandBehavior.CloseConnection) != 0) {
          handler = new EventHandler(OnDataReaderClosed);

        } else {
          handler = null;
        }


        // A fresh statement is built on every execution and kept in a field so that
        // OnDataReaderClosed can release the statement of the last reader handed out.
        _adoStatement = providersharepointConnection.s(_commandType, _commandText);
        _adoStatement.n(TypeMapper.s(behavior));

        if(_adoStatement.I() == null) {
          tableName = AliasDefaults.aez;
        } else {
          tableName = _adoStatement.I().GetAlias();
        }

        reader = new SharePointDataReader(_adoStatement.il(DeriveParameters()), tableName);
        // Output-parameter copying must be hooked before the reader starts, otherwise values
        // fetched during G() would not reach the Parameters collection.
        reader.s(new EventHandler(OnSPOutputResultFetched));

        // Adding a null handler to an event is a no-op, so this is safe when CloseConnection was
        // not requested.
        reader.Closed += handler;

        reader.G();

        return reader;

      } catch(Exception e) {
        // Every failure, including a coded SharePointException, is rewrapped as code 500 carrying
        // only the inner message; the original exception object and stack are dropped.
        throw SharePointErrors.CreateError(500, "Could not execute the specified command: {0}".O(e.Message));
      }
    }

    private int ExecuteNonQuery(CommandBehavior behavior) {
      VerifyConnectionPresentAndOpen();

      try {
        _adoStatement = providersharepointConnection.s(_commandType, _commandText);
        _adoStatement.n(TypeMapper.s(behavior));

        global::EvdeFen.Sql.IResultSet results = _adoStatement.il(DeriveParameters());
        // A null result set counts as zero rows affected.
        if(results != null)
          return results.GetRowsAffected();

        return 0;

      } catch(Exception e) {
        throw SharePointErrors.CreateError(500, "Could not execute the specified command: {0}".O(e.Message));
      }
    }

    public new SharePointDataReader ExecuteReader() {
      // Only one reader per command is kept open; starting a new execution closes the previous
      // reader first, which also closes the connection if that reader was opened with
      // CloseConnection.
      if(D != null && !D.IsClosed) {
        D.Close();
      }

      D = base.ExecuteReader();
      return (SharePointDataReader)D;
    }

    public new SharePointDataReader ExecuteReader(CommandBehavior behavior) {
      if(D != null && !D.IsClosed) {
        D.Close();
      }

      D = base.ExecuteReader(behavior);
      return (SharePointDataReader)D;
    }

    public override void Prepare() {
    }

    #region Private Helper functions

    public void BuildParameters() {
    }

    /// <summary>
    /// Replaces the whole Parameters collection with the parameters reported by the schema for the
    /// procedure named in CommandText; any values set earlier are lost.
    /// </summary>
    internal void FillDeriveParameters() {
      String procName = CommandText;

      // Both null and empty CommandText fail with code 500 before any schema lookup.
      if(string.IsNullOrEmpty(procName)) {
        throw SharePointErrors.CreateError(500, "{0} property has not been initialized".O("CommandText"));
      }

      try {
        parameters.Clear();

        DataTable dt = Connection.GetSchema(SchemaNames.q, new string[] { procName });
        foreach(DataRow row in dt.Rows) {
          string paramName = row["ParameterName"] as string;
          DbType type = TypeMapper.P(row["DataType"] as Type);

          SharePointParameter param = new SharePointParameter(paramName, type);
          string mode = row["Mode"] as String;
          // Rows with no Mode, or with a Mode other than OUT or INOUT (case-insensitive), become
          // Input parameters.
          var direction = ParameterDirection.Input;

          if(mode != null) {
            var sensitivity = StringComparison.InvariantCultureIgnoreCase;
            if(mode.Equals("OUT", sensitivity)) {
              direction = ParameterDirection.Output;

            } else if(mode.Equals("INOUT", sensitivity)) {
              direction = ParameterDirection.InputOutput;
            }
          }

          param.Direction = direction;
          parameters.Add(param);
        }

      } catch(Exception e) {
        throw SharePointErrors.WrapException(e);
      }
    }

    /// <summary>
    /// Converts ADO.NET parameters into engine parameters; direction codes are 0 = input, 1 =
    /// output, 2 = input/output, and ReturnValue also maps to 1.
    /// </summary>
    internal override List<global::EvdeFen.Sql.QueryParameter> DeriveParameters() {
      List<global::EvdeFen.Sql.QueryParameter> list = new List<global::EvdeFen.Sql.QueryParameter>();

      foreach(SharePointParameter parameter in Parameters) {
        int dir;

        switch(parameter.Direction) {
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




        Object value = parameter.Value;
        // DateTime and TimeSpan are wrapped for the engine; a TimeSpan is passed as its tick
        // count, e.g. 1 second becomes 10,000,000 ticks.
        if(parameter.Value is DateTime) {
          value = new DateTimeParser((DateTime)parameter.Value);

        } else if(parameter.Value is TimeSpan) {
          TimeSpan ts = (TimeSpan)parameter.Value;
          value = new DateTimeParser(ts.Ticks);

        } else if(parameter.Value == DBNull.Value) {
          value = null;
        }

        var queryParameter = new global::EvdeFen.Sql.QueryParameter(parameter.ee(), (int)parameter.DbType, dir, value);
        // With no preferred formats configured, an empty array is passed rather than null.
        queryParameter.SetPreferredDateFormats(AppConfig.ConfigReader.GetConfigAsStringArray(global::EvdeFen.Sql.DbOptions.PreferredDateFormats, new string[0]));
        list.Add(queryParameter);
      }

      return list;
    }

    /// <summary>
    /// Reads the connection's p member into a local and does nothing further with it.
    /// </summary>
    void UpdateConnection() {
      SharePointConnection2 dataCommand = null;

      if(providersharepointConnection != null) {
        dataCommand = providersharepointConnection.p;
      }
    }

    #endregion

    object ICloneable.Clone() {
      return new SharePointCommand(this);
    }


    #region Private Helper functions
    /// <summary>
    /// Opens the connection on demand if it is not already open, then runs the license check on
    /// every execution.
    /// </summary>
    void VerifyConnectionPresentAndOpen() {
      if(Connection == null) {
        // Code 240 is the "no connection object" message.
        throw SharePointErrors.CreateExceptionForCode(240);
      }

      if(Connection.State != ConnectionState.Open) {
        Connection.Open();
      }

      Connection.CheckLicense();
    }
    void OnDataReaderClosed(object sender, EventArgs e) {
      if(_adoStatement != null) {
        _adoStatement.O();
      }

      if(Connection != null) {
        Connection.Close();
      }
    }

    /// <summary>
    /// Copies output, input/output and return-value parameters from the reader's column of the same
    /// name; a parameter whose column cannot be read keeps its previous value.
    /// </summary>
    void OnSPOutputResultFetched(object sender, EventArgs e) {
      SharePointDataReader rdr = (SharePointDataReader)sender;
      if(parameters != null) {
        foreach(SharePointParameter p in parameters) {
          if(p.Direction == ParameterDirection.Output || p.Direction == ParameterDirection.InputOutput || p.Direction == ParameterDirection.ReturnValue) {

            try {
              p.Value = rdr[p.ee()];

            } catch(Exception) {
              //most likely ignoring bad parameter
              continue;
            }
          }
        }
      }
    }
    #endregion



  }



}
