/*
 * Adapts provider commands to the DataAdapter fill and update machinery. Four command slots hold
 * the select, insert, update and delete statements; the constructors fill only the select slot,
 * and the IDbDataAdapter members cast to and from those same slots. During an update the base
 * class builds row events through the two factory methods and raises them through OnRowUpdating
 * and OnRowUpdated. Those look up handlers stored in the component's Events list under two static
 * keys. GetConnection gives the base class the first connection found across the command slots.
 */
using System;
using System.Data;
using System.Data.CData.GoogleSheets;
using System.Data.Common;
using System.ComponentModel;
using System.Security.Permissions;
using System.Security;
using GoogleSheets;

namespace System.Data.CData.GoogleSheets {
	/// <summary>
	/// Event-argument type returned by CreateRowUpdatingEvent; it adds no members to its base type.
	/// </summary>
	internal sealed class TemplateRowUpdatingEventArgs : RowUpdatingEventArgs {
		public TemplateRowUpdatingEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
			: base(row, command, statementType, tableMapping) {
		}
	}

	/// <summary>
	/// Event-argument type returned by CreateRowUpdatedEvent; it adds no members to its base type.
	/// </summary>
	internal sealed class TemplateRowUpdatedEventArgs : RowUpdatedEventArgs {
		public TemplateRowUpdatedEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
			: base(row, command, statementType, tableMapping) {
		}
	}

	/// <summary>
	/// The toolbox item and designer types live in a separate designer assembly and are referenced
	/// by full name, so they are resolved only when a design-time host asks for them.
	/// </summary>
	[ToolboxItem("System.Data.CData.GoogleSheets.GoogleSheetsDataAdapterToolboxItem, System.Data.CData.GoogleSheets.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	[Designer("System.Data.CData.GoogleSheets.GoogleSheetsDataAdapterDesigner, System.Data.CData.GoogleSheets.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	public class GoogleSheetsDataAdapter : AdapterBase, IDbDataAdapter {
		#region Attributes
		/// <summary>
		/// Keys for the handler lists in Events; static, so every instance stores and reads
		/// handlers under the same keys.
		/// </summary>
		private static readonly Object EventRowUpdated = new Object();
		private static readonly Object EventRowUpdating = new Object();

		/// <summary>
		/// Command slots; any may be null, and the adapter never builds insert, update or delete
		/// commands itself.
		/// </summary>
		private GoogleSheetsCommand selectCommand;
		private GoogleSheetsCommand insertCommand;
		private GoogleSheetsCommand updateCommand;
		private GoogleSheetsCommand deleteCommand;
		#endregion

		#region Constructors
		public GoogleSheetsDataAdapter() {
		}
		public GoogleSheetsDataAdapter(GoogleSheetsCommand command) {
			selectCommand = command;
		}
		public GoogleSheetsDataAdapter(string commandText, GoogleSheetsConnection connection) {
			selectCommand = new GoogleSheetsCommand(commandText, connection);
		}
		/// <summary>
		/// Each adapter built this way gets its own new connection from the string.
		/// </summary>
		public GoogleSheetsDataAdapter(string commandText, string connectionString) {
			selectCommand = new GoogleSheetsCommand(commandText, new GoogleSheetsConnection(connectionString));
		}
		#endregion

		#region Properties
		[Editor(typeof(AboutGoogleSheetsConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[DefaultValue("CData ADO.NET Provider for Google Sheets 2019 - www.cdata.com")]
		[Description("Information about the component. Click to visit the product web page.")]
		[ParenthesizePropertyName(true)]
		public string About {
			// Returns a fixed description, and the setter discards any value it is given.
			get {
				return "CData ADO.NET Provider for Google Sheets 2019 [Build 7285]";
			} set { }
		}

		/// <summary>
		/// The batch size is kept by the base class through these accessor methods.
		/// </summary>
		public override int UpdateBatchSize {
			get { return _getUpdateBatchSize(); }
			set { _setUpdateBatchSize(value); }
		}

		public GoogleSheetsCommand SelectCommand {
			get { return selectCommand; }
			set { selectCommand = value; }
		}
		/// <summary>
		/// Setting through the interface casts the command, so a command of another provider type
		/// throws InvalidCastException.
		/// </summary>
		IDbCommand IDbDataAdapter.SelectCommand {
			get { return (IDbCommand)SelectCommand; }
			set { SelectCommand = (GoogleSheetsCommand)value; }
		}

		public GoogleSheetsCommand InsertCommand {
			get { return insertCommand; }
			set { insertCommand = value; }
		}
		IDbCommand IDbDataAdapter.InsertCommand {
			get { return (IDbCommand)InsertCommand; }
			set { InsertCommand = (GoogleSheetsCommand)value; }
		}

		public GoogleSheetsCommand UpdateCommand {
			get { return updateCommand; }
			set { updateCommand = value; }
		}
		IDbCommand IDbDataAdapter.UpdateCommand {
			get { return (IDbCommand)UpdateCommand; }
			set { UpdateCommand = (GoogleSheetsCommand)value; }
		}

		public GoogleSheetsCommand DeleteCommand {
			get { return deleteCommand; }
			set { deleteCommand = value; }
		}
		IDbCommand IDbDataAdapter.DeleteCommand {
			get { return (IDbCommand)DeleteCommand; }
			set { DeleteCommand = (GoogleSheetsCommand)value; }
		}
		#endregion

		#region Methods
		/// <summary>
		/// Called by the base update logic for each row.
		/// </summary>
		protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) {
			RowUpdatedEventArgs e = new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
			return e;
		}
		protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) {
			RowUpdatingEventArgs e = new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
			return e;
		}
		/// <summary>
		/// Handlers are looked up at raise time, so adding or removing one takes effect for the
		/// next row; nothing is raised when there is no handler or the arguments are null.
		/// </summary>
		protected override void OnRowUpdating(RowUpdatingEventArgs value) {
			RowUpdatingEventHandler handler = (RowUpdatingEventHandler)this.Events[EventRowUpdating];
			if ((null != handler) && (null != value)) {
				handler(this, value);
			}
		}

		protected override void OnRowUpdated(RowUpdatedEventArgs value) {
			RowUpdatedEventHandler handler = (RowUpdatedEventHandler)this.Events[EventRowUpdated];
			if ((null != handler) && (null != value)) {
				handler(this, value);
			}
		}
		/// <summary>
		/// Checks the commands in the order select, insert, update, delete and returns the first
		/// connection found, or null if none has one; e.g. a null select command and an insert
		/// command with a connection yield the insert command's connection.
		/// </summary>
		protected override ConnectionBase GetConnection() {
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
			else return null;
		}
		#endregion

		/// <summary>
		/// Handlers go into the component's Events list under the static key that OnRowUpdating
		/// reads.
		/// </summary>
		public event RowUpdatingEventHandler RowUpdating {
			add {
				this.Events.AddHandler(EventRowUpdating, value);
			}
			remove {
				this.Events.RemoveHandler(EventRowUpdating, value);
			}
		}

		/// <summary>
		/// Handlers are stored under the key that OnRowUpdated reads.
		/// </summary>
		public event RowUpdatedEventHandler RowUpdated {
			add {
				this.Events.AddHandler(EventRowUpdated, value);
			}
			remove {
				this.Events.RemoveHandler(EventRowUpdated, value);
			}
		}
	}
}
