/*
 * Holds the static option set that describes this provider's MySQL dialect and builds the
 * data-access object for a connection. The static constructor fills OptionBuilder once, before the
 * class is first used, with the SQL function lists, backtick identifier quoting, datetime formats,
 * transaction and bulk support, and disabled metadata caching. Whether the database name is
 * exposed as a schema or as a catalog is decided from useSchemaProperty at that moment.
 * CreateDataAccess wraps the connection in one ConnectionHolder, which the MySqlDataAccess, the
 * RequestExecutor and the returned DataAccess all share.
 */
using System;
using System.Data.Common;
using EvdeFen;
using EvdeFen.Sql;

namespace SshTransport
{
  internal class MySqlProviderConfig
  {
	public static DbOptionBuilder OptionBuilder = new DbOptionBuilder();
    public static MultiValueMap<String, Type> TypeMap = new MultiValueMap<String, Type>();
    public static MultiValueMap<String, Type> AltTypeMap = new MultiValueMap<String, Type>();
    /// <summary>
    /// Only the static constructor reads this. Static field initializers run before the constructor
    /// body, so it is still true there, and assigning it later does not change options that are
    /// already configured.
    /// </summary>
    public static bool useSchemaProperty = true;

	/// <summary>
	/// The connection must be a DataConnectionHandle, or the cast below throws
	/// InvalidCastException. The result is built in dependency order: first the holder, then the
	/// provider access that uses it, then the executor that needs both.
	/// </summary>
	public static IDataAccess CreateDataAccess(IDataConnection c, DataAccessOptions d)
	{
	  ConnectionHolder holder = new ConnectionHolder((DataConnectionHandle)c);

	  MySqlDataAccess dataAccess = new MySqlDataAccess(holder);

	  RequestExecutor executor = new RequestExecutor(holder, dataAccess);

      IDataAccess access = new DataAccess(holder.K(), executor);

      return access;
	}

    /// <summary>
    /// Runs once per application domain, before any static member is first used, so every caller
    /// sees the same fully configured builder.
    /// </summary>
    static MySqlProviderConfig()
    {
      OptionBuilder.Config(DbOptions.AllowEvaluateCriteria, false);
      OptionBuilder.Config(DbOptions.AllowNormalizeSQL, true);
      OptionBuilder.Config(DbOptions.BatchOperationMode, "General");
      OptionBuilder.Config(DbOptions.SupportsAccessMultipleIdSelect, true);
      OptionBuilder.Config(DbOptions.SupportNoTableQuery, true);
      OptionBuilder.Config(DbOptions.ResultsIncludeSchema, "FullSchema");
      OptionBuilder.Config(DbOptions.ExpandAsteriskColumn, false);
      OptionBuilder.Config(DbOptions.SupportSchemaOnlyQuery, true);
      OptionBuilder.Config(DbOptions.AllowUpdatesWithoutKey, true);
      OptionBuilder.Config(DbOptions.UseConnectionPooling, true);
      OptionBuilder.Config(DbOptions.ReportsGMTTime, false);
      OptionBuilder.Config(DbOptions.IdentifierOpenQuote, "`");
      OptionBuilder.Config(DbOptions.IdentifierCloseQuote, "`");
      OptionBuilder.Config(DbOptions.SupportTransaction, true);
      OptionBuilder.Config(DbOptions.StringFunctions, "CONCAT,INSERT,LEFT,LTRIM,LENGTH,LOCATE,LCASE,REPEAT,REPLACE,RIGHT,RTRIM,SUBSTRING,UCASE,ASCII,CHAR,LOCATE_2,SOUNDEX,SPACE,BIT_LENGTH,CHAR_LENGTH,OCTET_LENGTH,POSITION");
      OptionBuilder.Config(DbOptions.NumericFunctions, "ABS,ACOS,ASIN,ATAN,ATAN2,CEILING,COS,COT,EXP,FLOOR,LOG,MOD,SIGN,SIN,SQRT,TAN,PI,RAND,DEGREES,LOG10,POWER,RADIANS,ROUND,TRUNCATE");
      OptionBuilder.Config(DbOptions.TimeDateFunctions, "NOW,CURDATE,DAYOFMONTH,DAYOFWEEK,DAYOFYEAR,MONTH,QUARTER,WEEK,YEAR,CURTIME,HOUR,MINUTE,SECOND,TIMESTAMPADD,TIMESTAMPDIFF,DAYNAME,MONTHNAME,CURRENT_DATE,CURRENT_TIME,CURRENT_TIMESTAMP,EXTRACT");
      OptionBuilder.Config(DbOptions.IsBulkModeSupport, true);

      // Exactly one of schema or catalog carries the database name, and the multiple-catalogs and
      // multiple-schemas flags are set so that they agree with that choice.
      if ( useSchemaProperty )
      {
        OptionBuilder.Config(DbOptions.SchemaProperty, "Database");
        OptionBuilder.Config(DbOptions.SupportsMultipleCatalogs, false);
        OptionBuilder.Config(DbOptions.SupportsMultipleSchemas, true);
      }
      else
      {
        OptionBuilder.Config(DbOptions.CatalogProperty, "Database");
        OptionBuilder.Config(DbOptions.SupportsMultipleCatalogs, true);
        OptionBuilder.Config(DbOptions.SupportsMultipleSchemas, false);
      }

      OptionBuilder.Config(DbOptions.Dialect, "MySQL");
      // The same 24-hour year-month-day pattern is used both as the accepted formats list and as
      // the source format.
      OptionBuilder.Config(DbOptions.DatetimeStringFormats, new String[] { "yyyy-MM-dd HH:mm:ss" });
      OptionBuilder.Config(DbOptions.SourceDatetimeStringFormat, "yyyy-MM-dd HH:mm:ss");
      OptionBuilder.Config(DbOptions.SQLCapabilityCriteria, CapabilityCatalog.aya);
      // All six metadata caches are switched off.
      OptionBuilder.Config(DbOptions.CacheMetadataSchemas, false);
      OptionBuilder.Config(DbOptions.CacheMetadataTables, false);
      OptionBuilder.Config(DbOptions.CacheMetadataTableColumns, false);
      OptionBuilder.Config(DbOptions.CacheMetadataProcedures, false);
      OptionBuilder.Config(DbOptions.CacheMetadataProcedureParameters, false);
      OptionBuilder.Config(DbOptions.CacheMetadataIndex, false);
      // URL template with Server, Port and Database placeholders.
      OptionBuilder.Config(DbOptions.JdbcDbUrlPattern, "${Server}:${Port}/${Database}");
      OptionBuilder.Config(DbOptions.CustomizedProviderFunctionFilter, new FullTextSearchRewriter());
	}
  }
}
