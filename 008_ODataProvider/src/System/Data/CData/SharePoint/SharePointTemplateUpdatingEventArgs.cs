/*
 * Event-argument types that the data adapter creates for each row before and after an update. Both
 * pass all four arguments straight to the framework base classes.
 */
namespace System.Data.CData.SharePoint
{
    using System.Data;
    using System.Data.Common;

    internal sealed class TemplateRowUpdatingEventArgs : System.Data.Common.RowUpdatingEventArgs {
        public TemplateRowUpdatingEventArgs(System.Data.DataRow row, System.Data.IDbCommand command, System.Data.StatementType statementType, System.Data.Common.DataTableMapping tableMapping) : base(row, command, statementType, tableMapping) { }
    }
    internal sealed class TemplateRowUpdatedEventArgs : System.Data.Common.RowUpdatedEventArgs {
        public TemplateRowUpdatedEventArgs(System.Data.DataRow row, System.Data.IDbCommand command, System.Data.StatementType statementType, System.Data.Common.DataTableMapping tableMapping) : base(row, command, statementType, tableMapping) { }
    }
}
