/*
 * Provides a database provider over an EvdeFen.Sql data connection whose metadata lookups pass
 * names through base.h before delegating to DatabaseProviderBase. It also holds a SQL dialect that
 * writes "@@" parameters verbatim, and a small WinForms dialog around a connection string editor.
 * Temp table work runs in two steps. CreateTempTable builds a sanitized table name, optionally
 * drops an existing table, reads the source table's columns and hands them to TempTableHelper.e.
 * MergeTempTable reads the temp table's columns and passes them, with the normalized target, to
 * TempTableHelper.O; failures in both paths are rethrown through ExceptionFactory2.K with the name
 * from GetProviderName.
 */
namespace ODataProvider {
	using System;
	using System.ComponentModel;
	using System.Data;
	using System.Drawing;
	using System.Runtime.InteropServices;
	using System.Windows.Forms;

	internal sealed class SystemVariableDialect : EvdeFen.Sql.Dialect {
		/// <summary>
		/// Single shared dialect instance.
		/// </summary>
		public static SystemVariableDialect Instance = new SystemVariableDialect();

		public override string WriteTerm (EvdeFen.Sql.SqlExpression expression) {
			if (expression is EvdeFen.Sql.SqlConstantColumn) {
				var column = (EvdeFen.Sql.SqlConstantColumn) expression;
				if (column.GetExpr() is EvdeFen.Sql.SqlValueExpression) {
					var value = (EvdeFen.Sql.SqlValueExpression) column.GetExpr();
					if (value.IsParameter() && value.GetParameterName().StartsWith("@@")) {
						return value.GetParameterName();
					}
				}
			}
			return null;
		}
	}

	internal class TempTableConnection : DatabaseProviderBase {
		public TempTableConnection (EvdeFen.Sql.IDataConnection connection) : base (connection) {
		}

		/// <summary>
		/// Base handling runs first, and only then is atx.l called with atw.
		/// </summary>
		protected internal override void OnConnectionChanged (bool connected) {
			base.OnConnectionChanged (connected);
			atx.l (atw);
		}

		/// <summary>
		/// After d() and a log entry through G, this returns a zero-length array.
		/// </summary>
		public override EvdeFen.Sql.CatalogInfo[] GetCatalogs () {
			d ();
			this.G (atb, "Invoking getCatalogs()", null);
			var catalogs = new EvdeFen.Sql.CatalogInfo[0];
			return catalogs;
		}

		/// <summary>
		/// The catalog goes through base.h before it is logged, and the result is a zero-length
		/// array.
		/// </summary>
		public override EvdeFen.Sql.SchemaInfo[] GetSchemas (string catalog) {
			d ();
			catalog = base.h (catalog);
			this.G (atb, "Invoking getSchemas({0})", catalog);
			var schemas = new EvdeFen.Sql.SchemaInfo[0];
			return schemas;
		}

		/// <summary>
		/// Each of the three names goes through base.h before the base lookup. CreateTempTable and
		/// MergeTempTable call this override, so their column lookups get the same treatment.
		/// </summary>
		public override EvdeFen.Sql.ColumnInfo[] GetColumns (string catalog, string schema, string table) {
			catalog = base.h (catalog);
			schema = base.h (schema);
			table = base.h (table);
			var columns = base.GetColumns (catalog, schema, table);
			return columns;
		}

		/// <summary>
		/// Applies the same per-name normalization as GetColumns to index lookups.
		/// </summary>
		public override EvdeFen.Sql.IndexInfo[] GetIndexes (string catalog, string schema, string table) {
			catalog = base.h (catalog);
			schema = base.h (schema);
			table = base.h (table);
			var indexes = base.GetIndexes (catalog, schema, table);
			return indexes;
		}

		public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters (string catalog, string schema, string procedure) {
			catalog = base.h (catalog);
			schema = base.h (schema);
			procedure = base.h (procedure);
			var parameters = base.GetProcedureParameters (catalog, schema, procedure);
			return parameters;
		}

