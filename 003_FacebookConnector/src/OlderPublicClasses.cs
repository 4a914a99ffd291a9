/*
 * Supplies the ADO.NET command layer of the provider and its helpers. FacebookCommand holds
 * command text, parameters and a connection. On execution it opens the connection if needed,
 * parses the text once into cached statements, packs the parameters into a new CommandContext and
 * hands both to a FacebookDataReader, the one path that ExecuteNonQuery and ExecuteScalar also
 * use. ErrorFactory3 builds FacebookException instances whose message is prefixed with the numeric
 * code in brackets, and the code survives serialization. FacebookCommandBuilder adds bracket
 * quoting, "@" parameter names and schema lookup for DbCommandBuilder, while the remaining classes
 * are design-time editors, a password converter and internal subclasses with empty constructors.
 */
using System;
using System.Data;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Globalization;
using System.Threading;
using System.Security.Cryptography;
using System.Diagnostics;
using System.Drawing.Design;
using System.IO.Compression;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Runtime.Serialization;
using System.CodeDom.Compiler;
using System.Management;

namespace FacebookConnector {


  //----------------------------------------------------------------
  //-------------------------- DESIGN-TIME -------------------------
  //----------------------------------------------------------------

  // Editor
  [System.Runtime.InteropServices.ComVisible(false)]
  public class AboutFacebookConnectionTypeEditor2 : UITypeEditor {
    /// <summary>
    /// Builds a product-page URL from a letter derived from codeIndex, a node id from
    /// ProductInfo.y() and the serial produced by LicenseValidator.t, then opens it and returns the
    /// fixed about string as the edited value. Any exception from LicenseValidator.t is swallowed,
    /// so the page is still launched with whatever codeIndex and serial held when the call failed
    /// (initially 0 and null).
    /// </summary>
    public object LaunchProductPage(int productCode, ITypeDescriptorContext context, IServiceProvider provider, object value) 
    {
      int codeIndex = 0;
      string serial = null;

      try {
        serial = LicenseValidator.t(productCode, null, ref codeIndex, ref serial, false);
      } catch (Exception) {}

      // The index is turned into a letter by offsetting from 'A': 0 gives 'A' and 2 gives 'C'.
      char code = (char) ('A' + codeIndex);
      string url = "http://www.provider.example/about/?prod=RBN15A";
      // String concatenation treats a null serial as empty, so a failed lookup ends the URL with
      // "&sno=" and nothing after it.
      url = url + "&code=" + code + 
        "&bld=6017" + 
        "&nodeid=" + ProductInfo.y() +
        "&sno=" + serial;
      System.Diagnostics.Process.Start(url);

      // The returned object becomes the property's new value in the designer, so the edited
      // property always receives this fixed text.
      object result = "CData ADO.NET Provider for Facebook 2015 [Build 6017]";
      return result;
    }

