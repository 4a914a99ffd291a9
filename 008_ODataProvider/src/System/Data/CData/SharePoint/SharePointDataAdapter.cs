/*
 * Data adapter holding one command each for select, insert, update and delete, each reachable
 * through a typed property and through IDbDataAdapter. Row-update handlers live in the component's
 * Events list under two private key objects and are raised through OnRowUpdating and OnRowUpdated
 * with the provider's own event argument types. GetConnection lets the base class find a
 * connection by checking the commands in a fixed order, and batch size is delegated to the base
 * class.
 */
using System.ComponentModel;
using System.Data.Common;

namespace System.Data.CData.SharePoint {
  [
  ToolboxItem("System.Data.CData.SharePoint.SharePointDataAdapterToolboxItem, System.Data.CData.SharePoint.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf"),
  Designer("System.Data.CData.SharePoint.SharePointDataAdapterDesigner, System.Data.CData.SharePoint.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")
]
  public class SharePointDataAdapter : ODataProvider.DataAdapterBase, IDbDataAdapter, IDataAdapter {
    /// <summary>
    /// Identity-only keys for the Events list; being distinct objects, they keep the two handler
    /// lists apart.
    /// </summary>
    private static readonly Object EventRowUpdated = new Object();
    private static readonly Object EventRowUpdating = new Object();

    private SharePointCommand selectCommand;

    private SharePointCommand insertCommand;

    private SharePointCommand updateCommand;

    private SharePointCommand deleteCommand;

    [
    DescriptionAttribute("Information about the component. Click to visit the product web page."),
    DefaultValueAttribute("CData ADO.NET Provider for SharePoint 2019 - www.dataprovider.example"),
    ParenthesizePropertyNameAttribute(true),
    Editor(typeof(AboutSharePointConnectionTypeEditor), typeof(Drawing.Design.UITypeEditor))
    ]
    public string About {
      // The setter discards its value, so the reported text never changes.
      get {
        return "CData ADO.NET Provider for SharePoint 2019 [Build 7285]";
      }
      set {
      }
    }

    public SharePointDataAdapter() : base() {
    }

    /// <summary>
    /// Only the select command is set; the other three stay null until assigned.
    /// </summary>
    public SharePointDataAdapter(SharePointCommand command) {
      selectCommand = command;
    }

    public SharePointDataAdapter(string commandText, SharePointConnection connection) {
      selectCommand = new SharePointCommand(commandText, connection);
    }

    public SharePointDataAdapter(string commandText, string connectionString) {
      // Each adapter built this way gets its own new connection object made from the string.
      selectCommand = new SharePointCommand(commandText, new SharePointConnection(connectionString));
    }

    public override int UpdateBatchSize {
      get {
        return GetUpdateBatchSize();
      }
      set {
        SetUpdateBatchSize(value);
      }
    }

    /// <summary>
    /// The new modifier hides the base member of the same name, so code holding the adapter as its
    /// base type reaches the base property, not this one.
    /// </summary>
    new public SharePointCommand SelectCommand {
      get {
        return selectCommand;
      }
      set {
        selectCommand = value;
      }
    }

    IDbCommand IDbDataAdapter.SelectCommand {
      get {
        return selectCommand;
      }
      set {
        // The cast throws InvalidCastException when a command of another type is assigned through
        // the interface.
        selectCommand = (SharePointCommand) value;
      }
    }

    new public SharePointCommand InsertCommand {
      get {
        return insertCommand;
      }
      set {
        insertCommand = value;
      }
    }

    IDbCommand IDbDataAdapter.InsertCommand {
      get {
        return insertCommand;
      }
      set {
        insertCommand = (SharePointCommand) value;
      }
    }

    new public SharePointCommand UpdateCommand {
      get {
        return updateCommand;
      }
      set {
        updateCommand = value;
      }
    }

    IDbCommand IDbDataAdapter.UpdateCommand {
      get {
        return updateCommand;
      }
      set {
        updateCommand = (SharePointCommand) value;
      }
    }

    new public SharePointCommand DeleteCommand {
      get {
        return deleteCommand;
      }
      set {
        deleteCommand = value;
      }
    }

    IDbCommand IDbDataAdapter.DeleteCommand {
      get {
        return deleteCommand;
      }
      set {
        deleteCommand = (SharePointCommand) value;
      }
    }

    protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, Data.StatementType statementType, DataTableMapping tableMapping) {
			return new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
		}
      
    protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, Data.StatementType statementType, DataTableMapping tableMapping) {
			return new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
		}
      
    protected override void OnRowUpdating(RowUpdatingEventArgs value) {
      RowUpdatingEventHandler handler = (RowUpdatingEventHandler) Events[EventRowUpdating];
      // Nothing is raised when there are no subscribers or the argument is null.
      if ((handler != null) && (value != null)) {
        handler(this, value);
      }
    }
      
    protected override void OnRowUpdated(RowUpdatedEventArgs value) {
      RowUpdatedEventHandler handler = (RowUpdatedEventHandler) Events[EventRowUpdated];
      if ((handler != null) && (value != null)) {
        handler(this, value);
      }
    }

    /// <summary>
    /// The commands are checked in select, insert, update, delete order and the first with a
    /// connection wins, e.g. no select command plus an insert command with a connection returns
    /// that connection; null when none qualifies.
    /// </summary>
    protected override ODataProvider.ConnectionBase3 GetConnection() {
      if (selectCommand != null && selectCommand.Connection != null) {
        return selectCommand.Connection;
      }
      else if (insertCommand != null && insertCommand.Connection != null) {
        return insertCommand.Connection;
      }
      else if (updateCommand != null && updateCommand.Connection != null) {
        return updateCommand.Connection;
      }
      else if (deleteCommand != null && deleteCommand.Connection != null) {
        return deleteCommand.Connection;
      }
      else {
        return null;
      }
    }

    /// <summary>
    /// Handlers are stored under the same keys that OnRowUpdating and OnRowUpdated read back.
    /// </summary>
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

  }
}
