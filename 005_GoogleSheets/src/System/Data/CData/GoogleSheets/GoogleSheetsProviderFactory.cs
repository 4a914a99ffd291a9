/*
 * Supplies the provider's ADO.NET objects and generates a data adapter's update commands. The
 * factory is one shared Instance whose Create methods each return a new provider object. The
 * command builder quotes identifiers in square brackets and names parameters @p1, @p2 and so on.
 * It also hooks the adapter's RowUpdating event, so the base DbCommandBuilder can supply commands
 * while rows are updated.
 */
using System;
using System.Data.Common;

namespace System.Data.CData.GoogleSheets {
  /// <summary>Makes the provider's ADO.NET objects (DbProviderFactories).</summary>
  public sealed class GoogleSheetsProviderFactory : DbProviderFactory {
    /// <summary>
    /// The private constructor makes this field the only instance, which is the static Instance
    /// field that DbProviderFactories looks up for a provider.
    /// </summary>
    public static readonly GoogleSheetsProviderFactory Instance = new GoogleSheetsProviderFactory();

    private GoogleSheetsProviderFactory() { }

    public override bool CanCreateDataSourceEnumerator { get { return false; } }
    public override DbCommand CreateCommand() { return new GoogleSheetsCommand(); }
    public override DbCommandBuilder CreateCommandBuilder() { return new GoogleSheetsCommandBuilder(); }
    public override DbConnection CreateConnection() { return new GoogleSheetsConnection(); }
    public override DbConnectionStringBuilder CreateConnectionStringBuilder() { return new GoogleSheetsConnectionStringBuilder(); }
    public override DbDataAdapter CreateDataAdapter() { return new GoogleSheetsDataAdapter(); }
    public override DbParameter CreateParameter() { return new GoogleSheetsParameter(); }
  }

  /// <summary>
  /// Makes the INSERT, UPDATE and DELETE commands of a GoogleSheetsDataAdapter from its SELECT:
  /// names are quoted in [ ], parameters are @p1, @p2, ...
  /// </summary>
  public sealed class GoogleSheetsCommandBuilder : DbCommandBuilder {
    public GoogleSheetsCommandBuilder() {
      QuotePrefix = "[";
      QuoteSuffix = "]";
    }

    public GoogleSheetsCommandBuilder(GoogleSheetsDataAdapter adapter) : this() { DataAdapter = adapter; }

    public new GoogleSheetsDataAdapter DataAdapter {
      get { return (GoogleSheetsDataAdapter)base.DataAdapter; }
      set { base.DataAdapter = value; }
    }

    public new GoogleSheetsCommand GetInsertCommand() { return (GoogleSheetsCommand)base.GetInsertCommand(); }
    public new GoogleSheetsCommand GetUpdateCommand() { return (GoogleSheetsCommand)base.GetUpdateCommand(); }
    public new GoogleSheetsCommand GetDeleteCommand() { return (GoogleSheetsCommand)base.GetDeleteCommand(); }

    /// <summary>
    /// This empty override adds no provider-specific type information to the parameters the builder
    /// generates.
    /// </summary>
    protected override void ApplyParameterInfo(DbParameter parameter, DataRow row, StatementType statementType, bool whereClause) { }
    protected override string GetParameterName(int parameterOrdinal) { return "@p" + parameterOrdinal; }
    protected override string GetParameterName(string parameterName) { return "@" + parameterName; }
    protected override string GetParameterPlaceholder(int parameterOrdinal) { return "@p" + parameterOrdinal; }

    public override string QuoteIdentifier(string unquotedIdentifier) {
      // A closing bracket inside the name is doubled, so 'a]b' becomes '[a]]b]', and null becomes
      // '[]'.
      return QuotePrefix + (unquotedIdentifier ?? "").Replace(QuoteSuffix, QuoteSuffix + QuoteSuffix) + QuoteSuffix;
    }

    public override string UnquoteIdentifier(string quotedIdentifier) {
      string text = quotedIdentifier ?? "";
      // Only text wrapped in both brackets is changed, so '[a]]b]' gives 'a]b'. Text without both
      // brackets, such as 'abc', is returned unchanged, and null gives an empty string.
      if (text.StartsWith(QuotePrefix) && text.EndsWith(QuoteSuffix) && text.Length >= 2) text = text.Substring(1, text.Length - 2).Replace(QuoteSuffix + QuoteSuffix, QuoteSuffix);
      return text;
    }

    protected override void SetRowUpdatingHandler(DbDataAdapter adapter) {
      // The cast throws InvalidCastException if the adapter belongs to another provider.
      GoogleSheetsDataAdapter sheets = (GoogleSheetsDataAdapter)adapter;
      // When the adapter passed in is the one the builder currently holds, the handler is removed;
      // any other adapter has it added.
      if (adapter == base.DataAdapter) sheets.RowUpdating -= OnRowUpdating;
      else sheets.RowUpdating += OnRowUpdating;
    }

    /// <summary>
    /// Forwards each RowUpdating event to the base class handler, which fills in the INSERT, UPDATE
    /// or DELETE command the adapter lacks.
    /// </summary>
    private void OnRowUpdating(object sender, RowUpdatingEventArgs e) { RowUpdatingHandler(e); }
  }
}
