/*
 * Generates insert, update and delete commands for a FacebookDataAdapter on top of
 * DbCommandBuilder. It takes the identifier quote characters from the connector configuration and
 * reads source schema by running the select command in schema-only mode. It names parameters with
 * an @ prefix, escapes identifiers with backslashes, and routes the adapter's RowUpdating event
 * into the base builder's handler. The typed Get*Command methods only cast the base results.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.CData.Facebook;

using EvdeFen.Sql;
using FacebookConnector;

namespace System.Data.CData.Facebook {
	public class FacebookCommandBuilder : DbCommandBuilder {
		public FacebookCommandBuilder() : base() {
			// Falls back to square brackets when no quote characters are configured.
			QuotePrefix = ConnectorConfiguration.optionBuilder.GetConfigAsString(global::EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[");
			QuoteSuffix = ConnectorConfiguration.optionBuilder.GetConfigAsString(global::EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]");
		}

		public FacebookCommandBuilder(FacebookDataAdapter dataAdapter) : this() {
			DataAdapter = dataAdapter;
		}

		/// <summary>
		/// Throws for a null command. Otherwise the command's parameter collection is cleared and
		/// refilled from procedure metadata.
		/// </summary>
		public static void DeriveParameters(FacebookCommand command){
			if (command == null){
                throw ErrorMessages.UnwrapException(new ArgumentNullException("command"));
			}
			command.FillDeriveParameters();
		}

		protected override void ApplyParameterInfo(DbParameter parameter, DataRow dataRow, StatementType statementType, bool whereClause) {}

		public override string QuoteIdentifier(string unquoted){
			// Backslashes are escaped first so that escapes added for brackets are not doubled.
			// With the default quotes, a]b becomes [a\]b].
			unquoted = unquoted.Replace("\\", "\\\\").Replace("[", "\\[").Replace("]", "\\]");
			string part = QuotePrefix + unquoted + QuoteSuffix;
			return part;
		}

		public override string UnquoteIdentifier(string quoted ){
			if (string.IsNullOrEmpty (quoted)){
				return quoted;
			}
			// Only text that starts with '[' is changed: the first and last characters are dropped
			// and the escapes are reversed, so [a\]b] becomes a]b.
			if (quoted [0] == '[') {
				quoted = quoted.Substring (1, quoted.Length - 2);
				quoted = quoted.Replace("\\[", "[").Replace("\\]", "]").Replace("\\\\", "\\");
			}
			return quoted;
		}

		public new FacebookDataAdapter DataAdapter {
			get { return (FacebookDataAdapter) base.DataAdapter; }
			set { base.DataAdapter = value; }
		}

		public new FacebookCommand GetDeleteCommand() {
			return (FacebookCommand) base.GetDeleteCommand();
		}

		public new FacebookCommand GetDeleteCommand(bool useColumnsForParameterNames) {
			return (FacebookCommand) base.GetDeleteCommand(useColumnsForParameterNames);
		}

		public new FacebookCommand GetInsertCommand() {
			return (FacebookCommand) base.GetInsertCommand();
		}

		public new FacebookCommand GetInsertCommand(bool useColumnsForParameterNames) {
			return (FacebookCommand) base.GetInsertCommand(useColumnsForParameterNames);
		}

		protected override string GetParameterName(int ordinal) {
			// Ordinal 3 gives "@p3". Placeholders use the same form.
			return "@p" + ordinal;
		}

		protected override string GetParameterName(string name) {
			return "@" + name;
		}

		protected override string GetParameterPlaceholder(int ordinal) {
			return GetParameterName(ordinal);
		}

		protected override DataTable GetSchemaTable(DbCommand srcCommand) {
			// The reader is closed in the finally block, even when reading the schema fails.
			IDataReader reader = srcCommand.ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo);
			try {
				return reader.GetSchemaTable();
			}
			finally {
				reader.Close();
			}
		}

		public new FacebookCommand GetUpdateCommand() {
			return (FacebookCommand) base.GetUpdateCommand();
		}

		public new FacebookCommand GetUpdateCommand(bool useColumnsForParameterNames) {
			return (FacebookCommand) base.GetUpdateCommand(useColumnsForParameterNames);
		}

		protected override void SetRowUpdatingHandler(DbDataAdapter adapter) {
			// Removes the handler when given the adapter that is currently set, and adds it for
			// any other adapter.
			if (adapter == base.DataAdapter) {
				((FacebookDataAdapter)adapter).RowUpdating -= new RowUpdatingEventHandler(this.OnRowUpdatingHandler);
			} else {
				((FacebookDataAdapter)adapter).RowUpdating += new RowUpdatingEventHandler(this.OnRowUpdatingHandler);
			}
		}

		private void OnRowUpdatingHandler(object sender, RowUpdatingEventArgs e) {
			base.RowUpdatingHandler(e);
		}

		public override ConflictOption ConflictOption {
			// Only the getter is overridden, so it always reports OverwriteChanges whatever value
			// is set.
			get { return System.Data.ConflictOption.OverwriteChanges; }
		}
	}
}
