/*
 * Holds the provider's static configuration. The static constructor fills a lookup from operation
 * name to command class and sets the database options. CreateDataAccess wraps a connection in a
 * chain of data-access layers, adding a tracing layer only for enhanced queries.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  /// <summary>
  /// Maintains customizations specific to GoogleCalendarADO.
  /// </summary>
  /// <exclude/>
  internal class ProviderConfig {
    /// <summary>
    /// Registers the command types and the provider options.
    /// </summary>
    /// <exclude/>
    static ProviderConfig() {
      CommandTypes = new KeyedRows<String, Type>();
      SecondaryCommandTypes = null;
      OptionsBuilder = new DbOptionBuilder();
      // Turns on OAuth, applies the default normalizations, sets one date-time pattern with
      // offset, and allows SearchTerms and SingleEvents as enhanced SQL terms.
      OptionsBuilder.Config(DbOptions.UseOAuth, "*");
      OptionsBuilder.Config(DbOptions.NormalizationOptions, NormalizationOption.DEFAULT_NORMALIZATIONS);
      OptionsBuilder.Config(DbOptions.DateTimeFormats, new string[] { "yyyy-MM-dd'T'HH:mm:sszzz" });
      OptionsBuilder.Config(DbOptions.SupportEnhancedSQL, new string[] { "SearchTerms", "SingleEvents" });
      OptionsBuilder.Config(DbOptions.HasEmbeddedOAuthToken, true);
      OptionsBuilder.Config(DbOptions.UseNewResultSetPolicy, true);
      // Each operation key ends in a verb. SELECT and UPDATE map to the commands defined
      // alongside, and TESTCONNECTION maps to ColorsListCommand.
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.SELECT", typeof(CalendarSelectCommand));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.INSERT", typeof(InsertEventOperation));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.UPDATE", typeof(CalendarUpdateCommand));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.DELETE", typeof(GoogleCalendarDeletesReader));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.OAUTH", typeof(OAuthOperation));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.LISTTABLES", typeof(CalendarListOperation));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.LISTTABLECOLUMNS", typeof(EventSchemaOperation));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.TESTCONNECTION", typeof(ColorsListCommand));
      CommandTypes.Add("MELMETRO.GOOGLECALENDARADOOPS.CREATESCHEMA", typeof(CreateSchemaProcedure));
    }

    /// <summary>
    /// Create an <see cref="IDataAccess"/> instance.
    /// </summary>
    /// <param name="requestConnection">The <see cref="IDataConnection"/> to use for inbound requests.</param>
    /// <param name="argOption"><see cref="DataAccessOptions"/> to use.</param>
    /// <returns/>
    public static IDataAccess CreateDataAccess(IDataConnection requestConnection, DataAccessOptions argOption) {
      // ReferenceEquals compares the option instance itself, so only the EnhancedQuery object
      // takes this branch. Each layer wraps the one built before it, and the outermost retrying
      // layer is returned: retrying, then concurrency, tracing, encoding, with metadata innermost.
      if (ReferenceEquals(argOption, DataAccessOptions.EnhancedQuery)) {
        MetadataDataAccess normalizationProtocol = new MetadataDataAccess(requestConnection);
        EncodingProtocol encodingProtocol = new EncodingProtocol(requestConnection, normalizationProtocol);
        ProtocolTracingStreamBuilder protocolTracingStreamBuilder = new ProtocolTracingStreamBuilder(requestConnection, encodingProtocol);
        ConcurrencyProtocol concurrencyProtocol = new ConcurrencyProtocol(requestConnection, protocolTracingStreamBuilder);
        RetryingDataAccess reconnector = new RetryingDataAccess(requestConnection, concurrencyProtocol);
        return reconnector;
      }
      else {
        // Builds the same chain without the tracing layer, so concurrency wraps encoding directly.
        MetadataDataAccess normalizationProtocol = new MetadataDataAccess(requestConnection);
        EncodingProtocol encodingProtocol = new EncodingProtocol(requestConnection, normalizationProtocol);
        ConcurrencyProtocol concurrencyProtocol = new ConcurrencyProtocol(requestConnection, encodingProtocol);
        RetryingDataAccess reconnector = new RetryingDataAccess(requestConnection, concurrencyProtocol);
        return reconnector;
      }
    }

    /// <summary>
    /// Command types by procedure name.
    /// </summary>
    /// <exclude/>
    public static KeyedRows<String, Type> CommandTypes;

    /// <summary>
    /// Left null by the static constructor, so any reader has to handle a null value.
    /// </summary>
    public static KeyedRows<String, Type> SecondaryCommandTypes;

    /// <summary>
    /// DbOption for GoogleCalendar.
    /// </summary>
    public static DbOptionBuilder OptionsBuilder;
  }
}
