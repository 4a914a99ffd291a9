using System.Data.Common;

namespace System.Data.CData.SharePoint {
	/// <summary>
	/// Provides data for the <see cref="DbDataAdapter.RowUpdated"/> event.
	/// </summary>
	internal sealed class TemplateRowUpdatedEventArgs : RowUpdatedEventArgs {
  	/// <summary>
		/// Initializes a new instance of the <see cref="TemplateRowUpdatedEventArgs"/> class.
		/// </summary>
		/// <param name="row">The <see cref="DataRow"/> sent through an <see cref="IDataAdapter.Update(DataSet)"/>.</param>
		/// <param name="command">The <see cref="IDbCommand"/> executed when <see cref="DbDataAdapter.Update(DataSet)"/> is called.</param>
		/// <param name="statementType">One of the <see cref="StatementType"/> values that specifies the type of query executed.</param>
		/// <param name="tableMapping">The <see cref="DataTableMapping"/> sent through an <see cref="IDataAdapter.Update(DataSet)"/>.</param>
		public TemplateRowUpdatedEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(row, command, statementType, tableMapping) {
		}
	}
}
