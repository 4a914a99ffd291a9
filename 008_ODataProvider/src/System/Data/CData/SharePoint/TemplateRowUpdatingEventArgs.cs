using System.Data.Common;

namespace System.Data.CData.SharePoint {
	/// <summary>
	/// Provides data for an update operation on a <see cref="DataRow"/> as part of a data adapter operation.
	/// </summary>
	internal sealed class TemplateRowUpdatingEventArgs : RowUpdatingEventArgs {
		/// <summary>
		/// Initializes a new instance of the <see cref="TemplateRowUpdatingEventArgs"/> class.
		/// </summary>
		/// <param name="row">The <see cref="DataRow"/> to update in the <see cref="SharePointDataAdapter"/>'s DataSet.</param>
		/// <param name="command">The <see cref="IDbCommand"/> to execute during <see cref="DbDataAdapter.Update(DataSet)"/>.</param>
		/// <param name="statementType">One of the <see cref="StatementType"/> values that specifies the type of query executed.</param>
		/// <param name="tableMapping">The <see cref="DataTableMapping"/> sent through an <see cref="IDataAdapter.Update(DataSet)"/>.</param>
		public TemplateRowUpdatingEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(row, command, statementType, tableMapping) {
		}
	}
}