    // Return editor style
    public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) 
    {
      // Modal is reported only when a real instance is being edited, which makes a property grid
      // show the ellipsis button; with no context it defers to the base editor's style.
      if (context != null && context.Instance != null) 
        return UITypeEditorEditStyle.Modal;    
      else
        return base.GetEditStyle(context);        
    }
  }
  #pragma warning restore 109 
  /// <summary>
  /// Central factory for FacebookException; every method goes through the exception constructor,
  /// which adds the "[code] " prefix, so callers never format codes themselves.
  /// </summary>
  internal static class ErrorFactory3 {
    /// <summary>
    /// Looks up the text for a known code; an unlisted code gives an empty message, so
    /// FromCode(999) yields just "[999] ".
    /// </summary>
    public static System.Data.CData.Facebook.FacebookException FromCode(int code)
    {
      System.Data.CData.Facebook.FacebookException result = new System.Data.CData.Facebook.FacebookException(code, ErrorFactory3.GetErrorMessage(code));
      return result;
    }

    public static System.Data.CData.Facebook.FacebookException FromCodeAndMessage(int code, string message)
    {
      System.Data.CData.Facebook.FacebookException result = new System.Data.CData.Facebook.FacebookException(code, message);
      return result;
    }
    /// <summary>
    /// Wraps any exception as code 500, copying its message and keeping it as the inner exception
    /// so the original stack trace stays reachable.
    /// </summary>
    public static System.Data.CData.Facebook.FacebookException FromException(Exception ex)
    {
      System.Data.CData.Facebook.FacebookException result = new System.Data.CData.Facebook.FacebookException(500, ex.Message, ex);
      return result;
    }

    /// <summary>
    /// Only the codes listed below have text. Any other code, including the 500 used by the other
    /// factory methods, maps to an empty string, which is why those paths pass their own message.
    /// </summary>
    public static string GetErrorMessage(int code)
    {
      string msg;
      switch (code)
      {
        case 101: // Timeout exception
          msg = "The command could not be executed within the specified timeout.";
          break;
        case 240: // No connection specified
          msg = "You must specify a connection object before executing the command.";
          break;
        case 201: // Connection is already closed
          msg = "Cannot execute a command on a closed connection.";
          break;
        case 200: // Connection is already open
          msg = "The connection is already open.";
          break;
        case 301:
          msg = "Cannot access values on result set without calling Read() at least once.";
          break;
        case 300:
          msg = "Cannot read a closed data reader.";
          break;
        case 302:
          msg = "Cannot read past the last record in the result set.";
          break;
        case 450:
          msg = "The specified command cannot be executed when offline.";
          break;
        case 401:
          msg = "This method or property cannot be called on Null values.";
          break;
        default:
          msg = ""; 
          break;
      }

      return msg;
    }

  }
}

namespace System.Data.CData.Facebook {
  #pragma warning restore 109 
  /// <summary>
  /// Database exception that carries a numeric code next to its message; the code lives in its own
  /// field and is written to serialization data so it survives a round-trip.
  /// </summary>
  [System.Serializable]
  public class FacebookException : System.Data.Common.DbException {
    internal int code;

    /// <summary>
    /// The stored message is "[code] message", e.g. code 240 produces "[240] You must specify a
    /// connection object before executing the command."
    /// </summary>
    public FacebookException(int code, string message) : base("[" + code + "] " + message)
    {
      this.code = code;
    }

    public FacebookException(int code, string message, Exception innerException) : base("[" + code + "] " + message, innerException)
    {
      this.code = code;
    }

    /// <summary>
    /// Deserialization constructor; it reads the "code" entry that GetObjectData writes, so the two
    /// must keep using the same key.
    /// </summary>
    protected FacebookException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext ctxt) : base(info, ctxt)
    {
      code = (int) info.GetValue("code", typeof(int));
    }

    /// <summary>
    /// The code is added before the base call writes the standard exception fields; the LinkDemand
    /// restricts direct callers to those holding serialization-formatter permission.
    /// </summary>
    [System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Flags=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)]
    public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
    {
      info.AddValue("code", code);
      base.GetObjectData(info, context);
    }
  }
}

namespace FacebookConnector {

  #pragma warning restore 109 
  /// <summary>
  /// KeyBytes is static, so one array is shared by every instance and by code that never creates
  /// one.
  /// </summary>
  internal class ProviderKeyHolder : DataProviderBase {
    internal static byte[] KeyBytes;

    public ProviderKeyHolder()
    {
    }
  }



  #pragma warning restore 109 
  internal class ParameterSerializer : ProviderSchemaBase {
    public ParameterSerializer()
    {
    }
  }

  #pragma warning restore 109 
  internal class ResultSetCursor : ResultBase {
    public ResultSetCursor()
    {
    }
  }

  #pragma warning restore 109 
  internal class ConnectionPoolEntry : global::ConnectionBase {
    public ConnectionPoolEntry()
    {
    }
  }
}


namespace System.Data.CData.Facebook {

