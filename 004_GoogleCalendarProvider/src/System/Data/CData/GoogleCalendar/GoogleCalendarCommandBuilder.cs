using System;
using EvdeFen.Sql;
using System.Data;
using System.Data.Common;
using GoogleCalendarProvider;

namespace System.Data.CData.GoogleCalendar
{
  /// <summary>
  /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
  /// </summary>
  public class GoogleCalendarCommandBuilder : DbCommandBuilder
  {
    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    public GoogleCalendarCommandBuilder()
      : base()
    {
      // Quote characters come from provider options and fall back to square brackets.
      this.QuotePrefix = ProviderConfig.OptionsBuilder.GetConfigAsString(DbOptions.IdentifierOpenQuote, "[");
      this.QuoteSuffix = ProviderConfig.OptionsBuilder.GetConfigAsString(DbOptions.IdentifierCloseQuote, "]");
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    public GoogleCalendarCommandBuilder(GoogleCalendarDataAdapter dataAdapter)
      : this()
    {
      this.DataAdapter = dataAdapter;
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    static public void DeriveParameters(GoogleCalendarCommand command)
    {
      if(command == null)
      {
        // Passes through the provider's exception mapper rather than throwing the
        // ArgumentNullException directly.
        throw ExceptionMapper.Wrap(new ArgumentNullException("command"));
      }

      command.FillDeriveParameters();
    }

    /// <summary>
    /// Left empty, so parameter types from the schema row are not applied to the generated
    /// parameters.
    /// </summary>
    protected override void ApplyParameterInfo(DbParameter parameter, DataRow dataRow, StatementType statementType, bool whereClause)
    {
      // Nothing
    }

    /// <summary>
    /// Gets the quoted identifier for the given unquoted identifier
    /// </summary>
    /// <param name="unquoted">A simple identifier like &quot;mytable&quot;</param>
    /// <returns>A quoted identifier like &quot;[mytable]&quot;</returns>
    override public string QuoteIdentifier(string unquoted)
    {
      // The open and close square brackets - [ ] - are escaped by \
      // So we have to escape the opening and closing escape symbols as well.
      unquoted = unquoted.Replace(@"\", @"\\").Replace(@"[", @"\[").Replace(@"]", @"\]");

      var quoted = QuotePrefix + unquoted + QuoteSuffix;
      return quoted;
    }

    /// <summary>
    /// Gets the unquoted identifier for the given quoted identifier
    /// </summary>
    /// <param name="quoted">A quoted identifier like &quot;[mytable]&quot;</param>
    /// <returns>A simple identifier like &quot;mytable&quot;</returns>
    override public string UnquoteIdentifier(string quoted)
    {
      if (String.IsNullOrEmpty(quoted))
      {
        return quoted;
      }
      else
      {
        // Only text starting with '[' is unquoted. The last character is dropped without being
        // checked, and the escapes are reversed in the opposite order from QuoteIdentifier.
        if (quoted[0] == '[')
        {
          quoted = quoted.Substring(1, quoted.Length - 2);

          quoted = quoted.Replace(@"\[", @"[").Replace(@"\]", @"]").Replace(@"\\", @"\");
        }

        return quoted;
      }
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarDataAdapter DataAdapter
    {
      get { return (GoogleCalendarDataAdapter)base.DataAdapter; }
      set { base.DataAdapter = value; }
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarCommand GetDeleteCommand()
    {
      return (GoogleCalendarCommand)base.GetDeleteCommand();
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarCommand GetDeleteCommand(bool useColumnsForParameterNames)
    {
      return (GoogleCalendarCommand)base.GetDeleteCommand(useColumnsForParameterNames);
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarCommand GetInsertCommand()
    {
      return (GoogleCalendarCommand)base.GetInsertCommand();
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarCommand GetInsertCommand(bool useColumnsForParameterNames)
    {
      return (GoogleCalendarCommand)base.GetInsertCommand(useColumnsForParameterNames);
    }

    protected override string GetParameterName(int ordinal)
    {
      return "@p" + ordinal;
    }

    protected override string GetParameterName(string name)
    {
      return "@" + name;
    }

    protected override string GetParameterPlaceholder(int ordinal)
    {
      return GetParameterName(ordinal);
    }

    protected override DataTable GetSchemaTable(DbCommand srcCommand)
    {
      // SchemaOnly with KeyInfo gives column and key metadata without fetching rows. The reader is
      // closed even when reading the schema fails.
      IDataReader reader = srcCommand.ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo);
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
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarCommand GetUpdateCommand()
    {
      return (GoogleCalendarCommand)base.GetUpdateCommand();
    }

    /// <summary>
    /// This class is provided for the support of the Rapid Application Development (RAD) design-time environment that is provided with Microsoft Visual Studio. This class will not function outside of that design-time environment.
    /// </summary>
    new public GoogleCalendarCommand GetUpdateCommand(bool useColumnsForParameterNames)
    {
      return (GoogleCalendarCommand)base.GetUpdateCommand(useColumnsForParameterNames);
    }

    /// <summary>
    /// The base class calls this once to attach a handler and again to detach it. The handler is
    /// added for a new adapter and removed when the adapter is the current one.
    /// </summary>
    protected override void SetRowUpdatingHandler(DbDataAdapter adapter)
    {
      // the other one is removed at Dispose
      if (adapter != base.DataAdapter)
      {
        ((GoogleCalendarDataAdapter)adapter).RowUpdating += OnRowUpdatingHandler;
      }
      else
      {
        ((GoogleCalendarDataAdapter)adapter).RowUpdating -= OnRowUpdatingHandler;
      }
    }

    void OnRowUpdatingHandler(object sender, System.Data.Common.RowUpdatingEventArgs e)
    {
      RowUpdatingHandler(e);
    }

    /// <summary>
    /// Always OverwriteChanges, so generated update and delete commands do not use the original
    /// column values to detect concurrent changes.
    /// </summary>
    override public ConflictOption ConflictOption
    {
      get
      {
        return ConflictOption.OverwriteChanges;
      }
    }
  }
}
