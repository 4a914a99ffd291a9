/*
 * Holds static provider configuration: the date format, the map from operation names to procedure
 * types and the database options. The static constructor sets all of these once. The class also
 * provides a factory for the data access chain.
 */
namespace RssDataProvider
{
    using EvdeFen.Sql;

    internal class ProviderRegistry
    {
        #region Statics

        /// <summary>
        /// Java-style date pattern matching RFC 822 style feed dates.
        /// </summary>
        public static string[] DateFormats = new string[] { "EEE, dd MMM yyyy HH:mm:ss Z" };
        public static string[] FallbackTypes = null;
        public static TypeMap<string, System.Type> OperationTypes;
        public static TypeMap<string, System.Type> ChildTypes = null;
        public static DbOptionBuilder OptionBuilder = new DbOptionBuilder();

        /// <summary>
        /// Builds a chain of caching properties, a caching queue and the resource object.
        /// EnhancedQuery inserts a TableMapper between the queue and the resources; any other
        /// option passes the queue on directly.
        /// </summary>
        public static IDataAccess CreateDataAccess(IDataConnection p0, DataAccessOptions p1)
        {
            if (p1 == DataAccessOptions.EnhancedQuery)
            {
                MapCachingProperties p2 = new MapCachingProperties(p0, null);
                NullCachingQueue eg = new NullCachingQueue(p0, p2);
                TableMapper z = new TableMapper(p0, eg);
                LinqToRSSResources di = new LinqToRSSResources(p0, z);
                return di;
            }
            else
            {
                MapCachingProperties Yh = new MapCachingProperties(p0, null);
                NullCachingQueue Nf = new NullCachingQueue(p0, Yh);
                LinqToRSSResources Ih = new LinqToRSSResources(p0, Nf);
                return Ih;
            }
        }

        #endregion Statics

        #region Class Constructor

        static ProviderRegistry()
        {
            OperationTypes = new TypeMap<string, System.Type>();
            OptionBuilder.Config(DbOptions.NormalizationOptions, NormalizationOption.DEFAULT_NORMALIZATIONS);
            OptionBuilder.Config(DbOptions.ResourceKey, new string[] { "CreateSchema.MIROREL" });
            OptionBuilder.Config(DbOptions.IdentifierEscape, new string[] { "URI" });
            OptionBuilder.Config(DbOptions.UseNewResultSetPolicy, true);
            // Each upper-case operation key maps to the procedure type that handles it.
            OperationTypes.Add("MELMETRO.RSSADOOPS.GETFEED", typeof(GetFeedProcedure));
            OperationTypes.Add("MELMETRO.RSSADOOPS.TESTCONNECTION", typeof(TestConnectionProcedure));
            OperationTypes.Add("MELMETRO.RSSADOOPS.LISTCOLUMNS", typeof(ListColumnsProcedure));
            OperationTypes.Add("MELMETRO.RSSADOOPS.LISTTABLES", typeof(ListTablesProcedure));
            OperationTypes.Add("MELMETRO.RSSADOOPS.CREATESCHEMA", typeof(CreateSchemaProcedure));
        }

        #endregion Class Constructor
    }
}