		/// <summary>
		/// Options come from flags.q(). When options.q(1) and options.b(32) both hold, bit 32 is
		/// cleared from options.n (for example n = 33 becomes 1) and a message is reported through
		/// M, so the base alteration runs without that bit.
		/// </summary>
		public override AlterResult AlterColumnType (EvdeFen.Sql.IResultSet resultSet, EvdeFen.Sql.SqlTable table, ColumnFlags flags) {
			var options = flags.q ();
			if (options.q (1)) {
				if (options.b (32)) {
					options.n &= ~32;
					M (DatabaseProviderBase.g, "", "The column data type alteration is disabled.", null);
				}
			}
			var result = base.AlterColumnType (resultSet, table, options);
			return result;
		}

		public override EvdeFen.Sql.SqlTable CreateTempTable (EvdeFen.Sql.SqlTable sourceTable, EvdeFen.Sql.SqlTable tempTable, bool dropExisting) {
			// In the temp name, '(' and ')' become '_' before each part goes through base.h, so
			// "Sales(copy)" becomes "Sales_copy_".
			var table = new EvdeFen.Sql.SqlTable (base.h (tempTable.GetCatalog ()), base.h (tempTable.GetSchema ()), base.h (this.ReplaceParentheses (tempTable.GetName ())));
			// A failed drop is only logged through G and does not stop the creation attempt below.
			if (dropExisting) {
				var quotedName = this.gI (table);
				var dropSql = StringHelper.Ui ("DROP TABLE IF EXISTS {0}", quotedName);
				var parser = new EvdeFen.Sql.SqlParser (dropSql, null, EvdeFen.Sql.StatementType.UNKNOWN);
				try {
					this.K (new EvdeFen.Sql.SQLQuery (parser, 1), null, 0);
				} catch (Exception ex) {
					this.G (DatabaseProviderBase.g, "Unable to drop the temp table[{0}], error: {1}", quotedName, StringHelper.GetMessage (ex));
				}
			}
			try {
				// Both names must be present and the source must yield at least one column. Each
				// check throws a plain Exception, which the catch below wraps with the provider
				// name and the temp table's full name.
				if (sourceTable == null || StringHelper.GD (sourceTable.GetName()) || table == null || StringHelper.GD (table.GetName())) {
					throw new Exception ("Lack of the original table name or temp table name.");
				}
				// Columns are read from the source table, and those definitions go to
				// TempTableHelper.e together with the sanitized temp table.
				var columns = this.GetColumns (sourceTable.GetCatalog (), sourceTable.GetSchema (), sourceTable.GetName ());
				if (columns == null || columns.Length < 1) {
					throw new Exception ("Lack of the column information.");
				}
				TempTableHelper.e (this, table, columns);
			} catch (Exception ex) {
				throw ExceptionFactory2.K (this.GetProviderName (), "Failed to create the temp table '{0}'. Error message: [{1}].", table == null ? "" : table.GetFullName (), StringHelper.GetMessage (ex));
			}
			var result = table;
			return result;
		}

