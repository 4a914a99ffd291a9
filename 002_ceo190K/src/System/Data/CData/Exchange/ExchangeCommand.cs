/*
 * Runs command text against an ExchangeConnection through the standard ADO.NET command API,
 * keeping the text, command type, parameters and transaction, and executing them through a
 * statement object held in _adoStatement. Each execution path first calls
 * VerifyConnectionPresentAndOpen, which creates or reuses the statement for the current text and
 * opens or initializes the connection. DeriveParameters then turns the ADO.NET parameters into the
 * statement's query parameters. Readers are built from the statement's result set and push
 * procedure output values back into Parameters through a callback. Begin/End pairs run the
 * synchronous methods on delegates, and a lock-guarded flag allows one pending asynchronous call
 * per command.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
namespace System.Data.CData.Exchange {
    [Designer("System.Data.CData.Exchange.ExchangeCommandDesigner, System.Data.CData.Exchange.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
    public class ExchangeCommand : global::EvdeFen.Sql.DbCommandBase, IDbCommand, IDisposable, ICloneable {
       private ExchangeConnection providerexchangeConnection;
       /// <summary>
       /// Created lazily by Prepare or VerifyConnectionPresentAndOpen and reused while its original
       /// query text still equals CommandText; a text change closes it and builds a new one.
       /// </summary>
       private global::EvdeFen.Sql.Statement _adoStatement;
       private delegate int NonQueryEventHandler(CommandBehavior behavior);
       private delegate ExchangeDataReader ReaderQueryEventHandler(CommandBehavior behavior);
       /// <summary>
       /// Hold the delegate of the latest Begin call, because the matching End call must call
       /// EndInvoke on that same delegate instance.
       /// </summary>
       private ExchangeCommand.NonQueryEventHandler _nonQueryEvent;
       private ExchangeCommand.ReaderQueryEventHandler _readerQueryEvent;
       /// <summary>
       /// Static, so every command in the process shares it; VerifyConnectionPresentAndOpen builds
       /// statements against it when the command's own inner connection is missing or not open.
       /// </summary>
       private static global::EvdeFen.Sql.DefaultConnection DEFAULT_CONNECTION = new global::EvdeFen.Sql.DefaultConnection(global::EvdeFen.Sql.TimeZoneOption.Default);
       /// <summary>
       /// Parsed SQL is cached per command, keyed by the exact command text, so texts
       /// differing only in letter case get separate parsers.
       /// </summary>
       private global::EvdeFen.Sql.ConcurrentLRUCache<string, global::EvdeFen.Sql.SqlParser> _sqlParsers;

       /// <summary>
       /// The setter discards any value, so About always returns the fixed build text.
       /// </summary>
       [Editor(typeof(AboutExchangeConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
       [DefaultValue("CData ADO.NET Provider for Exchange 2019 - www.vendor.example")]
       [ParenthesizePropertyName(true)]
       [Description("Information about the component. Click to visit the product web page.")]
       public string About { get { return "CData ADO.NET Provider for Exchange 2019 [Build 7285]"; } set{} }

      public ExchangeCommand()
        : this(null, (ExchangeConnection) null) {
         }

        public ExchangeCommand(string commandText)
        : this(commandText, (ExchangeConnection) null) {
         }

        /// <summary>
        /// Copies settings and clones each parameter, but shares the same connection and
        /// transaction objects; the new command gets its own parser cache and no statement, so it
        /// prepares afresh on first use.
        /// </summary>
        public ExchangeCommand(ExchangeCommand cmd)
          : this(cmd.CommandText, cmd.Connection) {
            this.CommandTimeout = cmd.CommandTimeout;
            this.CommandType = cmd.CommandType;
            this.DesignTimeVisible = cmd.DesignTimeVisible;
            this.Transaction = cmd.Transaction;
            this.UpdatedRowSource = cmd.UpdatedRowSource;
            foreach (ExchangeParameter p in cmd.Parameters) {
               this.Parameters.Add(p.Clone());
            }
         }
        public ExchangeCommand(string commandText, ExchangeConnection connection)
		: this(commandText, connection, (ExchangeTransaction) null) { }

        /// <summary>
        /// These initializers run before any constructor body, even though they are declared after
        /// some constructors.
        /// </summary>
        internal UpdateRowSource updatedRowSource = UpdateRowSource.None;

        ExchangeTransaction transaction = null;

        ExchangeParameterCollection parameters = new ExchangeParameterCollection();

        bool _designTimeVisible = true;
        string _commandText = "";
        int _commandTimeout = 60;
        int _commandType = (int)CommandType.Text;

        /// <summary>
        /// Guards _pendingAsyncRequest, the single flag shared by the non-query and reader
        /// Begin/End pairs, so a reader cannot begin while a non-query is pending and vice versa.
        /// </summary>
        object SyncObject = new object();
        bool _pendingAsyncRequest = false;

      public ExchangeCommand(string commandText, ExchangeConnection connection, ExchangeTransaction transaction)
         : base() {
            _sqlParsers = new global::EvdeFen.Sql.ConcurrentLRUCache<string, global::EvdeFen.Sql.SqlParser>();
            this.Connection = connection;
            this.CommandText = commandText;
            this.Transaction = transaction;
         }

      public override string CommandText {
         get { return _commandText; }
         set { _commandText = value; }
      }

      /// <summary>
      /// The setter casts, so assigning a DbConnection of another provider type throws
      /// InvalidCastException.
      /// </summary>
      protected override DbConnection DbConnection {
         get { return providerexchangeConnection; }
         set { providerexchangeConnection = (ExchangeConnection)value; }
      }

      public new ExchangeConnection Connection {
         get { return providerexchangeConnection; }
         set { providerexchangeConnection = value; }
      }

      public override int CommandTimeout {
         get { return _commandTimeout; }
         set { _commandTimeout = value; }
      }

      public override CommandType CommandType {
         get { return (CommandType)_commandType; }
         set { _commandType = (int)value; }
      }

      protected override DbParameterCollection DbParameterCollection {
         get { return Parameters; }
      }
      public new ExchangeParameterCollection Parameters {
         get { return parameters; }
      }

      [Browsable(false), DefaultValue(true), EditorBrowsable(EditorBrowsableState.Never), DesignOnly(true)]
      public override bool DesignTimeVisible {
         get { return _designTimeVisible; }
         set { _designTimeVisible = value; }
      }

      /// <summary>
      /// As with DbConnection, a transaction of another type fails the cast.
      /// </summary>
      protected override DbTransaction DbTransaction {
         get { return Transaction; }
         set { Transaction = (ExchangeTransaction)value; }
      }

      public new ExchangeTransaction Transaction {
         get { return transaction; }
         set { transaction = value; }
      }

      public override UpdateRowSource UpdatedRowSource {
         get { return updatedRowSource; }
         set { updatedRowSource = value; }
      }

      public override void Cancel() {

      }

      protected override DbParameter CreateDbParameter() {
         return new ExchangeParameter();
      }

      public new ExchangeParameter CreateParameter() {
         return new ExchangeParameter();
      }

      public override int ExecuteNonQuery() {
         return ExecuteNonQuery(CommandBehavior.Default);
      }

      /// <summary>
      /// Returns column 0 of the first row, or null when the result has no rows; the reader is
      /// disposed before returning, and ExecuteReader runs the connection check again.
      /// </summary>
      public override object ExecuteScalar() {
         VerifyConnectionPresentAndOpen();

         using (DbDataReader reader = ExecuteReader()) {
            return (reader.Read()) ? reader.GetValue(0) : null;
         }
      }

      public IAsyncResult BeginExecuteNonQuery() 
	  {
         return BeginExecuteNonQuery(CommandBehavior.Default, null, null);
      }

      public IAsyncResult BeginExecuteNonQuery(AsyncCallback callback, object state) {
         return BeginExecuteNonQuery(CommandBehavior.Default, callback, state);
      }

      /// <summary>
      /// The pending flag is cleared before EndInvoke, so a new Begin call is allowed even if this
      /// End call then rethrows the execution error.
      /// </summary>
      public int EndExecuteNonQuery(IAsyncResult asyncResult) {
         int value;
		 lock (SyncObject) {
			_pendingAsyncRequest = false;
         }

         value = _nonQueryEvent.EndInvoke(asyncResult);
         return value;
      }

      protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) {
         return ExecuteDataReader(behavior);
      }

	  /// <summary>
	  /// Builds the reader; on success the statement stays open for the reader, and any failure is
	  /// rewrapped as error 500 whose message includes the inner message.
	  /// </summary>
	  private ExchangeDataReader ExecuteDataReader(CommandBehavior behavior)
	  {
		 VerifyConnectionPresentAndOpen();
         ExchangeDataReader reader = null;
         EventHandler handler;
         string tableName = null;

         try {
            // Only CloseConnection gets a close handler; with other behaviors handler is null and
            // adding it to Closed below changes nothing.
            handler = (behavior & CommandBehavior.CloseConnection) != 0 ? new EventHandler(this.OnDataReaderClosed) : null;
            _adoStatement.SetCommandBehavior(global::EvdeFen.Sql.Data.ToCommandBehavior(behavior));

            // A statement without a cursor gets the default table name; otherwise the cursor alias
            // names the reader's table.
            if (_adoStatement.GetCursor() == null) {
                tableName = global::EvdeFen.Sql.Resources.DefaultTableName;
            } else {
                tableName = _adoStatement.GetCursor().GetAlias();
            }

            reader = new ExchangeDataReader(_adoStatement.ExecuteResultSet(DeriveParameters()), tableName, global::EvdeFen.Sql.Data.ToCommandBehavior(behavior));
            // Lets output and return values of a procedure be copied into Parameters once the
            // reader has fetched them.
            reader.OnOutParametersFetched(new EventHandler(this.OnSPOutputResultFetched));
            reader.Closed += handler;
            reader.SetTimeZoneMode(Connection.GetConnection().GetTimeZoneOption());
            reader.DefineCoumnDictionary();
            return reader;
         }
         catch (Exception ex) {
            throw global::EvdeFen.Sql.ErrorBuilder.Build(500, global::EvdeFen.Sql.ErrorBuilder.Format("Could not execute the specified command: {0}", ex.Message), ex);
         }
	  }

     /// <summary>
     /// Returns the result set's affected-row count, or 0 when execution yields no result set.
     /// </summary>
     private int ExecuteNonQuery(CommandBehavior behavior) {
		VerifyConnectionPresentAndOpen();

        try {
            _adoStatement.SetCommandBehavior(global::EvdeFen.Sql.Data.ToCommandBehavior(behavior));
            global::EvdeFen.Sql.IResultSet result = _adoStatement.ExecuteResultSet(DeriveParameters());
            if (result != null) {
               return result.GetRowsAffected();
            } 

            return 0;
        }
        catch (Exception ex) {
            throw global::EvdeFen.Sql.ErrorBuilder.Build(500, global::EvdeFen.Sql.ErrorBuilder.Format("Could not execute the specified command: {0}", ex.Message), ex);
        }
        finally {
		    // The statement is closed after execution unless it still has a data retrieval object,
		    // in which case it is left open.
		    if (_adoStatement.DataRetrievalObject() == null) {
    		    _adoStatement.Close();
		    }
        }
	 }

      /// <summary>
      /// The flag is checked and set under the lock so two concurrent Begin calls cannot both pass;
      /// the second throws error 500.
      /// </summary>
      private  IAsyncResult BeginExecuteNonQuery(CommandBehavior behavior, AsyncCallback callback, object state) {
			lock (SyncObject) {
			  if (_pendingAsyncRequest) {
                throw global::EvdeFen.Sql.ErrorBuilder.Build(500, global::EvdeFen.Sql.ErrorBuilder.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.", ""));
			  }
			  _pendingAsyncRequest = true;
			}
		   _nonQueryEvent = new ExchangeCommand.NonQueryEventHandler(this.ExecuteNonQuery);
		   // Runs ExecuteNonQuery(CommandBehavior) on a delegate; EndExecuteNonQuery collects its
		   // result or exception.
		   return _nonQueryEvent.BeginInvoke(behavior, callback, state);
		}

		/// <summary>
		/// Closes the previous open reader kept in the inherited Reader before running a new one,
		/// so one command has at most one open reader from these overloads.
		/// </summary>
		new public ExchangeDataReader ExecuteReader() {
            if (Reader != null && !Reader.IsClosed) {
              Reader.Close();
            }
            Reader = base.ExecuteReader();
            return (ExchangeDataReader)Reader;
         }

		new public ExchangeDataReader ExecuteReader(CommandBehavior behavior) {
            if (Reader != null && !Reader.IsClosed) {
              Reader.Close();
            }

            Reader = base.ExecuteReader(behavior);
            return (ExchangeDataReader)Reader;
         }

		public IAsyncResult BeginExecuteReader(CommandBehavior behavior) {
			return BeginExecuteReader(null, null, behavior);
		}

		public IAsyncResult BeginExecuteReader() {
			return BeginExecuteReader(null, null, CommandBehavior.Default);
		}

		public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state) {
			return BeginExecuteReader(callback, state, CommandBehavior.Default);
		}

		public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state, CommandBehavior behavior) {
		   lock (SyncObject) {
			if (_pendingAsyncRequest) {
                throw global::EvdeFen.Sql.ErrorBuilder.Build(500, global::EvdeFen.Sql.ErrorBuilder.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.", ""));
			}
			_pendingAsyncRequest = true;
		   }

		   // Binds to ExecuteReader(CommandBehavior), the overload that matches the delegate
		   // signature.
		   _readerQueryEvent = new ExchangeCommand.ReaderQueryEventHandler(this.ExecuteReader);
		   return _readerQueryEvent.BeginInvoke(behavior, callback, state);
		}

		public ExchangeDataReader EndExecuteReader(IAsyncResult asyncResult) {
		   lock (SyncObject) {
			  _pendingAsyncRequest = false;
		   }

		   ExchangeDataReader value = _readerQueryEvent.EndInvoke(asyncResult);
		   return value;
		}

      /// <summary>
 	  /// Prepares the ExchangeCommand for execution.
 	  /// </summary>
      public override void Prepare() {
			// Without an open connection Prepare does nothing and raises no error; the statement
			// is then built at execution time.
			if (Connection == null || Connection.State != ConnectionState.Open) {
			  return;
            }
            
            if (_adoStatement == null) {
                _adoStatement = providerexchangeConnection.CreateStatement(_commandType, _commandText);
            }
            else {
                // The comparison is ordinal and case-sensitive, so any change to CommandText, even
                // letter case, replaces the statement.
                if (_adoStatement.GetQuery().GetOriginal() != _commandText) {
                    _adoStatement.Close();
                    _adoStatement = providerexchangeConnection.CreateStatement(_commandType, _commandText);
                }
            }

            _adoStatement.SetPrepareOnly();
      }

      public void BuildParameters() {

      }

		/// <summary>
		/// Get a list of accessed Warnings in Command level
		/// </summary>
		/// <returns>
		/// The list of accessed Warnings in Command level
		/// </returns>
      public List<global::EvdeFen.Sql.SQLWarning> GetWarnings()
		{
			// Collects warnings from every element of the data-access chain that supports them;
			// with no inner connection the list is empty.
			List<global::EvdeFen.Sql.SQLWarning> resultList = new List<global::EvdeFen.Sql.SQLWarning>();

			global::EvdeFen.Sql.Connection connection = this.Connection.GetConnection();
			if (connection != null) {
				global::EvdeFen.Sql.IDataAccess tempConnection = connection.GetInnerDataAccess();

				while (tempConnection != null)
				{
					if (tempConnection is global::EvdeFen.Sql.IWarningsSupport) 
					{	
						IList<global::EvdeFen.Sql.SQLWarning> slist = ((global::EvdeFen.Sql.IWarningsSupport)tempConnection).GetWarnings();
						if (slist != null)
						{
							resultList.AddRange(slist);              
						}
					}
					// Advances along the chain until GetNext returns null.
					tempConnection = tempConnection.GetNext();
				}
			}

			return resultList;
		}

		/// <summary>
		/// Clear all accessed Warnings in Command level
		/// </summary>
      public void ClearWarnings()
		{
			// Clears warnings on the same chain that GetWarnings reads.
			global::EvdeFen.Sql.Connection connection = this.Connection.GetConnection();
			if (connection != null) {
				global::EvdeFen.Sql.IDataAccess tempConnection = connection.GetInnerDataAccess();

				while (tempConnection != null)
				{
					if (tempConnection is global::EvdeFen.Sql.IWarningsSupport) 
					{	
						((global::EvdeFen.Sql.IWarningsSupport)tempConnection).ClearWarnings();
					}
					tempConnection = tempConnection.GetNext();
				}
			}
		}

	internal override global::EvdeFen.Sql.SqlParser GetSqlParser(string commandText)
	{
		// The exact text is the cache key, so letter case is kept.
		string lowerCaseCommandText = commandText;
		if (_sqlParsers.ContainsKey(lowerCaseCommandText))
		{
			return _sqlParsers.Get(lowerCaseCommandText);
		}

		// On a miss the text is parsed once and stored, and the stored entry is read back and
		// returned.
		_sqlParsers.Put(lowerCaseCommandText, global::EvdeFen.Sql.SqlParser.Parse(commandText));

		return _sqlParsers.Get(lowerCaseCommandText);
	}
    
	/// <summary>
	/// Replaces Parameters with the procedure's parameters from the ProcedureParameters schema,
	/// using CommandText as the restriction, so the text must be the procedure name.
	/// </summary>
	internal void FillDeriveParameters()
	{
		string commandText = CommandText;
		if (String.IsNullOrEmpty(commandText))
			throw global::EvdeFen.Sql.ErrorBuilder.Build(500, global::EvdeFen.Sql.ErrorBuilder.Format("{0} property has not been initialized", "CommandText"));

		try
		{
			// Existing parameters are removed first, so on a schema failure the collection may be
			// left empty or partly filled.
			this.parameters.Clear();

			ExchangeConnection connection = this.Connection;
			DataTable parameterTable = connection.GetSchema(global::EvdeFen.Sql.SchemaNames.ProcedureParameters, new string[] { commandText });

			foreach (DataRow row in parameterTable.Rows)
			{
				String name = row["PARAMETER_NAME"] as String;
				DbType dataType = global::EvdeFen.Sql.Data.ToDbType(row["DATA_TYPE"] as Type);

				ExchangeParameter param = new ExchangeParameter(name, dataType);

				ParameterDirection parameterDirection = ParameterDirection.Input;
				// Only OUT and INOUT, in any letter case, change the direction; IN, any other mode
				// or a null mode stays Input.
				String mode = row["PARAMETER_MODE"] as String;
				if (mode != null)
				{
					StringComparison comparisonType = StringComparison.InvariantCultureIgnoreCase;
					if (mode.Equals("OUT", comparisonType))
					{
						parameterDirection = ParameterDirection.Output;
					}
					else if (mode.Equals("INOUT", comparisonType))
					{
						parameterDirection = ParameterDirection.InputOutput;
					}
				}

				param.Direction = parameterDirection;

				this.parameters.Add(param);
			}
		}
		catch (Exception ex) {
		   // Any failure, including the schema call, is rethrown through ErrorBuilder.
		   throw global::EvdeFen.Sql.ErrorBuilder.Build(ex);
		}
	}

    /// <summary>
    /// Converts each ADO.NET parameter into a QueryParameter, in collection order, with a numeric
    /// direction, a normalized value and a data type.
    /// </summary>
    internal override global::EvdeFen.Sql.QueryParameterCollection DeriveParameters()
	{
		global::EvdeFen.Sql.QueryParameterCollection collection = new global::EvdeFen.Sql.QueryParameterCollection();
		foreach (ExchangeParameter p in Parameters)
        {
           // Input maps to 0, Output to 1, InputOutput to 2; ReturnValue and any other direction
           // fall to the default and also get 1.
           int paramDir = 1;
           switch (p.Direction) {
              case ParameterDirection.Input:
                 paramDir = 0;
                 break;
              case ParameterDirection.InputOutput:
                 paramDir = 2;
                 break;
              case ParameterDirection.Output:
                 paramDir = 1;
                 break;
              default:
                 paramDir = 1;
                 break;
            }

	       object value = p.Value;
	       if (p.Value is DateTime) {
	            DateTime dt = (DateTime)p.Value;
                if (this.Connection != null) {
	                        bool m_timeZoneAware = this.Connection.GetConnection().m_settings.m_timeZoneAware;
	                      // With time-zone awareness on, a Local or Unspecified value becomes UTC;
	                      // with it off, a UTC value becomes local time. For example, a Local
	                      // 10:00 value at UTC+2 is sent as 08:00 UTC when awareness is on.
	                      if (m_timeZoneAware && dt.Kind != DateTimeKind.Utc) {
	                            dt = dt.ToUniversalTime();
	                        } else if (!m_timeZoneAware && dt.Kind == DateTimeKind.Utc) {
	                            dt = dt.ToLocalTime();
	                        }
                    }
                    value = new global::EvdeFen.Sql.Date(dt);
            } else if (p.Value is TimeSpan) {
				TimeSpan ts = (TimeSpan)p.Value;
				// A TimeSpan is sent as a Date built from its ticks; 1 hour 30 minutes gives
				// 54,000,000,000 ticks.
				value = new global::EvdeFen.Sql.Date(ts.Ticks);
			} else if (p.Value == DBNull.Value) {
				// DBNull is sent as null, and a null value keeps the Object data type below.
				value = null;
			}

            int paramDataType = (int)DbType.Object;
            if (value != null) {
	          // An explicit DbType wins; DbType.Object means the type is inferred from the
	          // converted value, so a DateTime parameter is typed from the Date wrapper, not
	          // DateTime.
	          paramDataType = (int)(p.DbType == DbType.Object ? global::EvdeFen.Sql.Data.ToDbType(value.GetType()) : p.DbType);
            }

            global::EvdeFen.Sql.QueryParameter par = new global::EvdeFen.Sql.QueryParameter(p.GetName(), paramDataType, paramDir, value);

            // Each parameter gets the preferred date formats from the current options, or none
            // when they are not configured.
            par.SetPreferredDateFormats(global::EvdeFen.Sql.DbOptionsProvider.Current.GetConfigAsStringArray(global::EvdeFen.Sql.DbOptions.PreferredDateFormats, new string[0]));

            collection.Add(par);
        }

        return collection;
	}

      /// <summary>
      /// Creates a copy of this command.
      /// </summary>
      object ICloneable.Clone() {
         return new ExchangeCommand(this);
      }

    /// <summary>
    /// Makes _adoStatement match CommandText and the current connection, opening or initializing
    /// the connection if needed; every execution path calls it first.
    /// </summary>
    private void VerifyConnectionPresentAndOpen() {
		if (Connection == null) {
			// A command without a connection fails with error 240 before any statement is built.
			throw global::EvdeFen.Sql.ErrorBuilder.Build(240);
		}

		global::EvdeFen.Sql.StatementFactory statementFactory;
		global::EvdeFen.Sql.Connection connection = Connection.GetConnection();
		if (connection == null || !connection.IsOpen())
		{
		   // With no inner connection, or a closed one, the statement is built against the shared
		   // default connection.
		   connection = DEFAULT_CONNECTION;
		   statementFactory = connection.GetStatementFactory();
		}
		else
		{
		   statementFactory = Connection.GetStatementFactory();
		}

		if (_adoStatement == null) {
           _adoStatement = statementFactory.CreateStatement(connection, _commandType, _commandText);          
        }
        else {
           if (_adoStatement.GetQuery().GetOriginal() != _commandText) {
		      _adoStatement.Close();
              _adoStatement = statementFactory.CreateStatement(connection, _commandType, _commandText);               
           } else if (_adoStatement.GetConnection() != connection)
           {
   		       _adoStatement.SetConnection(connection);
           }
       }

		int connectionBehavior = _adoStatement.GetConnectionBehavior();
		if (!connection.IsOpen()) {
		   // When bit value 2 is set in the statement's connection behavior the connection is
		   // opened, otherwise only initialized.
		   if ((connectionBehavior & 2) > 0) {   
		        Connection.Open();
		   } else { 
		        Connection.Initialize();
		   }
		   // After opening, the statement is rebound to the now-live connection, its query and
		   // command type are set again, and it is prepared again.
		   _adoStatement.SetConnection(Connection.GetConnection());     
		   _adoStatement.SetQuery(_adoStatement.GetQuery());
		   _adoStatement.SetCommandType(_adoStatement.GetCommandType());
		   _adoStatement.Prepare();
		}

		// When bit value 4 is set, the connection commits before execution proceeds.
		if ((connectionBehavior & 4) > 0) {
		    Connection.Commit();
		}
	}

	/// <summary>
	/// Attached only for CommandBehavior.CloseConnection; closing the reader closes both the
	/// statement and the connection.
	/// </summary>
	private void OnDataReaderClosed(object sender, EventArgs e)
	{
		if (_adoStatement != null) {
				    _adoStatement.Close();
		}
		if (Connection != null) {
			Connection.Close();
		}
	}

	private void OnSPOutputResultFetched(Object sender, EventArgs e)
	{
		// The sender must be the procedure result set; another sender type makes this cast throw.
		global::EvdeFen.Sql.ISPResultSet outResultSet = (global::EvdeFen.Sql.ISPResultSet) sender;
		if (this.parameters != null) {
			foreach (ExchangeParameter param in this.parameters)
			{
				if (param.Direction == ParameterDirection.Output || param.Direction == ParameterDirection.InputOutput || param.Direction == ParameterDirection.ReturnValue) 
				{
					try {
						// Output, InputOutput and ReturnValue parameters are read by name; a
						// failed read is ignored and leaves that parameter's previous value.
						param.Value = outResultSet.GetOutputValue(param.GetName(), -99);
					}
					catch(Exception) 
					{}
				}
			}
		}
	}
 }
}
