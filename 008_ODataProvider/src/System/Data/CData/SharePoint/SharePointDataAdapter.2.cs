/*
 * Data adapter that holds one typed command each for select, insert, update and delete, and
 * exposes each through both a typed property and the IDbDataAdapter interface. Row-update events
 * are created as the internal Template event-argument types. Handlers live in the component's
 * Events list under two static keys and are raised from the OnRowUpdating and OnRowUpdated
 * overrides. GetConnection gives the base class the first connection found among the four
 * commands.
 */
namespace System.Data.CData.SharePoint
{
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Data.Common;
    
    using global::EvdeFen.Sql;


    /// <summary>
    /// The designer and toolbox types are loaded by name from a separate designer assembly.
    /// </summary>
    [System.ComponentModel.Designer("System.Data.CData.SharePoint.SharePointDataAdapterDesigner, System.Data.CData.SharePoint.Designer, Version=16.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
    [System.ComponentModel.ToolboxItem("System.Data.CData.SharePoint.SharePointDataAdapterToolboxItem, System.Data.CData.SharePoint.Designer, Version=16.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
    public class SharePointDataAdapter : SharePointProvider.DataAdapterBase, IDbDataAdapter {
        /// <summary>
        /// Identity keys for the Events handler list. Each is used only to store and fetch one
        /// delegate chain.
        /// </summary>
        private static readonly object EventRowUpdated = new object();
        private static readonly object EventRowUpdating = new object();

        private SharePointCommand selectCommand;
        private SharePointCommand insertCommand;
        private SharePointCommand updateCommand;
        private SharePointCommand deleteCommand;

        [System.ComponentModel.ParenthesizePropertyName(true)]
        [System.ComponentModel.DefaultValue("CData ADO.NET Provider for SharePoint 2016 - www.vendor.example")]
        [System.ComponentModel.Description("Information about the component. Click to visit the product web page.")]
        [System.ComponentModel.Editor(typeof(AboutSharePointConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
        public string About { get { return "CData ADO.NET Provider for SharePoint 2016 [Build 6254]"; } set { } }

        public SharePointDataAdapter()
            : base() {
        }

        /// <summary>
        /// The given command becomes only the select command; the other three stay null until set.
        /// </summary>
        public SharePointDataAdapter(SharePointCommand command) : this() {
            this.selectCommand = command;
        }
        public SharePointDataAdapter(string commandText, SharePointConnection connection) : this() {
            this.selectCommand = new SharePointCommand(commandText, connection);
        }
        public SharePointDataAdapter(string commandText, string connectionString) : this() {
            // Creates a new connection from the string. Opening it is left to the caller or the
            // base class.
            this.selectCommand = new SharePointCommand(commandText, new SharePointConnection(connectionString));
        }

        public override int UpdateBatchSize { get { return base.UpdateBatchSize; } set { base.UpdateBatchSize = value; } }

        public SharePointCommand SelectCommand { get { return this.selectCommand; } set { this.selectCommand = value; } }
        /// <summary>
        /// Interface setters cast to the typed command, so assigning any other IDbCommand throws
        /// InvalidCastException. Null passes through.
        /// </summary>
        IDbCommand IDbDataAdapter.SelectCommand { get { return this.selectCommand; } set { this.selectCommand = (SharePointCommand)value; } }

        public SharePointCommand InsertCommand { get { return this.insertCommand; } set { this.insertCommand = value; } }
        IDbCommand IDbDataAdapter.InsertCommand { get { return this.insertCommand; } set { this.insertCommand = (SharePointCommand)value; } }

        public SharePointCommand UpdateCommand { get { return this.updateCommand; } set { this.updateCommand = value; } }
        IDbCommand IDbDataAdapter.UpdateCommand { get { return this.updateCommand; } set { this.updateCommand = (SharePointCommand)value; } }

        public SharePointCommand DeleteCommand { get { return this.deleteCommand; } set { this.deleteCommand = value; } }
        IDbCommand IDbDataAdapter.DeleteCommand { get { return this.deleteCommand; } set { this.deleteCommand = (SharePointCommand)value; } }

        /// <summary>
        /// Factory hooks the base adapter calls for each row. The arguments are passed unchanged
        /// into the internal event-argument types.
        /// </summary>
        protected override System.Data.Common.RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, System.Data.Common.DataTableMapping tableMapping) {
            return new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
        }
        protected override System.Data.Common.RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, System.Data.Common.DataTableMapping tableMapping) {
            return new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
        }
        /// <summary>
        /// Reads the handler chain stored by the RowUpdating event accessor. Nothing is raised when
        /// there are no handlers or the arguments are null.
        /// </summary>
        protected override void OnRowUpdating(System.Data.Common.RowUpdatingEventArgs value) {
            RowUpdatingEventHandler handler = (RowUpdatingEventHandler)this.Events[EventRowUpdating];
            if ((null != handler) && (null != value)) {
                handler(this, value);
            }
        }
        protected override void OnRowUpdated(System.Data.Common.RowUpdatedEventArgs value) {
            RowUpdatedEventHandler handler = (RowUpdatedEventHandler)this.Events[EventRowUpdated];
            if ((null != handler) && (null != value)) {
                handler(this, value);
            }
        }

        /// <summary>
        /// Checks the select, insert, update and delete commands in that order. It returns null
        /// when none has a connection.
        /// </summary>
        protected override SharePointProvider.ConnectionBase GetConnection() {
            if (selectCommand != null && selectCommand.Connection != null) return selectCommand.Connection;
            if (insertCommand != null && insertCommand.Connection != null) return insertCommand.Connection;
            if (updateCommand != null && updateCommand.Connection != null) return updateCommand.Connection;
            if (deleteCommand != null && deleteCommand.Connection != null) return deleteCommand.Connection;
            return null;
        }

        public event RowUpdatingEventHandler RowUpdating {
            add { Events.AddHandler(EventRowUpdating, value); }
            remove { Events.RemoveHandler(EventRowUpdating, value); }
        }

        /// <summary>
        /// "new" hides the base RowUpdated event. Handlers go into Events under EventRowUpdated so
        /// that OnRowUpdated reaches them.
        /// </summary>
        public new event RowUpdatedEventHandler RowUpdated {
            add { Events.AddHandler(EventRowUpdated, value); }
            remove { Events.RemoveHandler(EventRowUpdated, value); }
        }
    }
}
