using System;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;
using ODataProvider;

namespace System.Data.CData.SharePoint {
  /// Automatically generates single-table commands that are used to reconcile changes made to a DataSet with the associated SharePoint data.
  public class SharePointCommandBuilder : DbCommandBuilder {

    /// Initializes a new instance of the SharePointCommandBuilder class.
    public SharePointCommandBuilder() {
      // Quote characters come from configuration and default to square brackets.
      QuotePrefix = ConfigAccess.Instance.GetConfigAsString(DbOptions.IdentifierOpenQuote, "[");
      QuoteSuffix = ConfigAccess.Instance.GetConfigAsString(DbOptions.IdentifierCloseQuote, "]");
    }

    /// Initializes a new instance of the SharePointCommandBuilder class.
    public SharePointCommandBuilder(SharePointDataAdapter dataAdapter) : this() {
      DataAdapter = dataAdapter;
    }

    /// Gets and sets a SharePointDataAdapter for which SQL statement are automatically generated.
    public new SharePointDataAdapter DataAdapter {
      get { return (SharePointDataAdapter) base.DataAdapter; }
      set { base.DataAdapter = value; }
    }

    /// Retrieves parameter information from the stored procedure specified in the SharePointCommand and populates the Parameters collection of the specified SharePointCommand object.
    public static void DeriveParameters(SharePointCommand command) {
      if (command == null) {
        // A null command is reported as a wrapped ArgumentNullException rather than a
        // NullReferenceException.
        throw ExceptionFactory.WrapException(new ArgumentNullException("command"));
      }
      command.FillDeriveParameters();
    }

    /// Applies provider-specific parameter information; no additional information is applied.
    protected override void ApplyParameterInfo(DbParameter parameter, DataRow dataRow, StatementType statementType, bool whereClause) {
    }

    /// Retrieves SQL for deleting rows from the DataProviderTable.
    public new SharePointCommand GetDeleteCommand() {
      return (SharePointCommand) base.GetDeleteCommand();
    }

    /// Retrieves SQL for deleting rows from the DataProviderTable.
    public new SharePointCommand GetDeleteCommand(bool useColumnsForParameterNames) {
      return (SharePointCommand) base.GetDeleteCommand(useColumnsForParameterNames);
    }

    /// Gets the conflict resolution strategy used when building command text.
    public override ConflictOption ConflictOption {
      get {
        // The getter always returns OverwriteChanges, so generated update and delete commands
        // match rows by key, not by original values.
        return ConflictOption.OverwriteChanges;
      }
    }

    /// Retrieves SQL for inserting rows into the DataProviderTable.
    public new SharePointCommand GetInsertCommand() {
      return (SharePointCommand) base.GetInsertCommand();
    }

    /// Retrieves SQL for inserting rows into the DataProviderTable.
    public new SharePointCommand GetInsertCommand(bool useColumnsForParameterNames) {
      return (SharePointCommand) base.GetInsertCommand(useColumnsForParameterNames);
    }

    /// Given a unquoted identifier in the correct catalog case, returns the correct quoted form of that identifier, including properly escaping any embedded quotes in the identifier.
    public override string QuoteIdentifier(string unquoted) {
      // Backslashes are escaped first so the escapes added for brackets are not doubled; "a]b"
      // becomes "[a\]b]".
      unquoted = unquoted.Replace("\\", "\\\\").Replace("[", "\\[").Replace("]", "\\]");

      return QuotePrefix + unquoted + QuoteSuffix;
    }

    /// Returns the name of the specified parameter in the format of @p#.
    protected override string GetParameterName(int ordinal) {
      return "@p" + ordinal;
    }

    /// Returns the name of the specified parameter in the format of @name.
    protected override string GetParameterName(string name) {
      return "@" + name;
    }

    /// Returns the placeholder for the parameter in the associated SQL statement.
    protected override string GetParameterPlaceholder(int ordinal) {
      return GetParameterName(ordinal);
    }

    /// Returns schema information for the source DataTable.
    protected override DataTable GetSchemaTable(DbCommand srcCommand) {
      // SchemaOnly with KeyInfo gets column and key metadata without fetching rows; the reader is
      // closed once the table is read.
      using (IDataReader reader = srcCommand.ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo)) {
        return reader.GetSchemaTable();
      }
    }

    /// Gets the automatically generated object that is used to update the DataProviderTable
    public new SharePointCommand GetUpdateCommand() {
      return (SharePointCommand) base.GetUpdateCommand();
    }

    /// Gets the automatically generated object that is used to update the DataProviderTable
    public new SharePointCommand GetUpdateCommand(bool useColumnsForParameterNames) {
      return (SharePointCommand) base.GetUpdateCommand(useColumnsForParameterNames);
    }

    /// Allows the provider implementation to handle the RowUpdating event
    protected override void SetRowUpdatingHandler(DbDataAdapter adapter) {
      // The base class calls this once to attach and again for the same adapter to detach, so one
      // handler is never attached twice.
      if (adapter == base.DataAdapter) {
        ((SharePointDataAdapter) adapter).RowUpdating -= OnRowUpdatingHandler;
      } else {
        ((SharePointDataAdapter) adapter).RowUpdating += OnRowUpdatingHandler;
      }
    }

    #region OnRowUpdatingHandler
    private void OnRowUpdatingHandler(object sender, RowUpdatingEventArgs e) {
      RowUpdatingHandler(e);
    }
    #endregion

    #region UnquoteIdentifier
    public override string UnquoteIdentifier(string quoted) {
      String rslt;

      if (string.IsNullOrEmpty(quoted)) {
        rslt = quoted;
        return rslt;
      }

      // Only bracket-quoted text is unescaped, and the unescaping reverses QuoteIdentifier in the
      // opposite order. A text that starts with "[" is assumed to end with "]", and a single "["
      // would throw.
      if (quoted[0] == '[') {
        quoted = quoted.Substring(1, quoted.Length - 2); // strip quotes
        quoted = quoted.Replace("\\[", "[").Replace("\\]", "]").Replace("\\\\", "\\");
      }
      rslt = quoted;
      return rslt;
    }
    #endregion

  } // SharePointCommandBuilder
} // System.Data.CData.SharePoint
