using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.Facebook {
  #region TemplateRowUpdatingEventArgs

  /// <summary>
  /// Provider-specific event args, so handlers receive this adapter's own event types.
  /// </summary>
  internal sealed class TemplateRowUpdatingEventArgs: RowUpdatingEventArgs {
    public TemplateRowUpdatingEventArgs(DataRow row,
                                 IDbCommand command, StatementType statementType,
                                 DataTableMapping tableMapping): base(row, command, statementType, tableMapping) {
    }
  }
  internal sealed class TemplateRowUpdatedEventArgs: RowUpdatedEventArgs {
    public TemplateRowUpdatedEventArgs(DataRow row,
            IDbCommand command, StatementType statementType,
            DataTableMapping tableMapping): base(row, command, statementType, tableMapping) {
    }
  }
  #endregion
  /// <summary>
  /// The designer types are bound by strong name; their version and key must match the designer
  /// assembly that ships with the provider.
  /// </summary>
  [ToolboxItem("System.Data.CData.Facebook.FacebookDataAdapterToolboxItem, System.Data.CData.Facebook.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [Designer("System.Data.CData.Facebook.FacebookDataAdapterDesigner, System.Data.CData.Facebook.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class FacebookDataAdapter: FacebookConnector.BatchingDataAdapter, IDbDataAdapter {

    #region Fields

    private FacebookCommand insertCommand;
    private FacebookCommand updateCommand;
    private FacebookCommand deleteCommand;

    /// <summary>
    /// The FacebookCommand used to issue SELECT statements to the data source.
    /// </summary>
    private FacebookCommand selectCommand;

    /// <summary>
    /// Keys into the component's Events list; private instances, so no other component can collide
    /// with them.
    /// </summary>
    private static readonly object EventRowUpdated = new object();
    private static readonly object EventRowUpdating = new object();
    #endregion

    #region Constructors

    public FacebookDataAdapter() : base() {
    }

    /// <summary>
    /// Constructs a CData.FacebookDataAdapter with the specified FacebookCommand as
    /// the SelectCommand.
    /// </summary>
    /// <param name="command">The FacebookCommand to use as the SelectCommand.</param>
    public FacebookDataAdapter(FacebookCommand command)  : base() {
      // The other commands stay null until assigned.
      selectCommand = command;
    }

    /// <summary>
    /// Creates a new FacebookDataAdapter whose SelectCommand uses the specified connection.
    /// This constructor automatically creates a FacebookCommand with the specified
    /// string that will be used as the SelectCommand.
    /// </summary>
    /// <param name="commandText">The data source SELECT statement (or stored procedure) to use with the SelectCommand.</param>
    /// <param name="connection">A connection to use when creating the new SelectCommand.</param>
    public FacebookDataAdapter(string commandText, FacebookConnection connection): base() {
      selectCommand = new FacebookCommand(commandText, connection);
    }

    /// <summary>
    /// Creates a new FacebookDataAdapter with SelectCommand having an underlying
    /// connection having the specified connection string specified.  Use this constructor
    /// along with the commandText parameter to expedite the creation of a data adapter.
    /// This constructor automatically creates a FacebookCommand with the specified
    /// string that will be used as the SelectCommand with an associated connection.
    /// </summary>
    /// <param name="commandText">The SELECT statement or stored procedure to use as the SelectCommand.</param>
    /// <param name="connectionString">A connection string for the connection to use when creating the SelectCommand.</param>
    public FacebookDataAdapter(string commandText, string connectionString) : base() {
      // This adapter creates the connection itself; nothing here closes or disposes it.
      selectCommand = new FacebookCommand(commandText, new FacebookConnection(connectionString));
    }

    #endregion

    #region Properties

    [Description("Information about the component. Click to visit the product web page.")]
    [DefaultValue("CData ADO.NET Provider for Facebook 2019 - www.cdata.example")]
    [Editor(typeof(AboutFacebookConnectionTypeEditor), typeof(UITypeEditor))]
    [ParenthesizePropertyName(true)]
    public string About {
      get {
        // The getter always returns this fixed text and the setter discards input; the property
        // exists only to show the about editor in the designer.
        return "CData ADO.NET Provider for Facebook 2019 [Build 7285]";
      }
      set {}
    }

    /// <summary>
    /// The batch size for the update command.
    /// </summary>
    public override int UpdateBatchSize {
      get {
        // Stored in the batching base class, not in DbDataAdapter.
        return GetBatchSize();
      }
      set {
        SetBatchSize(value);
      }
    }

    /// <summary>
    /// The command text used to query for data in the data source.
    /// </summary>
    /// <value>
    /// The command text used to query for data in the data source.
    /// </value>
    public FacebookCommand SelectCommand {
      get {
        return selectCommand;
      }
      set {
        selectCommand = (FacebookCommand)value;
      }
    }

    IDbCommand IDbDataAdapter.SelectCommand {
      get {
        return (IDbCommand)selectCommand;
      }
      set {
        // Throws InvalidCastException for any IDbCommand that is not a FacebookCommand; null is
        // accepted.
        selectCommand = (FacebookCommand)value;
      }
    }

    /// <summary>
    /// The SQL used to insert records in the data source.
    /// </summary>
    /// <value>
    /// The SQL used to insert records in the data source.
    /// </value>
    public FacebookCommand InsertCommand {
      get {
        return insertCommand;
      }
      set {
        insertCommand =value;
      }
    }

    IDbCommand IDbDataAdapter.InsertCommand {
      get {
        return (IDbCommand)insertCommand;
      }
      set {
        insertCommand = (FacebookCommand)value;
      }
    }

    /// <summary>
    /// The SQL statement used to update records in the data source.
    /// </summary>
    /// <value>
    /// The SQL statement used to update records in the data source.
    /// </value>
    public FacebookCommand UpdateCommand {
      get {
        return updateCommand;
      }
      set {
        updateCommand =value;
      }
    }

    IDbCommand IDbDataAdapter.UpdateCommand {
      get {
        return (IDbCommand)updateCommand;
      }
      set {
        updateCommand = (FacebookCommand)value;
      }
    }

    /// <summary>
    /// The SQL used to delete records from the data source.
    /// </summary>
    /// <value>
    /// The SQL used to delete records from the data source.
    /// </value>
    public FacebookCommand DeleteCommand {
      get {
        return deleteCommand;
      }
      set {
        deleteCommand = value;
      }
    }

    IDbCommand IDbDataAdapter.DeleteCommand {
      get {
        return (IDbCommand)deleteCommand;
      }
      set {
        deleteCommand = (FacebookCommand)value;
      }
    }

    #endregion

    #region  Events

    /// <summary>
    /// Creates the event data for the RowUpdated event.
    /// </summary>
    /// <param name="dataRow">The System.Data.DataRow sent through an System.Data.Common.DbDataAdapter.Update()</param>
    /// <param name="command">The System.Data.IDbCommand executed during System.Data.Common.DbDataAdapter.Update()</param>
    /// <param name="statementType">Whether the command is an insert, update, delete, or select command.</param>
    /// <param name="tableMapping">The System.Data.Common.DataTableMapping sent through an System.Data.Common.DbDataAdapter.Update( DataSet, string ).</param>
    /// <returns>The newly created System.Data.Common.RowUpdatedEventArgs instance.</returns>
    protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) {
        return new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
    }

    /// <summary>
    /// Creates the event data for the RowUpdating event.
    /// </summary>
    /// <param name="dataRow">The System.Data.DataRow sent through an System.Data.Common.DbDataAdapter.Update()</param>
    /// <param name="command">The System.Data.IDbCommand executed during System.Data.Common.DbDataAdapter.Update()</param>
    /// <param name="statementType">Whether the command is an insert, update, delete, or select command.</param>
    /// <param name="tableMapping">The System.Data.Common.DataTableMapping sent through an System.Data.Common.DbDataAdapter.Update( DataSet, string ).</param>
    /// <returns>The newly created System.Data.Common.RowUpdatingEventArgs instance.</returns>
    protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) {
        return new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
    }

    protected override void OnRowUpdating(RowUpdatingEventArgs value) {
      // Handlers are stored in the Events list via the add/remove accessors below, not in the base
      // class's own event, so base handlers are never called.
      RowUpdatingEventHandler handler = (RowUpdatingEventHandler) Events[EventRowUpdating];
      // A null args object skips the handlers instead of throwing.
      if (handler != null && value != null) {
        handler(this, value);
      }
    }

      /// <summary>
      /// Raises the RowUpdated event of a data adapter.
      /// </summary>
      /// <param name="value">The event data.</param>
      protected override void OnRowUpdated(RowUpdatedEventArgs value) {
      RowUpdatedEventHandler handler = (RowUpdatedEventHandler) Events[EventRowUpdated];
      if (handler != null && value != null) {
        handler(this, value);
      }
    }

    /// <summary>
    ///  Returns the connection
    /// </summary>
    /// <returns>The source connection</returns>
    protected override FacebookConnector.ConnectionBase GetConnection() {
      // Priority is select, insert, update, delete; the first command with a connection supplies
      // it. Returns null when no command has one.
      if (selectCommand != null && selectCommand.Connection != null) {
        return selectCommand.Connection;
      } else if (insertCommand != null && insertCommand.Connection != null) {
        return insertCommand.Connection;
      } else if (updateCommand != null && updateCommand.Connection != null) {
        return updateCommand.Connection;
      } else if (deleteCommand != null && deleteCommand.Connection != null) {
        return deleteCommand.Connection;
      } else {
        return null;
      }
    }

    public event RowUpdatingEventHandler RowUpdating {
      add {
        Events.AddHandler(EventRowUpdating, value);
      }
      remove {
        Events.RemoveHandler(EventRowUpdating, value);
      }
    }

    public event RowUpdatedEventHandler RowUpdated {
      add {
        Events.AddHandler(EventRowUpdated, value);
      }
      remove {
        Events.RemoveHandler(EventRowUpdated, value);
      }
    }
    #endregion
  }
}