		public override void MergeTempTable (EvdeFen.Sql.SqlTable tempTable, EvdeFen.Sql.SqlTable targetTable) {
			// Missing names are rejected before any lookup, and the literal "UNKNOWN" is used for
			// both table names in the message.
			if (tempTable == null || StringHelper.GD (tempTable.GetName()) || targetTable == null || StringHelper.GD (targetTable.GetName())) {
				throw ExceptionFactory2.K (this.GetProviderName (), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", "UNKNOWN", "UNKNOWN", "Both the source table name and the temp table name are required.");
			}
			EvdeFen.Sql.ColumnInfo[] columns = null;
			Exception error = null;
			// The target is normalized here through base.h. The temp table is passed as given,
			// because its names are normalized inside GetColumns.
			var target = new EvdeFen.Sql.SqlTable (base.h (targetTable.GetCatalog ()), base.h (targetTable.GetSchema ()), base.h (targetTable.GetName ()));
			try {
				// A lookup exception is captured in error instead of propagating, so the finally
				// block can report its message. If no exception occurred but the lookup returned
				// null or no columns, the fixed text "Failed to retrieve the source table schema"
				// is reported instead.
				try {
					columns = this.GetColumns (tempTable.GetCatalog (), tempTable.GetSchema (), tempTable.GetName ());
				} catch (Exception ex) {
					error = ex;
				}
			} finally {
				if (columns == null || columns.Length == 0) {
					var message = "Failed to retrieve the source table schema";
					throw ExceptionFactory2.K (this.GetProviderName (), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", tempTable.GetFullName (), this.gI (target), error != null ? StringHelper.GetMessage (error) : message);
				}
			}
			try {
				// Merge failures are wrapped with the same message template, naming the temp
				// table's full name and the target as formatted by gI.
				TempTableHelper.O (this, tempTable, columns, target);
			} catch (Exception ex) {
				throw ExceptionFactory2.K (this.GetProviderName (), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", tempTable.GetFullName (), this.gI (target), StringHelper.GetMessage (ex));
			}
		}

		/// <summary>
		/// Reads the "providername" value through u and falls back to "SQLStandardDriver" when
		/// StringHelper.GD returns true for it. The result heads every wrapped temp table error.
		/// </summary>
		protected internal override string GetProviderName () {
			var providerName = this.u ("providername");
			if (StringHelper.GD (providerName)) {
				providerName = "SQLStandardDriver";
			}
			return providerName;
		}

		protected internal override CommandBuilder ParseConnectionString (string connectionString, string providerName, StringDictionary<string, string> properties) {
			// Only the connection string reaches CommandBuilder.m; providerName and properties are
			// not consulted.
			var builder = CommandBuilder.m (connectionString);
			return builder;
		}

		protected internal override RowBuilder GetDefaultOptions () {
			RowBuilder options = null;
			return options;
		}

		protected internal override string BuildConnectionString (StringDictionary<string, string> properties) {
			string connectionString = null;
			return connectionString;
		}

		/// <summary>
		/// DateTimeParser values are converted by DatabaseProviderBase.tc together with atf. Any
		/// other value, including null, is returned unchanged.
		/// </summary>
		protected internal override object ConvertValue (object value, int dataType, int length) {
			object result;
			if (value is DateTimeParser) {
				result = DatabaseProviderBase.tc ((DateTimeParser) value, atf);
			} else {
				result = value;
			}
			return result;
		}

		/// <summary>
		/// Starts from the object returned by Clone on the base options. It sets both
		/// identifier-case flags from the "storeslowercaseidentifiers" and
		/// "storesuppercaseidentifiers" values, each parsed by StringHelper.ToBool with false as
		/// its second argument.
		/// </summary>
		protected internal override EvdeFen.Sql.RebuildOptions UJ () {
			var options = base.UJ ().Clone ();
			var lowercase = this.u ("storeslowercaseidentifiers");
			var uppercase = this.u ("storesuppercaseidentifiers");
			options.SetStoresLowercaseIdentifiers (StringHelper.ToBool (lowercase, false));
			options.SetStoresUpperCaseIdentifiers (StringHelper.ToBool (uppercase, false));
			var result = options;
			return result;
		}

		/// <summary>
		/// Walks the name one character at a time, writing '_' for each '(' or ')' and keeping
		/// every other character. A name for which StringHelper.GD returns true is returned as is.
		/// </summary>
		private string ReplaceParentheses (string name) {
			if (StringHelper.GD (name)) {
				return name;
			}
			var builder = new CamlStringBuilder ();
			for (var i = 0; i < name.Length; i++) {
				var ch = name[i];
				if (ch == '(' || ch == ')') {
					builder.vQ ('_');
				} else {
					builder.vQ (ch);
				}
			}
			var result = builder.ToString ();
			return result;
		}
	}

	/// <summary>
	/// OK and Cancel each set DialogResult and close the form. The Test Connection button, hidden
	/// unless requested in the constructor, forwards its click to testConnectionHandler when one is
	/// set.
	/// </summary>
	internal class ConnectionStringForm : System.Windows.Forms.Form {
		private IContainer components = null;
		private System.EventHandler testConnectionHandler;
		private Button okButton;
		private Button cancelButton;
		private Button testConnectionButton;
		private ConnectionStringEditor connectionStringEditor;

		/// <summary>
		/// Chains with false, so the test button stays hidden.
		/// </summary>
		public ConnectionStringForm () : this(false) {
		}

		public ConnectionStringForm (bool showTestButton) {
			this.InitializeComponent();
			// Visibility is set after InitializeComponent, because the button exists only from
			// then on.
			testConnectionButton.Visible = showTestButton;
		}

		private void OnOkClick (object sender, System.EventArgs e) {
			this.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.Close ();
		}

		private void OnTestConnectionClick (object sender, System.EventArgs e) {
			// Skips the call when no handler is assigned. The handler receives the form as sender,
			// not the button.
			if (testConnectionHandler != null) {
				testConnectionHandler (this, e);
			}
		}

		private void OnCancelClick (object sender, System.EventArgs e) {
			this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.Close ();
		}

		/// <summary>
		/// components is disposed only on the disposing path, and base.Dispose then releases the
		/// form itself.
		/// </summary>
		protected override void Dispose (bool disposing) {
			if (disposing && components != null) {
				components.Dispose ();
			}
			base.Dispose (disposing);
		}

		private void InitializeComponent () {
			this.okButton = new Button ();
			this.cancelButton = new Button ();
			this.testConnectionButton = new Button ();
			this.connectionStringEditor = new ConnectionStringEditor ();
			// SuspendLayout here and ResumeLayout(false) at the end batch the property changes, so
			// layout is not recalculated after each one.
			this.SuspendLayout ();
			this.okButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			this.okButton.Location = new Point (194, 365);
			this.okButton.Name = "okButton";
			this.okButton.Size = new Size (75, 23);
			this.okButton.TabIndex = 0;
			this.okButton.Text = "OK";
			this.okButton.UseVisualStyleBackColor = true;
			this.okButton.Click += new System.EventHandler (this.OnOkClick);
			this.cancelButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			this.cancelButton.DialogResult = DialogResult.Cancel;
			this.cancelButton.Location = new Point (275, 365);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new Size (75, 23);
			this.cancelButton.TabIndex = 0;
			this.cancelButton.Text = "Cancel";
			this.cancelButton.UseVisualStyleBackColor = true;
			this.cancelButton.Click += new System.EventHandler (this.OnCancelClick);
			this.testConnectionButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
			this.testConnectionButton.Location = new Point (12, 365);
			this.testConnectionButton.Name = "testConnectionButton";
			this.testConnectionButton.Size = new Size (100, 23);
			this.testConnectionButton.TabIndex = 0;
			this.testConnectionButton.Text = "Test Connection";
			this.testConnectionButton.UseVisualStyleBackColor = true;
			this.testConnectionButton.Click += new System.EventHandler (this.OnTestConnectionClick);
			// The editor is anchored on all four sides so it grows with the form, while the
			// bottom-anchored buttons stay in their corners.
			this.connectionStringEditor.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			this.connectionStringEditor.Location = new Point (12, 12);
			this.connectionStringEditor.Name = "connectionStringEditor";
			this.connectionStringEditor.Size = new Size (338, 347);
			this.connectionStringEditor.TabIndex = 1;
			// AcceptButton and CancelButton let Enter trigger OK and Escape trigger Cancel, and
			// cancelButton also carries DialogResult.Cancel itself.
			this.AcceptButton = this.okButton;
			this.AutoScaleDimensions = new SizeF (6f, 13f);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.CancelButton = this.cancelButton;
			this.ClientSize = new Size (362, 396);
			this.Controls.Add (this.connectionStringEditor);
			this.Controls.Add (this.cancelButton);
			this.Controls.Add (this.okButton);
			this.Controls.Add (this.testConnectionButton);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ConnectionStringForm";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.Text = "Connection String";
			this.ResumeLayout (false);
		}
	}
}