  #pragma warning restore 109 
  /// <summary>
  /// The designer is named by an assembly-qualified string, so its assembly is resolved only when a
  /// design surface asks for it.
  /// </summary>
  [Designer("System.Data.CData.Facebook.FacebookCommandDesigner" + ", " + 
    "System.Data.CData.Facebook.Designer" + ", " + 
    "Version=15.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class FacebookCommand : System.Data.Common.DbCommand, System.Data.IDbCommand, System.IDisposable, System.ICloneable {    
    /// <summary>
    /// The owning connection; its ub locator is what gets pushed into commandObj by
    /// UpdateConnection.
    /// </summary>
    private FacebookConnection providerfacebookv3Connection;
    /// <summary>
    /// Executor that holds timeout, command type and connection locator. It must exist before any
    /// property is set, because CommandTimeout, CommandType and the Connection setter all call into
    /// it.
    /// </summary>
    internal FacebookConnector.CommandExecutor commandObj;

    // A Facebook command allows you to specify and execute a SQL statement against a Facebook connection.
    [ParenthesizePropertyName(true), Description("Information about the component. Click to visit the product web page."), DefaultValue("CData ADO.NET Provider for Facebook 2015 - www.provider.example"), Editor(typeof(System.Data.CData.Facebook.AboutFacebookConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    public string About
    {
      // Always returns the fixed about string; the setter below discards any value, so designer
      // edits of this property never persist.
      get
      {
        string result = "CData ADO.NET Provider for Facebook 2015 [Build 6017]";
        return result;
      }
      set
      {}
    }

    // Default ctor
    public FacebookCommand() : this(null, null)
    {}
               
    // Ctor with command text
    public FacebookCommand(string commandText) : this(commandText, null)
    {}

    // Copy ctor
    public FacebookCommand(FacebookCommand cmd) : this(cmd.CommandText, cmd.Connection)
    {
      // These copies run after the chained constructor has created commandObj and attached the
      // connection; the transaction reference is shared with the source, not copied.
      CommandTimeout = cmd.CommandTimeout;
      CommandType = cmd.CommandType;
      DesignTimeVisible = cmd.DesignTimeVisible;
      Transaction = cmd.Transaction;
      UpdatedRowSource = cmd.UpdatedRowSource;

      FacebookParameter p;
      // Each entry is added through its Clone() rather than by reference, and the cast assumes
      // every entry is a FacebookParameter.
      foreach (object aux in cmd.Parameters) 
      {
        p = (FacebookParameter) aux;
        Parameters.Add( p.Clone() );
      }
    }
    // Transaction
    private FacebookTransaction transaction = null;

    // Collection of parameters
    private FacebookParameterCollection parameters = new FacebookParameterCollection();
    
    // Updated row source
    internal UpdateRowSource updatedRowSource = UpdateRowSource.None;

    // Design time visible
    private bool designTimeVisible = true;       
      
    // The command text
    private string commandText = "";
    
    // Context object
    private FacebookConnector.CommandContext context = null;
    
    // Command statements
    private FacebookConnector.CacheQuery[] statements = null;

    // Ctor with command text and connection
    public FacebookCommand(string commandText, FacebookConnection providerfacebookv3Connection)
    {
      // Create specific structure
      CreateSpecificCommand();

      // Goes through the property so UpdateConnection runs, which is why CreateSpecificCommand has
      // to come first; a null connection passes a null locator.
      Connection = providerfacebookv3Connection; // Sets also the connection within the command object
      // Routed through the property so null is stored as "" and the statement cache starts empty.
      CommandText = commandText;
    }
     
    // Returns or sets the SQL statement for a command object
    public override string CommandText 
    {
      get
      {
        String result = commandText;
        return result;
      }
      set
      {
        // Null is normalised to "" so later IsNullOrEmpty checks and parsing always receive a
        // string.
        commandText = value == null ? "" : value;

        // Dropping the parsed statements forces EnsureCommand to re-parse the new text on the next
        // execution.
        statements = null;
      }      
    }

    // Base data connection
    protected override System.Data.Common.DbConnection DbConnection 
    {
      get
      {
        System.Data.Common.DbConnection result = providerfacebookv3Connection;
        return result;
      }
      set
      {
        // The cast accepts null but throws InvalidCastException for any DbConnection that is not a
        // FacebookConnection.
        providerfacebookv3Connection = (FacebookConnection) value;

        UpdateConnection();
      }
    }

    // Returns or sets the FacebookConnection used by this instance of the FacebookCommand.
    public FacebookConnection Connection
    { 
      get
      {
        FacebookConnection result = providerfacebookv3Connection;
        return result;
      }
      set
      {
        providerfacebookv3Connection = value;

        UpdateConnection();
      }
    }

    // Get or set the command timeout
    public override int CommandTimeout 
    {
      get
      { 
        // The timeout is kept only in commandObj; this class has no field of its own for it.
        int result = commandObj.GetCommandTimeout(); 
        return result; 
      }
      set
      { 
        commandObj.SetCommandTimeout(value); 
      }
    }

    // Get or set the commnd type
    public override CommandType CommandType 
    {
      get
      { 
        // The executor stores the type as an int, which ToCommandType and FromCommandType
        // translate in both directions.
        System.Data.CommandType result = ToCommandType( commandObj.GetCommandType() );
        return result;
      }
      set
      { 
        commandObj.SetCommandType(FromCommandType(value)); 
      }
    }

    // Returns the collection of parameters
    protected override System.Data.Common.DbParameterCollection DbParameterCollection 
    {
      get 
      {
        // Returns the same collection as Parameters, so base-class and typed access operate on one
        // list.
        System.Data.Common.DbParameterCollection result = Parameters;
        return result;
      }
    }

    // Returns the collection of parameters
    public FacebookParameterCollection Parameters 
    {
      get 
      {
        FacebookParameterCollection result = parameters;
        return result;
      }
    }

    // Returns or sets a value indicating whether the Parameter objects in the Parameters collection will appear in the designer.
    [Browsable(false), DefaultValue(true), EditorBrowsable(EditorBrowsableState.Never), DesignOnly(true)]
    public override bool DesignTimeVisible 
    {
      get
      {
        bool result = designTimeVisible; 
        return result;
      }
      set
      { 
        designTimeVisible = value; 
      }
    }

    // Base data transaction
    protected override System.Data.Common.DbTransaction DbTransaction 
    {
      get 
      {
        System.Data.Common.DbTransaction result = Transaction;
        return result;
      }
      set 
      {
        // The cast rejects any DbTransaction that is not a FacebookTransaction; null is accepted.
        Transaction = (FacebookTransaction) value;
      }
    }

    // Returns or sets the FacebookTransaction within which the FacebookCommand object executes.
    public FacebookTransaction Transaction 
    {
      get 
      {
        FacebookTransaction result = transaction;
        return result;
      }
      set 
      {
        transaction = value;
      }
    }


    // Returns or sets how command results are applied to the DataRow when used by the Update method of the DbDataAdapter.
    public override UpdateRowSource UpdatedRowSource
    {
      get
      {
        UpdateRowSource result = updatedRowSource; 
        return result;
      }
      set
      { 
        updatedRowSource = value;
      }
    }

    // Cancel
    public override void Cancel()
    {
    }

    // Creates a new parameter
    protected override System.Data.Common.DbParameter CreateDbParameter()
    {
      System.Data.Common.DbParameter result = new FacebookParameter();
      return result;
    }

    // Creates a new instance of a FacebookParameter object.
    public FacebookParameter CreateParameter()
    {
      FacebookParameter result = new FacebookParameter();
      return result;
    }

    // ExecuteNonQuery
    public override int ExecuteNonQuery()
    {
      // Runs through the shared reader path and reports RecordsAffected. Default behaviour
      // attaches no close handler, so closing the reader leaves the connection open.
      System.Data.Common.DbDataReader reader = ExecuteDbDataReader(CommandBehavior.Default);
      int records = reader.RecordsAffected;
      reader.Close();

      int result = records;
      return result;
    }

    // Executes the query, and returns the first column of the first row in the result set returned by the query. Extra columns or rows are ignored.
    public override object ExecuteScalar() 
    {
      // Checked before ExecuteReader so a closed connection is opened up front; the second check
      // inside ExecuteDataReader then finds it already open.
      VerifyConnectionPresentAndOpen();

      // Only the first column of the first row is read; an empty result gives null rather than
      // DBNull, and the using block disposes the reader either way.
      using (IDataReader dataReader = ExecuteReader()) 
      {
        object result;
        if (dataReader.Read()) 
        {
          result = dataReader.GetValue(0);
        }
        else
        {
          result = null;
        }
        return result;
      }      
    }

    /// <summary>
    /// Every ExecuteReader overload, ExecuteNonQuery and ExecuteScalar end up here, because
    /// DbCommand.ExecuteReader dispatches to this override.
    /// </summary>
    protected override System.Data.Common.DbDataReader ExecuteDbDataReader(CommandBehavior behavior) 
    {
      System.Data.Common.DbDataReader result = ExecuteDataReader(behavior);
      return result;
    }

    /// <summary>
    /// Builds a fresh CommandContext for each execution from the executor, the connection's ub, the
    /// derived parameter list and the translated command type and behaviour, then hands it with the
    /// cached statements to a new reader. The connection check sits outside the try, so code 240
    /// reaches the caller unwrapped.
    /// </summary>
    private FacebookDataReader ExecuteDataReader(CommandBehavior behavior) 
    {
      // Check connection
      VerifyConnectionPresentAndOpen();

      // Execution
      try 
      {
        // Returns the FacebookDataReader
        FacebookDataReader dataReader = null;

        // close connection event handler
        EventHandler handler = (behavior & CommandBehavior.CloseConnection)!=0 ? new EventHandler(OnDataReaderClosed) : null;
      
        // Creates the command
        EnsureCommand();
        
        // Execute command
        context = new FacebookConnector.CommandContext();
        // The context field is replaced on every execution; parameter values are read into new
        // ParamSpec objects now, so later edits to Parameters do not change the list built for
        // this call.
        context.v = commandObj;
        context.aau = providerfacebookv3Connection.ub; 

        // Derive parameters
        context.l(DeriveParameters());

        // CommandType is read back from commandObj through the property before TypeMapper.H
        // converts it.
        context.aav = FacebookConnector.TypeMapper.H(CommandType);
        context.aaw = FacebookConnector.TypeMapper.V(behavior);
        // When CloseConnection is not set, handler is null and the reader gets no close-connection
        // callback.
        dataReader = new FacebookDataReader(statements, context);

        // register close connection event handler
        dataReader.Closed += handler; 

        // Return
        return dataReader;
      } 
      catch (Exception ex) 
      {
        // Any failure after the connection check, including parse errors from EnsureCommand, is
        // reported as code 500 with the original message placed into the format string.
        throw FacebookConnector.ErrorFactory3.FromCodeAndMessage(500, FacebookConnector.ErrorFactory.r("Could not execute the specified command: {0}", new object[]{ex.Message}));
      } 
    }

    // ExecuteReader, operator with return type
    public FacebookDataReader ExecuteReader()
    {
      // The cast holds because the base call lands in ExecuteDbDataReader, which always returns a
      // FacebookDataReader.
      FacebookDataReader result = (FacebookDataReader) base.ExecuteReader();
      return result;
    }
    
    // ExecuteReader with return type
    public FacebookDataReader ExecuteReader(CommandBehavior behavior)
    {
      FacebookDataReader result = (FacebookDataReader) base.ExecuteReader(behavior);
      return result;
    }

    // Prepare the statement
    public override void Prepare()
    {
    
    }

    // Build parameters
    public void BuildParameters()
    {
    }

    // Build the collection of parameters
    internal void FillDeriveParameters()
    {
      // CommandText is used as the procedure name for the schema lookup, so it must be set; the
      // setter has already turned null into "", which this check also rejects.
      string qry = commandText;
      if (string.IsNullOrEmpty(qry))
      {
        throw FacebookConnector.ErrorFactory3.FromCodeAndMessage(500, FacebookConnector.ErrorFactory.r("{0} property has not been initialized", new object[]{"CommandText"}));
      }

      // The collection is cleared before the schema is read, so a failing lookup leaves it empty,
      // and any error is rewrapped as code 500.
      try
      {
        // Clear all parameters
        parameters.Clear();

        // Get the schema
        DataTable animals = Connection.GetSchema("ProcedureParameters", new string[]{ qry });

        // Loop to create the parameters
        foreach (DataRow row in animals.Rows) 
        {
          // Parameter name
          string paramName = row["ParameterName"] as string;

          // Create the parameter
          FacebookParameter param = new FacebookParameter(paramName, FacebookConnector.TypeMapper.S(row["DataType"] as Type));
          // Mode "OUT" becomes Output and "INOUT" becomes InputOutput, ignoring case; a missing
          // mode or any other value such as "IN" stays Input.
          string mode = row["Mode"] as string;
          ParameterDirection dir = ParameterDirection.Input;
          if (mode != null) 
          {
            if (mode.Equals("OUT", StringComparison.InvariantCultureIgnoreCase)) 
              dir = ParameterDirection.Output;
            else if (mode.Equals("INOUT", StringComparison.InvariantCultureIgnoreCase))
              dir = ParameterDirection.InputOutput;
          }
          param.Direction = dir;

          parameters.Add(param);
        }
      }
      catch (Exception ex) 
      {
        throw FacebookConnector.ErrorFactory3.FromException(ex);
      }
    }

    // Derive params from the params collection
    private List<FacebookConnector.ParamSpec> DeriveParameters()
    {
      // Each FacebookParameter becomes a ParamSpec carrying its unprefixed name, its value with
      // DBNull turned into null, a direction code and the type code from TypeMapper.w.
      List<FacebookConnector.ParamSpec> list = new List<FacebookConnector.ParamSpec>();

      FacebookConnector.ParamSpec param;
      FacebookParameter p;
      foreach (object aux in Parameters)
      {
        p = (FacebookParameter) aux;
        param = new FacebookConnector.ParamSpec(p.GetUnprefixedName(), 
          (p.Value == System.DBNull.Value) ? null : p.Value);
        // Direction codes: Input is 0, InputOutput is 2, and both Output and ReturnValue fall
        // through to 1.
        switch (p.Direction)
        {
          case ParameterDirection.Input:
            param.t = 0;
            break;
          case ParameterDirection.InputOutput:
            param.t = 2;
            break;
          default:
            param.t = 1;
            break;
        }
        param.l = FacebookConnector.TypeMapper.w(p.DbType);

        list.Add(param);
      }
      List<FacebookConnector.ParamSpec> result = list;
      return result;
    }

    // Update connection, trigger connection specific setting
    private void UpdateConnection()
    {
      // A null connection sends a null locator, so the executor's previous connection is cleared
      // rather than kept.
      FacebookConnector.ProviderConnection locator = null;
      if (providerfacebookv3Connection != null)
        locator = providerfacebookv3Connection.ub;  
      commandObj.SetConnection(locator);
    }

    // ICloneable
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes", Justification="Required by ICloneable interface")]
    object System.ICloneable.Clone()
    {
      // Uses the copy constructor, so the clone shares connection and transaction but receives
      // cloned parameters.
      FacebookCommand result = new FacebookCommand(this);
      return result;
    }

    // Create command
    private void CreateSpecificCommand()
    {
      commandObj = new FacebookConnector.CommandExecutor();
    }

    // Verify pre-requisites for execution
    private void VerifyConnectionPresentAndOpen()
    {
      // No connection gives code 240; a closed connection is opened implicitly and stays open
      // unless the reader was run with CloseConnection.
      if (Connection == null)
        throw FacebookConnector.ErrorFactory3.FromCode(240);

      // Open a connection if not already open
      if (Connection.State != ConnectionState.Open)
        Connection.Open();

      // The license check runs on every execution, after the connection is known to be open.
      Connection.CheckLicense();
    } 

    // Convert the command type from int to CommandType
    private CommandType ToCommandType(int val)
    {
      // The ints match the CommandType enum values (Text 1, StoredProcedure 4, TableDirect 512);
      // any other int falls back to Text.
      CommandType result;
      switch (val) 
      {
        case 1:
          result = CommandType.Text;
          break;
        case 512:
          result = CommandType.TableDirect;
          break;
        case 4:
          result = CommandType.StoredProcedure;
          break;
        default:
          result = CommandType.Text;
          break;
      }
      return result;
    }
    
    // Convert CommandType to Int
    private int FromCommandType(CommandType type)
    {
      // Inverse of ToCommandType; a value outside the three members falls back to 1, the Text
      // code.
      int result;
      switch (type) 
      {
        case CommandType.Text:
          result = 1;
          break;
        case CommandType.TableDirect:
          result = 512;
          break;
        case CommandType.StoredProcedure:
          result = 4;
          break;
        default:
          result = 1;
          break;
      }
      return result;
    }

    // Close the connection if the CommandBehavior specified.
    private void OnDataReaderClosed(object sender, EventArgs e) {
      // Closes whatever Connection is set when the reader closes, which may differ from the one
      // the command ran on if it was reassigned meanwhile.
      if (Connection != null)
        Connection.Close();
    }
   
    // Ensures that the statements are parsed
    private void EnsureCommand()
    {
      // statements works as a parse cache that only the CommandText setter resets; the
      // PreserveNameHierarchy option comes from OperationRegistry's default connection, not from
      // this command's connection.
      if (statements == null)
      {
        try 
        {
          // Split the commands
          statements = FacebookConnector.CacheQuery.h(commandText, FacebookConnector.OperationRegistry.DefaultConnection.j("PreserveNameHierarchy"));
        } 
        catch (Exception) 
        {
          // A parse failure is always rethrown, so statements stays null and the parse is retried
          // on the next execution.
          throw;
        }
      }
    }

  }


  #pragma warning restore 109 
  public class FacebookCommandBuilder : System.Data.Common.DbCommandBuilder
  {  
    // Default ctor
    public FacebookCommandBuilder()
    {
      // Quote characters are read from the default connection's settings, with '[' and ']' passed
      // as the defaults.
      base.QuotePrefix = FacebookConnector.OperationRegistry.DefaultConnection.k("IdentifierOpenQuote", "[");
      base.QuoteSuffix = FacebookConnector.OperationRegistry.DefaultConnection.k("IdentifierCloseQuote", "]");
    }

    // Data adapter ctor
    public FacebookCommandBuilder( FacebookDataAdapter dataAdapter) : this()
    {
      // Setting DataAdapter lets the base class wire RowUpdating through SetRowUpdatingHandler.
      DataAdapter = dataAdapter;
    }

    // Derives parameters
    public static void DeriveParameters(FacebookCommand command)
    {
      // A null command is reported as a code 500 FacebookException wrapping ArgumentNullException
      // instead of a bare ArgumentNullException.
      if (command == null)
      {
        throw FacebookConnector.ErrorFactory3.FromException(new ArgumentNullException("command"));
      }
      command.FillDeriveParameters();
    }

    /// <summary>
    /// Empty override, so no provider-specific type information from the schema row is copied onto
    /// generated parameters.
    /// </summary>
    protected override void ApplyParameterInfo( System.Data.Common.DbParameter parameter, DataRow dataRow, StatementType statementType, bool whereClause)
    {
    }

    public override string QuoteIdentifier(string unquoted)
    {
      // Backslashes are escaped first so that escapes added for brackets are not doubled: a]b
      // becomes a\]b and, with the default quotes, [a\]b].
      unquoted = unquoted.Replace("\\", "\\\\").Replace("[", "\\[").Replace("]", "\\]") ;
      string result = QuotePrefix + unquoted + QuoteSuffix;
      return result;
    }

    public override string UnquoteIdentifier(string quoted)
    {
      string result;
      if (string.IsNullOrEmpty(quoted))
      {
        result = quoted;
      }
      else
      {
        // Bracket wrapped strings
        if (quoted[0] == '[') 
        {
          // Only values starting with '[' are unwrapped: the first and last characters are dropped
          // and the escapes reversed, so [a\]b] gives back a]b; other strings are returned
          // unchanged.
          quoted = quoted.Substring(1, quoted.Length-2);
          quoted = quoted.Replace("\\[", "[").Replace("\\]", "]").Replace("\\\\", "\\");
        } 
        result = quoted;
      }
      return result;
    }

    public override ConflictOption ConflictOption
    {
      get
      {
        // The getter always reports CompareRowVersion, whatever the setter stored in the base.
        ConflictOption result = ConflictOption.CompareRowVersion; 
        return result;
      }
      set
      {
        base.ConflictOption = value;
      }
    }

    public FacebookDataAdapter DataAdapter
    {
      get
      {
        FacebookDataAdapter result = (FacebookDataAdapter) base.DataAdapter;
        return result;
      }
      set
      {
        base.DataAdapter = value;
      }
    }

    public FacebookCommand GetDeleteCommand()
    {
      FacebookCommand result = (FacebookCommand) base.GetDeleteCommand();
      return result;
    }

    public FacebookCommand GetDeleteCommand(bool useColumnsForParameterNames)
    {
      FacebookCommand result = (FacebookCommand) base.GetDeleteCommand(useColumnsForParameterNames);
      return result;
    }

    public FacebookCommand GetInsertCommand()
    {
      FacebookCommand result = (FacebookCommand) base.GetInsertCommand();
      return result;
    }

    public FacebookCommand GetInsertCommand(bool useColumnsForParameterNames)
    {
      FacebookCommand result = (FacebookCommand) base.GetInsertCommand(useColumnsForParameterNames);
      return result;
    }

    protected override string GetParameterName(int ordinal)
    {
      // Positional names are "@p" plus the ordinal, e.g. ordinal 3 gives @p3; placeholders use the
      // same form, so generated SQL and parameter names line up.
      string result = "@p" + ordinal;
      return result;
    }

    protected override string GetParameterName(string name)
    {
      // Named parameters only gain an "@" prefix, e.g. Name becomes @Name.
      string result = "@" + name;
      return result;
    }

    protected override string GetParameterPlaceholder(int ordinal)
    {
      string result = GetParameterName(ordinal);
      return result;
    }

    protected override DataTable GetSchemaTable(System.Data.Common.DbCommand srcCommand)
    {
      // Runs the source command in SchemaOnly mode to get column metadata for the generated
      // commands; this still goes through the normal execution path, opening the connection if
      // needed, and the finally block closes the reader even if GetSchemaTable throws.
      IDataReader reader = srcCommand.ExecuteReader(CommandBehavior.SchemaOnly);
      try
      {
        DataTable table = reader.GetSchemaTable();
        return table;
      }
      finally
      {
        reader.Close();
      }
    }

    public FacebookCommand GetUpdateCommand()
    {
      FacebookCommand result = (FacebookCommand) base.GetUpdateCommand();
      return result;
    }

    public FacebookCommand GetUpdateCommand(bool useColumnsForParameterNames)
    {
      FacebookCommand result = (FacebookCommand) base.GetUpdateCommand(useColumnsForParameterNames);
      return result;
    }

    protected override void SetRowUpdatingHandler(System.Data.Common.DbDataAdapter adapter)
    {
      // The base DataAdapter setter calls this first with the outgoing adapter while it is still
      // current, which unsubscribes, and then with the incoming one, which subscribes.
      if (adapter == base.DataAdapter)
      {
        ((FacebookDataAdapter) adapter).RowUpdating -= new RowUpdatingEventHandler(OnRowUpdatingHandler);
      } 
      else
      {
        ((FacebookDataAdapter) adapter).RowUpdating += new RowUpdatingEventHandler(OnRowUpdatingHandler);
      }
    }

    private void OnRowUpdatingHandler( object sender, System.Data.Common.RowUpdatingEventArgs e)
    {
      // Hands the event to the base builder's RowUpdatingHandler, which supplies the generated
      // insert, update or delete command for the row.
      RowUpdatingHandler(e);
    }
  }

  #pragma warning restore 109 
  // Password converter class
  internal sealed class PasswordConverter : TypeConverter 
  {
    // Can convert from string
    public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) 
    {
      // Only string input is claimed here; other source types are left to the base converter.
      if (sourceType == typeof(string)) 
        return true;      
      else
        return base.CanConvertFrom(context, sourceType);
    }

    // Convert from string
    public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value) 
    {
      // Strings are accepted unchanged, so the stored value is exactly what was typed.
      if (value is string) 
       return value; 
      else
        return base.ConvertFrom(context, culture, value);
    }

    // Convert to string
    public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType) 
    {
      // Text for display comes from StringHelper.Tr rather than from the stored value itself; the
      // cast requires the value to be a string or null.
      if (destinationType == typeof(string)) 
        return FacebookConnector.StringHelper.Tr((string) value);      
      else
        return base.ConvertTo(context, culture, value, destinationType);
    }
  }

  // Password editor
  internal sealed class PasswordEditor : UITypeEditor {
    // Edit password value
    public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value) {
      // Returns the incoming value unchanged, so opening this editor never alters the stored
      // password.
      object result = value;
      return result;
    }
  }
}
