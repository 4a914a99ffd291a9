using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.Exchange
{
/// <summary>
/// CommandBuilder works in conjunction with ExchangeDataAdapter to
/// generate Update, Insert, or DeleteStatements.
/// SelectCommand will be used to build the syntax.
/// CommandBuilder registers itself as RowUpdating event handler for the ExchangeDataAdapter.
/// </summary>
public class ExchangeCommandBuilder : DbCommandBuilder {

        /// <summary>
        /// ExchangeCommandBuilder class constructor. This builder generates commands automatically
        /// when properties of the ExchangeCommandBuilder associated with ExchangeDataAdapter changes.
        /// </summary>
		public ExchangeCommandBuilder()
            : base()
		{
			// Identifier quotes come from configuration, defaulting to square brackets.
			base.QuotePrefix = global::EvdeFen.Sql.DbOptionsProvider.Current.GetConfigAsString(global::EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[");
			base.QuoteSuffix = global::EvdeFen.Sql.DbOptionsProvider.Current.GetConfigAsString(global::EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]");
		}

        /// <summary>
        /// The constructor associates the ExchangeCommandBuilder with the ExchangeDataAdapter. The
        /// ExchangeDataAdapter input parameter is known as the ExchangeDataAdapter property.
        /// </summary>
        /// <param name="dataAdapter">The dataAdapter parameter is the name of the ExchangeDataAdapter object.</param>
		public ExchangeCommandBuilder(ExchangeDataAdapter dataAdapter)
            : this() {
			this.DataAdapter = dataAdapter;
		}

        /// <summary>
        /// Provides automatic parameter discovery capabilities for the current stored procedure
        /// by populating the Parameters collection associated with the command object.
        /// </summary>
        /// <param name="command">The command object to derive parameters for.</param>
		public static void DeriveParameters(ExchangeCommand command) {
			// A null command is rejected before any schema lookup.
			if (command == null) {
				throw global::EvdeFen.Sql.ErrorBuilder.Build(new ArgumentNullException("command"));
			}

			command.FillDeriveParameters();
		}

        /// <summary>
        /// Given a parameter and its Row schema information, set the parameter object parameters.
        /// </summary>
        /// <param name="parameter">The parameter object.</param>
        /// <param name="dataRow">The row schema object.</param>
        /// <param name="statementType">The type of command where the parameter info is going to be applied.</param>
        /// <param name="whereClause">The whereClause flag</param>
		protected override void ApplyParameterInfo(DbParameter parameter, DataRow dataRow, StatementType statementType, bool whereClause) {

		}

		public override string QuoteIdentifier(string unquoted)
		{
			// Backslashes are escaped first so the escapes added for brackets are not doubled. For
			// example, a]b becomes [a\]b].
			unquoted = unquoted.Replace("\\", "\\\\").Replace("[", "\\[").Replace("]", "\\]");
			return QuotePrefix + unquoted + QuoteSuffix;
		}

		public override string UnquoteIdentifier(string quoted)
		{
			if (String.IsNullOrEmpty(quoted)) {
				return quoted; 
			}
			// Only text starting with '[' is unquoted. It assumes the last character is the
			// closing quote and does not check the configured prefix.
			if (quoted[0] == '[') {
				quoted = quoted.Substring(1, quoted.Length - 2);
				// Undoes QuoteIdentifier in reverse order, restoring backslashes last.
				quoted = quoted.Replace("\\[", "[").Replace("\\]", "]").Replace("\\\\","\\");
			}
			return quoted;
		}

        /// <summary>
        /// Gets or sets Exchange specific ExchangeDataAdapter object for which SQL statements are automatically generated.
        /// </summary>
		public new ExchangeDataAdapter DataAdapter {
            get { return (ExchangeDataAdapter)base.DataAdapter; }
			set { base.DataAdapter = value; }
		}

		/// <summary>
		/// Gets the automatically generated Exchange specific ExchangeCommand object required to perform deletions
		/// on the database.
		/// The GetDeleteCommand method returns the automatically generated DeleteCommand
		/// </summary>
		/// <returns>ExchangeCommand</returns>
		public new ExchangeCommand GetDeleteCommand() {
            return (ExchangeCommand)base.GetDeleteCommand();
		}

        /// <summary>
        /// Gets the automatically generated Exchange specific ExchangeCommand required to perform deletions on the database.
        /// The GetDeleteCommand method returns the automatically generated DeleteCommand
        /// </summary>
        /// <param name="useColumnsForParameterNames">If true, GetDeleteCommand will attempt to use column names whenever generating parameter names</param>
        /// <returns>An Exchange specific ExchangeCommand.</returns>
		public new ExchangeCommand GetDeleteCommand(bool useColumnsForParameterNames) {
            return (ExchangeCommand)base.GetDeleteCommand(useColumnsForParameterNames);
		}

        /// <summary>
        /// Gets Exchange specific ExchangeCommand object for retrieving updated rows for insert.
        /// The GetInsertCommand method returns the automatically generated InsertCommand
        /// </summary>
        /// <returns>The automatically generated Exchange-specific ExchangeCommand object required to perform</returns>
		public new ExchangeCommand GetInsertCommand() {
            return (ExchangeCommand)base.GetInsertCommand();
		}

        /// <summary>
        /// Gets Exchange specific ExchangeCommand object for retrieving updated rows for insert.
        /// The GetInsertCommand method returns the automatically generated InsertCommand
        /// </summary>
        /// <param name="useColumnsForParameterNames">If true, GetInsertCommand will attempt to use column names whenever generating parameter names.</param>
        /// <returns>The automatically generated Exchange-specific ExchangeCommand object required to perform </returns>
		public new ExchangeCommand GetInsertCommand(bool useColumnsForParameterNames) {
            return (ExchangeCommand)base.GetInsertCommand(useColumnsForParameterNames);
		}

		protected override string GetParameterName(int ordinal) {
			return "@p" + ordinal;
		}

		protected override string GetParameterName(string name) {
			return "@"+name;
		}

		protected override string GetParameterPlaceholder(int ordinal) {
			return GetParameterName(ordinal);
		}

		protected override DataTable GetSchemaTable(DbCommand srcCommand)
		{
			// Runs the source command for schema and key info only. The reader is closed even if
			// GetSchemaTable throws.
			IDataReader reader = srcCommand.ExecuteReader(CommandBehavior.SchemaOnly|CommandBehavior.KeyInfo);
			try
			{
				return reader.GetSchemaTable();
			}
			finally
			{
				reader.Close();
			}
		}

        /// <summary>
        /// Gets an automatically generated Exchange specific ExchangeCommand object required to perform updates
        /// on the database.
        /// The GetUpdateCommand method returns the automatically generated UpdateCommand
        /// </summary>
        /// <returns> An Exchange specific ExchangeCommand.</returns>
		public new ExchangeCommand GetUpdateCommand() {
            return (ExchangeCommand)base.GetUpdateCommand();
		}

        /// <summary>
        /// Gets an automatically generated Exchange specific ExchangeCommand object required to perform updates
        /// on the database.
        /// The GetUpdateCommand method returns the automatically generated UpdateCommand
        /// </summary>
        /// <param name="useColumnsForParameterNames">If true, GetUpdateCommand will attempt to use column names whenever generating parameter names</param>
        /// <returns> An Exchange specific ExchangeCommand.</returns>
		public new ExchangeCommand GetUpdateCommand(bool useColumnsForParameterNames) {
            return (ExchangeCommand)base.GetUpdateCommand(useColumnsForParameterNames);
		}

		/// <summary>
		/// The base class calls this when the adapter changes. The current adapter is unsubscribed,
		/// and any other adapter is subscribed.
		/// </summary>
		protected override void SetRowUpdatingHandler(DbDataAdapter adapter) {
			if (adapter == base.DataAdapter) {
				((ExchangeDataAdapter)adapter).RowUpdating -= new RowUpdatingEventHandler(this.OnRowUpdatingHandler);
			}
			else
			{
				((ExchangeDataAdapter)adapter).RowUpdating += new RowUpdatingEventHandler(this.OnRowUpdatingHandler);
			}
		}

		private void OnRowUpdatingHandler(object sender, RowUpdatingEventArgs e) {
			RowUpdatingHandler(e);
		}

		/// <summary>
		/// Always OverwriteChanges, so generated update and delete commands match rows by key only,
		/// without original-value checks.
		/// </summary>
		public override ConflictOption ConflictOption {
			get {
				return ConflictOption.OverwriteChanges ;
			}
		}
	}
}
