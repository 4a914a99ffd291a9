/*
 * Implements an ADO.NET command for the Facebook connector. It holds text, type, transaction and
 * parameters, and lazily builds or reuses an internal statement in VerifyConnectionPresentAndOpen.
 * At execution, DeriveParameters converts the user parameters into query parameters, and the
 * statement's result set is either wrapped in a FacebookDataReader or reduced to an affected-row
 * count. The Begin/End methods run the synchronous paths through stored delegates and share one
 * pending flag, so only one asynchronous call can be started at a time. Output parameter values
 * are copied back when a result set raises its changed event.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Data.Common;
using System.Collections.Generic;
using System.Security;

using EvdeFen.Sql;
using FacebookConnector;

namespace System.Data.CData.Facebook {
	[Designer("System.Data.CData.Facebook.FacebookCommandDesigner, System.Data.CData.Facebook.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	public class FacebookCommand : ProviderCommandBase, IDbCommand, IDisposable, ICloneable {
		[Editor(typeof(AboutFacebookConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Description("Information about the component. Click to visit the product web page.")]
		[DefaultValue("CData ADO.NET Provider for Facebook 2019 - www.adoprovider.example")]
		[ParenthesizePropertyName(true)]
		public string About {
			get {
				return "CData ADO.NET Provider for Facebook 2019 [Build 7285]";
			}
			// The setter discards any value, so About always reads back the fixed build string.
			set {}
		}
		FacebookConnection providerfacebookConnection = null;
		/// <summary>
		/// Created lazily by Prepare or VerifyConnectionPresentAndOpen, and closed and recreated
		/// whenever CommandText no longer matches the statement's original query text.
		/// </summary>
		private AdoStatement _adoStatement = null;
		internal UpdateRowSource updatedRowSource = UpdateRowSource.None;
		private FacebookTransaction transaction = null;
		private	FacebookParameterCollection parameters = new FacebookParameterCollection();

		private bool _designTimeVisible = true;
		private string _commandText = "";
		private int _commandTimeout = 60;
		/// <summary>
		/// Kept as an int because statement creation takes the command type as an int.
		/// </summary>
		private int _commandType = (int)CommandType.Text;

		public FacebookCommand() : this(null, (FacebookConnection)null) { }

		public FacebookCommand(string commandText) : this(commandText, (FacebookConnection)null) { }

		/// <summary>
		/// The copy shares the source's connection and transaction but adds a clone of each
		/// parameter, so the two commands do not hold the same parameter objects.
		/// </summary>
		public FacebookCommand(FacebookCommand cmd) : this(cmd.CommandText, cmd.Connection) {
             CommandTimeout = cmd.CommandTimeout;
             CommandType = cmd.CommandType;
             DesignTimeVisible = cmd.DesignTimeVisible;
             Transaction = cmd.Transaction;
             UpdatedRowSource = cmd.UpdatedRowSource; 
		
		     foreach(FacebookParameter p in ((FacebookParameterCollection)cmd.Parameters)){				
			    Parameters.Add(((FacebookParameter)p).Clone());
		     }
		}

		public FacebookCommand(string commandText, FacebookConnection connection) : this(commandText, connection, (FacebookTransaction)null) {}

		public FacebookCommand(string commandText, FacebookConnection connection, FacebookTransaction transaction) {
 			// Every other constructor chains to this one, so each instance gets its own parser
 			// cache.
 			_sqlParsers = new SqlParserCache<string, global::EvdeFen.Sql.SqlParser>();
			Connection = connection;
			CommandText = commandText;
			Transaction = transaction;
		}

		public override string CommandText {
			get { return _commandText; }
			set { _commandText = value; }
		}

		protected override DbConnection DbConnection {
			get { return providerfacebookConnection; }
			// The cast throws InvalidCastException if a connection of another provider type is
			// assigned through the base DbCommand.
			set { providerfacebookConnection = (FacebookConnection) value; }
		}

		public FacebookConnection Connection {
			get { return providerfacebookConnection; }
			set { providerfacebookConnection = value; }
		}

		public override int CommandTimeout {
			get { return _commandTimeout; }
			set { _commandTimeout = value; }
		}

		public override CommandType CommandType {
			get { return (CommandType) _commandType; }
			set { _commandType = (int) value; }
		}

		protected override DbParameterCollection DbParameterCollection {
			get { return Parameters;}
		}

		public FacebookParameterCollection Parameters{
			get { return parameters; }
		}

		[EditorBrowsable(EditorBrowsableState.Never), DesignOnly(true), Browsable(false), DefaultValue(true)]
		public override bool DesignTimeVisible {
			get { return _designTimeVisible; }
			set { _designTimeVisible = value; }
		}

		protected override DbTransaction DbTransaction {
			get { return Transaction; }
			set { Transaction = (FacebookTransaction)value;}
		}

        public FacebookTransaction Transaction {
			get { return transaction;}
			set { transaction = value;}
		}

		public override UpdateRowSource UpdatedRowSource {
			get { return updatedRowSource; }
			set { updatedRowSource = value; }
		}

		public override void Cancel() {
		}

		protected override DbParameter CreateDbParameter() {
			return new FacebookParameter();
		}

		public new FacebookParameter CreateParameter() {
			return new FacebookParameter();
		}
		

        public override int ExecuteNonQuery() {
			return ExecuteNonQuery(CommandBehavior.Default);
		}
       
		public override object ExecuteScalar() {
				// Returns the first column of the first row, or null when the reader has no rows.
				// The reader is disposed even when reading throws.
				VerifyConnectionPresentAndOpen();
				DbDataReader reader = ExecuteReader();
				try{
					return reader.Read()? (reader.GetValue(0)) : null;
				}
				finally{
					if(reader != null) reader.Dispose();
				}
		}
		

        public IAsyncResult BeginExecuteNonQuery() {
			return BeginExecuteNonQuery(CommandBehavior.Default, null, null);
		}

		public IAsyncResult BeginExecuteNonQuery(AsyncCallback callback, object state) {
			return BeginExecuteNonQuery(CommandBehavior.Default, callback, state);
		}

		public int EndExecuteNonQuery(IAsyncResult asyncResult) {
			int result;
			// The flag is cleared before EndInvoke, which waits for the call to finish and
			// rethrows any exception it raised.
			lock (SyncObject) {
                _pendingAsyncRequest = false;
			}
			result =_nonQueryEvent.EndInvoke(asyncResult);
			return result;
		}

        // Overriden method
		protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) {
			return ExecuteDataReader(behavior); 
		}

		private FacebookDataReader ExecuteDataReader(CommandBehavior behavior){
			VerifyConnectionPresentAndOpen();
			try{
				FacebookDataReader fdr = null;
				// With CloseConnection, closing the reader runs OnDataReaderClosed, which closes
				// both the statement and the connection. Otherwise a null handler is attached,
				// which adds nothing to the event.
				EventHandler evtHandler = ((behavior & CommandBehavior.CloseConnection) != 0) ? new EventHandler(OnDataReaderClosed) : null;				
				_adoStatement.SetCommandBehavior(DataTypeConverter.GetSQLCommandBehavior(behavior));

			    string sTableAlias;
			    // Uses the provider's default alias when the statement has no table reference.
			    if (_adoStatement.GetTableReference() == null) {
			    	sTableAlias = ProviderDefaults.DefaultTableAlias;
			   	}
      			else {
            		sTableAlias = _adoStatement.GetTableReference().GetAlias();
            	}
				// Parameters are converted here at execution time, so changes made after Prepare
				// are still picked up.
				fdr = new FacebookDataReader(_adoStatement.GetResultSet(DeriveParameters()), sTableAlias, DataTypeConverter.GetSQLCommandBehavior(behavior));
		
				// Lets output and return parameters receive their values when a result set
				// changes.
				fdr.AddResultSetChangedHandler(new EventHandler(OnSPOutputResultFetched));
				
				fdr.Closed += evtHandler;

				fdr.SetTypeExtension(Connection.GetSession().GetTypeExtension());
				fdr.AdvanceResultSet();
				return fdr;
			}
			catch (Exception e) {
				// Any failure is rethrown as a provider exception that carries the original
				// message and keeps the original exception as its inner exception.
				throw ErrorMessages.BuildException(500, MessageFormatter.Format("Could not execute the specified command: {0}", new object[] { e.Message }), e);
			}
		}

		private int ExecuteNonQuery(CommandBehavior behavior){
			VerifyConnectionPresentAndOpen();
			try{
				_adoStatement.SetCommandBehavior(DataTypeConverter.GetSQLCommandBehavior(behavior));
				global::EvdeFen.Sql.IResultSet resultSet = _adoStatement.GetResultSet(DeriveParameters());
				if (resultSet != null) {
					// Returns the result set's affected-row count, or 0 when the statement
					// produced no result set.
					return resultSet.GetRowsAffected();
				} else {
					return 0;
				}
			}
			catch (Exception e) {
				throw ErrorMessages.BuildException(500, MessageFormatter.Format("Could not execute the specified command: {0}", new object[] { e.Message }), e);
			}
			finally{
				// Runs on both success and failure, but closes the statement only when it holds no
				// result set.
				if (_adoStatement.GetResultSet() == null) _adoStatement.Close();
			}
		}

        private object SyncObject = new object();	
        private bool _pendingAsyncRequest = false;
        private NonQueryEventHandler _nonQueryEvent;
		/// <summary>
		/// The check and the set happen under one lock, so two concurrent Begin calls cannot both
		/// pass. The nonquery and reader paths share this flag, so a pending call of either kind
		/// blocks the other.
		/// </summary>
		private IAsyncResult BeginExecuteNonQuery(CommandBehavior behavior, AsyncCallback callback, object state) {
			lock (SyncObject) {
        		if (_pendingAsyncRequest) {
	                throw ErrorMessages.CreateExceptionWithText(500,
    	                    MessageFormatter.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.",
        	                new object[] { "" })
	                );
    	        }
	            _pendingAsyncRequest = true;
			}
			// The delegate is stored in a field so that EndExecuteNonQuery can call EndInvoke on
			// the same instance.
			_nonQueryEvent = new NonQueryEventHandler(ExecuteNonQuery);
			return _nonQueryEvent.BeginInvoke(behavior, callback, state);
		}

        public new FacebookDataReader ExecuteReader() {
            // Closes a still-open reader from this command before starting a new one, so these
            // overloads leave at most one of this command's readers open.
            if (CurrentReader != null && !CurrentReader.IsClosed) {
                CurrentReader.Close();
            }
            CurrentReader = base.ExecuteReader();
            // The cast requires the base call to produce a FacebookDataReader.
            return (FacebookDataReader)CurrentReader;
		}

        public new FacebookDataReader ExecuteReader(CommandBehavior behavior){
            if (CurrentReader != null && !CurrentReader.IsClosed) {
                CurrentReader.Close();
            }
            CurrentReader = base.ExecuteReader(behavior);
            return (FacebookDataReader)CurrentReader;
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

        private ReaderQueryEventHandler _readerQueryEvent;
		public IAsyncResult BeginExecuteReader(AsyncCallback callback, object state, CommandBehavior behavior) {
			lock (SyncObject) {
        		if (_pendingAsyncRequest) {
	                throw ErrorMessages.CreateExceptionWithText(500,
    	                    MessageFormatter.Format("The command execution cannot proceed due to a pending asynchronous operation already in progress.",
        	                new object[] { "" })
	                );
    	        }
	            _pendingAsyncRequest = true;
			}
			// Goes through the public ExecuteReader, so the asynchronous path also closes any
			// previous reader.
			_readerQueryEvent = new ReaderQueryEventHandler(ExecuteReader);
			return _readerQueryEvent.BeginInvoke(behavior, callback, state);
		}

		public FacebookDataReader EndExecuteReader(IAsyncResult asyncResult) {
			FacebookDataReader result;
			lock (SyncObject) {
                _pendingAsyncRequest = false;
			}
			result = _readerQueryEvent.EndInvoke(asyncResult);
			return result;
		}
		

        public override void Prepare() {
			// Returns without doing anything when there is no open connection. The statement is
			// then built later, on execution.
			if (Connection == null || Connection.State != ConnectionState.Open) {
				return;
			}
			if (_adoStatement == null) {
				_adoStatement = providerfacebookConnection.CreateStatement((int) CommandType, CommandText);
			} else if (_adoStatement.GetQuery().GetOriginal() != CommandText) {
				_adoStatement.Close();
				_adoStatement = providerfacebookConnection.CreateStatement((int) CommandType, CommandText);
			}
			_adoStatement.Prepare();
		}
		public void BuildParameters() {}

		/// <summary>
		/// Walks the chain of data-access links, starting from the session's next link, and gathers
		/// the warnings of each link that implements IWarningsSupport. Returns an empty list when
		/// the session is null.
		/// </summary>
		public List<SQLWarning> GetWarnings() {
            List<SQLWarning> allWarnings = new List<SQLWarning>();

            ConnectionSession session = Connection.GetSession();

            if (session != null) {
                IDataAccess next = session.GetNext();

                while (next != null) {
                    if (next is IWarningsSupport) {
                        List<SQLWarning> l = (List<SQLWarning>)((IWarningsSupport)next).GetWarnings();
                        if (l != null)
                            allWarnings.AddRange(l);
                    }

                    next = next.GetNext();
                }
            }

            return allWarnings;
		}

		/// <summary>
		/// Walks the same chain as GetWarnings and clears the warnings on each link that supports
		/// them.
		/// </summary>
		public void ClearWarnings() {
            ConnectionSession session = Connection.GetSession();

            if (session != null){
                IDataAccess next = session.GetNext();

                while (next != null) {
                    if (next is IWarningsSupport){
                        ((IWarningsSupport)next).ClearWarnings();
                    }

                    next = next.GetNext();
                }
            }
		}
		
        private SqlParserCache<String, global::EvdeFen.Sql.SqlParser> _sqlParsers;
		internal override global::EvdeFen.Sql.SqlParser GetSqlParser(String commandText) {
			// The cache key is the exact command text, so texts that differ only in case are
			// parsed separately.
			String cacheKey = commandText;
			
			// Parses a command text once per distinct text. On a miss, the parser is stored and
			// then read back from the cache.
			if (_sqlParsers.ContainsKey(cacheKey)) {
				return _sqlParsers.Get(cacheKey);
			}
			else {
				_sqlParsers.Set(cacheKey, global::EvdeFen.Sql.SqlParser.Parse(commandText));
				return _sqlParsers.Get(cacheKey);
			}
		}

		/// <summary>
		/// Rebuilds the parameter collection from the ProcedureParameters schema for CommandText.
		/// PARAMETER_MODE "OUT" or "INOUT" (any case) maps to Output or InputOutput. Any other
		/// mode, including null or "IN", becomes Input.
		/// </summary>
		internal	void FillDeriveParameters(){
			string name = CommandText;
			if (string.IsNullOrEmpty (name)) {
				throw ErrorMessages.CreateExceptionWithText(500, MessageFormatter.Format( "{0} property has not been initialized", new object[] { "CommandText" }));
			}
			try {
				// The collection is cleared before the schema is fetched, so a failing GetSchema
				// leaves the command with no parameters.
				parameters.Clear();
				DataTable schemaTable = Connection.GetSchema(SchemaCollectionNames.ProcedureParameters, new string[] { name });
				foreach (DataRow row in schemaTable.Rows) {
					string sName = row["PARAMETER_NAME"] as string;
					DbType typeCode = DataTypeConverter.GetDbType(row["DATA_TYPE"] as Type);

					FacebookParameter parameter = new FacebookParameter(sName, typeCode);

					string smode = row["PARAMETER_MODE"] as string;
					ParameterDirection direction = ParameterDirection.Input;
					if (smode != null) {
						if (smode.Equals ("OUT", StringComparison.InvariantCultureIgnoreCase)) {
							direction = ParameterDirection.Output;
						} else if (smode.Equals("INOUT", StringComparison.InvariantCultureIgnoreCase)) {
							direction = ParameterDirection.InputOutput;
						}
					}
					parameter.Direction = direction;            
					parameters.Add(parameter);
				}
			} catch (Exception e) {
				throw ErrorMessages.UnwrapException(e);
			}
		}

		/// <summary>
		/// Builds a fresh collection on every call, so the internal statement never keeps
		/// references to the user's parameter objects.
		/// </summary>
		internal	override global::EvdeFen.Sql.QueryParameterCollection DeriveParameters(){
			global::EvdeFen.Sql.QueryParameterCollection paramList = new global::EvdeFen.Sql.QueryParameterCollection();
		
			foreach (FacebookParameter param in Parameters) {
				int paramMode = 1;
				// Input maps to mode 0, InputOutput to 2, and Output and every other direction
				// (for example ReturnValue) to 1.
				switch(param.Direction){
					case ParameterDirection.Input:
						paramMode = 0;
						break;
					case ParameterDirection.InputOutput:
						paramMode = 2;
						break;
					case ParameterDirection.Output:
						paramMode = 1;
						break;
					default:
						paramMode = 1;
						break;
				}
				
				Object paramValue = param.Value;
				if (param.Value is DateTime) {
					DateTime dt = (DateTime)param.Value;

					// With UseLocalTime set, non-UTC values are converted to UTC: local 10:00 at
					// UTC+2 becomes 08:00 UTC. Without it, UTC values are converted to local time.
					// With no connection, the value is passed unchanged.
					if (Connection != null) {
                        var useLocalTime = Connection.GetSession().Properties.UseLocalTime;
                        if (useLocalTime && dt.Kind != DateTimeKind.Utc) {
                            dt = dt.ToUniversalTime();
                        }
                        else if (!useLocalTime && dt.Kind == DateTimeKind.Utc) {
                            dt = dt.ToLocalTime();                            
                        }
                    }

					paramValue = new ProviderDateTime(dt);
				}
				else if(param.Value is TimeSpan) {
					var ts = (TimeSpan)param.Value;
					// A TimeSpan is passed as its tick count: 1 h 30 min becomes 54,000,000,000
					// ticks.
					paramValue = new ProviderDateTime(ts.Ticks);
				}
				else if(param.Value == DBNull.Value) {
					// DBNull becomes null, which also leaves the parameter type as Object below.
					paramValue = null;
				}

                int paramType = (int)DbType.Object;
				
				if (paramValue != null) {
						// An explicit DbType wins. For Object, the type is inferred from the
						// converted value's runtime type, which for dates and times is
						// ProviderDateTime rather than DateTime.
						paramType = (int)((param.DbType == DbType.Object) ? DataTypeConverter.GetDbType(paramValue.GetType()) : param.DbType);
				}

				global::EvdeFen.Sql.QueryParameter internalParam = new global::EvdeFen.Sql.QueryParameter(param.GetUnprefixedName(), paramType, paramMode, paramValue);

                // Set preferred date formats (if any) on the QueryParameter
                internalParam.SetPreferredDateFormats(ConnectorConfiguration.optionBuilder.GetConfigAsStringArray(global::EvdeFen.Sql.DbOptions.PreferredDateFormats, new string[] { }));

				paramList.Add(internalParam);
			}
			return paramList;
		}

		Object ICloneable.Clone() {
			return new FacebookCommand(this);
		}

		/// <summary>
		/// Throws when no connection is assigned. If the session is missing or disconnected, the
		/// statement is created through the shared default connection's factory, so it exists
		/// before the real session is connected.
		/// </summary>
		private void VerifyConnectionPresentAndOpen(){
            if (Connection == null) {
				throw ErrorMessages.CreateException(240);
            }

            StatementFactory statementFactory;
            ConnectionSession session = Connection.GetSession();
            if(session == null || !session.IsConnected()) {
                session = DEFAULT_CONNECTION;
                statementFactory = session.GetStatementFactory();
            }
            else {
                statementFactory = Connection.GetStatementFactory();
            }

			if(_adoStatement == null){
				_adoStatement = statementFactory.CreateStatement(session, _commandType, _commandText);
			}
			else if(_adoStatement.GetQuery().GetOriginal() != _commandText){
				_adoStatement.Close();
				_adoStatement = statementFactory.CreateStatement(session, _commandType, _commandText);
			}
			else if(_adoStatement.GetOwnerConnection() != session)
			{
				_adoStatement.SetOwnerConnection(session);
			}
			
			int requisiteFlags = _adoStatement.GetRequestFlags();
			
			// Opens the connection when bit 2 of the statement's request flags is set, and only
			// initializes it otherwise. The statement is then rebound to the connection's session,
			// and its query, command type and parameters are reset.
			if (!session.IsConnected()) {
				if ((requisiteFlags & 2) > 0) {
					Connection.Open();
				} else {
					Connection.Initialize();
				}

				_adoStatement.SetOwnerConnection(Connection.GetSession());
				_adoStatement.SetQuery(_adoStatement.GetQuery());
				_adoStatement.SetCommandType(_adoStatement.GetCommandType());
				_adoStatement.ResetParameters();
			}
			// Validates the license on the connection only when bit 4 of the request flags is set.
			if ((requisiteFlags & 4) > 0) {
				Connection.ValidateLicense();
			}
		}

		private delegate int NonQueryEventHandler(CommandBehavior behavior);
		private delegate FacebookDataReader ReaderQueryEventHandler(CommandBehavior behavior);
		/// <summary>
		/// Attached only for readers opened with CommandBehavior.CloseConnection.
		/// </summary>
		private void OnDataReaderClosed(object sender, EventArgs e) {
			if (_adoStatement != null) {
				_adoStatement.Close();
			}			
			if (Connection != null) {    
				Connection.Close();
			}
		}
	

		/// <summary>
		/// Copies values into Output, InputOutput and ReturnValue parameters by unprefixed name. A
		/// lookup that throws is ignored, which leaves that parameter unchanged without stopping
		/// the others.
		/// </summary>
		private void OnSPOutputResultFetched(object sender, EventArgs e) {
			global::EvdeFen.Sql.ISPResultSet rs = ((global::EvdeFen.Sql.ISPResultSet)sender);
            if (parameters != null)
            {
                foreach (FacebookParameter param in parameters)
                {
                    if ((param.Direction == ParameterDirection.Output) ||
                        (param.Direction == ParameterDirection.InputOutput) ||
                        (param.Direction == ParameterDirection.ReturnValue))
                    {
                        try
                        {
                            param.Value = rs.GetOutputValue(param.GetUnprefixedName(), -99);
                        }
                        catch (Exception) { }
                    }
                }
			}
        }

		/// <summary>
		/// One instance is shared by all commands and is used only while a command's own session is
		/// absent or disconnected.
		/// </summary>
		private static DefaultProviderConnection DEFAULT_CONNECTION = new DefaultProviderConnection(ProviderSettings.FrameworkDescription);
	}
}
