/*
 * Builds flat string tables of connection-property metadata, twelve cells per property, and at
 * construction picks one of them by an edition name. DescribedProperties is the master list.
 * Flatten copies it unchanged for the first table. Compose builds the other four from name lists:
 * it looks up each name through Describe, which clones the row, blanks per-user default paths and,
 * for hidden names, clears the description and visibility, and then appends InternalProperties.
 * MarkOptional then edits one built table in place. The static arrays are only read, so each
 * constructor call produces fresh tables that share no mutable rows with the static data.
 */
using System;
using System.Collections.Generic;

namespace ceo190K
{
    internal partial class RecordEnumerator : System.Collections.IEnumerator
    {
        // Each property is described by twelve cells: name, display name, default value,
        // allowed values, description, required, category, type, visible, sensitive,
        // password, extra options.
        private const int RowWidth = 12;

        /// <summary>
        /// Master rows for the properties that carry descriptions, with cells in the order given by
        /// the RowWidth comment. Describe finds a row by exact, case-sensitive equality on cell 0,
        /// so a name in the constructor's lists must match the spelling here exactly, for example
        /// "ProxySSLType" and not "ProxySslType". Values are all text: booleans appear as
        /// "true"/"false" and sometimes "True"/"False". Defaults beginning with %APPDATA% survive
        /// only in the table built by plain Flatten. Every other path writes to a clone, so these
        /// rows stay as declared for the life of the process.
        /// </summary>
        private static readonly string[][] DescribedProperties =
        {
            new[] { "AlwaysRequestTableDependencies", "Always Request Table Dependencies", "false", "", "Control whether you want to always retrieve Table Dependencies (Foreign Keys). Setting this to TRUE might slow down queries and increase amount of calls made.", "false", "", "bool", "true", "false", "false", "CATORDINAL=1 ORDINAL=1" },
            new[] { "AuthScheme", "Auth Scheme", "BASIC", "NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH", "The scheme used for authentication. Accepted entries are NTLM, BASIC, DIGEST, NONE, NEGOTIATE, KERBEROSDELEGATION and OAUTH.", "false", "Authentication", "string", "true", "false", "false", "CATORDINAL=1 ORDINAL=5" },
            new[] { "AutoCache", "Auto Cache", "false", "", "Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .", "false", "Caching", "bool", "true", "false", "false", "" },
            new[] { "BodyType", "Body Type", "Best", "Best,HTML,Text", "The BodyType element identifies how the body text is formatted in the response. The possible options are: Best - The response will return the richest available content of body text, HTML - The response will return an item body as HTML, Text - The response will return an item body as plain text. The default is set to Best.", "false", "", "string", "true", "false", "false", "" },
            new[] { "CacheConnection", "Cache Connection", "", "", "The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.", "false", "Caching", "string", "true", "false", "false", "" },
            new[] { "CacheLocation", "Cache Location", "%APPDATA%\\EvdeFen\\Exchange Data Provider", "", "Specifies the path to the cache when caching to a file.", "false", "Caching", "string", "true", "false", "false", "" },
            new[] { "CacheMetadata", "Cache Metadata", "false", "", "This property determines whether or not to cache the table metadata to a file store.", "false", "Caching", "bool", "true", "false", "false", "" },
            new[] { "CacheProvider", "Cache Provider", "", "", "The name of the provider to be used to cache data.", "false", "Caching", "string", "true", "false", "false", "" },
            new[] { "CacheTolerance", "Cache Tolerance", "600", "", "The tolerance for stale data in the cache specified in seconds when using AutoCache .", "false", "Caching", "string", "true", "false", "false", "" },
            new[] { "ConnectionLifeTime", "Connection Life Time", "0", "", "The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.", "false", "", "string", "true", "false", "false", "" },
            new[] { "DisableServerSideFiltering", "Disable Server Side Filtering", "false", "", "Control whether you want to disable server-side filtering. By default this property is set to False, and server-side filtering is attempted for all columns/tables.", "false", "", "bool", "true", "false", "false", "CATORDINAL=1 ORDINAL=1" },
            new[] { "FirewallPassword", "Firewall Password", "", "", "A password used to authenticate to a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "true", "VARIANT PASSWORD ORDINAL=4" },
            new[] { "FirewallPort", "Firewall Port", "", "", "The TCP port for a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false", "VARIANT ORDINAL=5" },
            new[] { "FirewallServer", "Firewall Server", "", "", "The name or IP address of a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false", "VARIANT ORDINAL=2" },
            new[] { "FirewallType", "Firewall Type", "NONE", "NONE,TUNNEL,SOCKS4,SOCKS5", "The protocol used by a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false", "VARIANT ORDINAL=1" },
            new[] { "FirewallUser", "Firewall User", "", "", "The user name to use to authenticate with a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false", "ORDINAL=3" },
            new[] { "GroupId", "Group Id", "", "", "Specify this GroupId in order to access the OneNote documents for this group.", "false", "", "string", "true", "false", "false", "" },
            new[] { "ImpersonationType", "Impersonation Type", "PrincipalName", "PrincipalName,SID,PrimarySmtpAddress,SmtpAddress", "The type of identifier to use with impersonation while sending requests to the Exchange site.", "false", "", "string", "true", "false", "false", "" },
            new[] { "ImpersonationUser", "Impersonation User", "", "", "The user to impersonate while sending requests to the Exchange site.", "false", "", "string", "true", "false", "false", "" },
            new[] { "IncludeContent", "Include Content", "false", "", "A boolean indicating if additional content should be retrieved.", "false", "", "bool", "true", "false", "false", "" },
            new[] { "InitiateOAuth", "Initiate OAuth", "OFF", "OFF,GETANDREFRESH,REFRESH", "Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.", "false", "OAuth", "string", "true", "false", "false", "" },
            new[] { "Location", "Location", "%APPDATA%\\EvdeFen\\Exchange Data Provider\\Schema", "", "A path to the directory that contains the schema files defining tables, views, and stored procedures.", "false", "Schema", "string", "true", "false", "false", "DEFAULT FOLDERSELECTOR" },
            new[] { "Logfile", "Logfile", "", "", "A path to the log file.", "false", "Logging", "string", "true", "false", "false", "VARIANT FILESELECTOR" },
            new[] { "MaxLogFileCount", "Max Log File Count", "", "", "A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.", "false", "Logging", "string", "true", "false", "false", "" },
            new[] { "MaxLogFileSize", "Max Log File Size", "100MB", "", "A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.", "false", "Logging", "string", "true", "false", "false", "" },
            new[] { "MaxRows", "Max Rows", "-1", "", "Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.", "false", "", "string", "true", "false", "false", "" },
            new[] { "OAuthAccessToken", "OAuth Access Token", "", "", "The access token for connecting using OAuth.", "false", "OAuth", "string", "true", "false", "false", "OAUTHREQ" },
            new[] { "OAuthClientId", "OAuth Client Id", "", "", "The client ID assigned when you register your application with an OAuth authorization server.", "false", "OAuth", "string", "true", "false", "false", "OAUTHFIELD" },
            new[] { "OAuthClientSecret", "OAuth Client Secret", "", "", "The client secret assigned when you register your application with an OAuth authorization server.", "false", "OAuth", "string", "true", "false", "true", "OAUTHFIELD  PASSWORD" },
            new[] { "OAuthGrantType", "OAuth Grant Type", "CODE", "CODE,CLIENT,PASSWORD", "The grant type for the OAuth flow.", "false", "OAuth", "string", "true", "false", "false", "" },
            new[] { "OAuthSettingsLocation", "OAuth Settings Location", "%APPDATA%\\EvdeFen\\Exchange Data Provider\\OAuthSettings.txt", "", "The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.", "false", "OAuth", "string", "true", "false", "false", "" },
            new[] { "OAuthVerifier", "OAuth Verifier", "", "", "The verifier code returned from the OAuth authorization URL.", "false", "OAuth", "string", "true", "false", "false", "" },
            new[] { "Offline", "Offline", "false", "", "Use offline mode to get the data from the cache instead of the live source.", "false", "Caching", "bool", "true", "false", "false", "" },
            new[] { "Other", "Other", "", "", "These hidden properties are used only in specific use cases.", "false", "", "string", "true", "false", "false", "" },
            new[] { "PageSize", "Page Size", "1000", "", "The number of results to return per page of data retrieved from the Exchange server.", "false", "", "string", "true", "false", "false", "" },
            new[] { "Password", "Password", "", "", "The password used to authenticate to the Exchange site.", "true", "Authentication", "string", "true", "false", "true", "PASSWORD CATORDINAL=1 ORDINAL=2" },
            new[] { "Platform", "Platform", "Exchange_Online", "Exchange2007,Exchange2007_SP1,Exchange2010,Exchange2010_SP1,Exchange2010_SP2,Exchange2013,Exchange2013_SP1,Exchange_Online", "The Platform associated with the Exchange server.", "false", "Authentication", "string", "true", "false", "false", "CATORDINAL=1 ORDINAL=4" },
            new[] { "PoolIdleTimeout", "Pool Idle Timeout", "", "", "The allowed idle time for a connection before it is closed.", "false", "", "string", "true", "false", "false", "" },
            new[] { "PoolMaxSize", "Pool Max Size", "100", "", "The maximum connections in the pool.", "false", "", "string", "true", "false", "false", "" },
            new[] { "PoolMinSize", "Pool Min Size", "1", "", "The minimum number of connections in the pool.", "false", "", "string", "true", "false", "false", "" },
            new[] { "PoolWaitTime", "Pool Wait Time", "", "", "The max seconds to wait for an available connection.", "false", "", "string", "true", "false", "false", "" },
            new[] { "ProxyAuthScheme", "Proxy Auth Scheme", "BASIC", "BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY", "The authentication type to use to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false", "ORDINAL=3" },
            new[] { "ProxyAutoDetect", "Proxy Auto Detect", "True", "", "This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.", "false", "Proxy", "bool", "true", "false", "false", "VARIANT ORDINAL=1" },
            new[] { "ProxyExceptions", "Proxy Exceptions", "", "", "A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .", "false", "Proxy", "string", "true", "false", "false", "" },
            new[] { "ProxyPassword", "Proxy Password", "", "", "A password to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "true", "VARIANT PASSWORD ORDINAL=5" },
            new[] { "ProxyPort", "Proxy Port", "80", "", "The TCP port the ProxyServer proxy is running on.", "false", "Proxy", "string", "true", "false", "false", "VARIANT ORDINAL=6" },
            new[] { "ProxyServer", "Proxy Server", "", "", "The hostname or IP address of a proxy to route HTTP traffic through.", "false", "Proxy", "string", "true", "false", "false", "VARIANT ORDINAL=2" },
            new[] { "ProxySSLType", "Proxy SSL Type", "AUTO", "AUTO,ALWAYS,NEVER,TUNNEL", "The SSL type to use when connecting to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false", "VARIANT ORDINAL=7" },
            new[] { "ProxyUser", "Proxy User", "", "", "A user name to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false", "VARIANT ORDINAL=4" },
            new[] { "PseudoColumns", "Pseudo Columns", "", "", "This property indicates whether or not to include pseudo columns as columns to the table.", "false", "", "string", "true", "false", "false", "" },
            new[] { "Readonly", "Readonly", "false", "", "You can use this property to enforce read-only access to Exchange from the provider.", "false", "", "bool", "true", "false", "false", "" },
            new[] { "RTK", "RTK", "", "", "The runtime key used for licensing.", "false", "", "string", "true", "false", "false", "VARIANT" },
            new[] { "Schema", "Schema", "EWS", "EWS,MSGraph", "Specify the Exchange schema.", "true", "Schema", "string", "true", "false", "false", "" },
            new[] { "Server", "Server", "", "", "The address of the Exchange server to which you are connecting.", "true", "Authentication", "string", "true", "false", "false", "CATORDINAL=1 ORDINAL=3 KERBEROSSPN" },
            new[] { "SSLServerCert", "SSL Server Cert", "", "", "The certificate to be accepted from the server when connecting using TLS/SSL.", "false", "", "string", "true", "false", "false", "MULTILINE" },
            new[] { "SupportEnhancedSQL", "Support Enhanced SQL", "true", "", "This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.", "false", "", "bool", "true", "false", "false", "" },
            new[] { "Tables", "Tables", "", "", "This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.", "false", "Schema", "string", "true", "false", "false", "VARIANT" },
            new[] { "Tenant", "Tenant", "", "", "The Microsoft Online tenant being used to access data. If not specified, your default tentant will be used.", "true", "Authentication", "string", "true", "false", "false", "CATORDINAL=1 ORDINAL=3" },
            new[] { "Timeout", "Timeout", "60", "", "The value in seconds until the timeout error is thrown, canceling the operation.", "false", "", "string", "true", "false", "false", "VARIANT" },
            new[] { "UseConnectionPooling", "Use Connection Pooling", "False", "", "This property enables connection pooling.", "false", "", "bool", "true", "false", "false", "" },
            new[] { "User", "User", "", "", "The user who is authenticating to the Exchange site.", "true", "Authentication", "string", "true", "false", "false", "CATORDINAL=1 ORDINAL=1" },
            new[] { "UserId", "User Id", "", "", "Specify this UserId in order to access Outlook resources for a pecific user. Required when OAuthGrantType is set to 'CLIENT'.", "false", "", "string", "true", "false", "false", "" },
            new[] { "Verbosity", "Verbosity", "1", "", "The verbosity level that determines the amount of detail included in the log file.", "false", "Logging", "string", "true", "false", "false", "VARIANT" },
            new[] { "Views", "Views", "", "", "Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.", "false", "Schema", "string", "true", "false", "false", "VARIANT" }
        };

        /// <summary>
        /// Rows appended to the end of every table Compose builds, after the shown and hidden rows,
        /// and absent from the table built by plain Flatten. They are added without passing through
        /// Describe, so their cells reach each table exactly as written here, including defaults
        /// such as "300" for CacheCommandTimeout. A row added here therefore appears in all four
        /// composed tables at once.
        /// </summary>
        private static readonly string[][] InternalProperties =
        {
            new[] { "AllowLoadLocalInfile", "Allow Load Local Infile", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "AllowLocalInfile", "Allow Local Infile", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "AllowReadOnlyColumnsInUpdate", "Allow Read Only Columns In Update", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "BooleanAsBit", "Boolean As Bit", "True", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "BooleanColumnSize", "Boolean Column Size", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "CacheCommandTimeout", "Cache Command Timeout", "300", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "CacheOptions", "Cache Options", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "CacheSchema", "Cache Schema", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "CacheStatusConnection", "Cache Status Connection", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "CacheStatusProvider", "Cache Status Provider", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "CacheTransactionSize", "Cache Transaction Size", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "CallbackURL", "Callback URL", "", "", "", "false", "OAuth", "string", "false", "false", "false", "" },
            new[] { "Charset", "Charset", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "CheckPromptMode", "Check Prompt Mode", "True", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "Class", "Class", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ClientCulture", "Client Culture", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ConnectTimeout", "Connect Timeout", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ContentBidiFormatStr", "Content Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ConvertDatetimeToGMT", "Convert Datetime To GMT", "", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "Culture", "Culture", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "Database", "Database", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DateStringFormat", "Date String Format", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DateTimeStringFormat", "Date Time String Format", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DefaultColumnSize", "Default Column Size", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DefaultDecimalPrecision", "Default Decimal Precision", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DefaultDecimalScale", "Default Decimal Scale", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DefaultTimestampScale", "Default Timestamp Scale", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "DisableTelemetry", "Disable Telemetry", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "Driver", "Driver", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "EmptyDateValue", "Empty Date Value", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "EnableLooseCriteriaEvaluation", "Enable Loose Criteria Evaluation", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "EnableMultipeSyncs", "Enable Multipe Syncs", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "EnablePowerBICriteriaModifier", "Enable Power BI Criteria Modifier", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "EncAlgo", "Enc Algo", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "EncIV", "Enc IV", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "EncKey", "Enc Key", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "EncKeyLen", "Enc Key Len", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ExcludeEmbeddedSchemas", "Exclude Embedded Schemas", "False", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ExecuteStoredProcForSchema", "Execute Stored Proc For Schema", "True", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "HideConnectionStringInLog", "Hide Connection String In Log", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "IgnoreTypeErrors", "Ignore Type Errors", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "IgnoreTypes", "Ignore Types", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "IncludeSynonyms", "Include Synonyms", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "Jar", "Jar", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "JdbcDriverClassName", "Jdbc Driver Class Name", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "JdbcURL", "Jdbc URL", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "LogPrefix", "Log Prefix", "", "", "", "false", "Logging", "string", "false", "false", "false", "" },
            new[] { "MaxKeyColumnSize", "Max Key Column Size", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "MaxPrecision", "Max Precision", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "MaxThreads", "Max Threads", "5", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "MetadataBidiFormatStr", "Metadata Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "MinimumDateTime", "Minimum Date Time", "", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "OAuthEncryptKey", "OAuth Encrypt Key", "", "", "", "false", "OAuth", "string", "false", "true", "false", "SENSITIVE" },
            new[] { "OAuthTokenLeaseTime", "OAuth Token Lease Time", "0", "", "", "false", "", "int", "false", "false", "false", "MULTILINE" },
            new[] { "OdaDriverClass", "Oda Driver Class", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "OdaJndiName", "Oda Jndi Name", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "OdaPassword", "Oda Password", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "OdaPropertyConfigId", "Oda Property Config Id", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "OdaURL", "Oda URL", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "OdaUser", "Oda User", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "OEMKey", "OEM Key", "", "", "", "false", "", "string", "false", "false", "false", "VARIANT" },
            new[] { "PreferredDateFormats", "Preferred Date Formats", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "PreloadDataLocation", "Preload Data Location", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "Prompt", "Prompt", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "PWD", "PWD", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "QueryCache", "Query Cache", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "RemarksReporting", "Remarks Reporting", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ReplaceInvalidDatesWithNull", "Replace Invalid Dates With Null", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "ReplaceInvalidTypesWithNull", "Replace Invalid Types With Null", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "ReplicateIgnoreDeletedErrors", "Replicate Ignore Deleted Errors", "false", "", "", "false", "Caching", "bool", "false", "false", "false", "" },
            new[] { "ReplicateInterval", "Replicate Interval", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "ReplicateStartDate", "Replicate Start Date", "", "", "", "false", "Caching", "string", "false", "false", "false", "" },
            new[] { "ReturnCatalog", "Return Catalog", "", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "ReturnSchema", "Return Schema", "", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "ReturnViewsAsTables", "Return Views As Tables", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "SchemaCacheDuration", "Schema Cache Duration", "3600", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "SelectMethod", "Select Method", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "SetBigStringTryClob", "Set Big String Try Clob", "", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "SSLCert", "SSL Cert", "", "", "", "false", "", "string", "false", "false", "false", "VARIANT MULTILINE" },
            new[] { "SupportAccessLinkedMode", "Support Access Linked Mode", "True", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "SupportsCatalogsInTableDefinitions", "Supports Catalogs In Table Definitions", "False", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "SupportsSchemasInTableDefinitions", "Supports Schemas In Table Definitions", "False", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "ThrowsKeyNotFound", "Throws Key Not Found", "", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "TimeStringFormat", "Time String Format", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "TransactionAsBatch", "Transaction As Batch", "false", "", "", "false", "", "bool", "false", "false", "false", "" },
            new[] { "UID", "UID", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "URL", "URL", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "UseCacheInAccessLinkedMode", "Use Cache In Access Linked Mode", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "Username", "Username", "", "", "", "false", "", "string", "false", "false", "false", "" },
            new[] { "ValidateStoredProcedureParameters", "Validate Stored Procedure Parameters", "False", "", "", "false", "", "string", "false", "false", "false", "" }
        };

        /// <summary>
        /// Builds all five tables on every call, whatever the edition, and only afterwards uses the
        /// edition name to choose one for R. The flag is stored in T and is not otherwise read
        /// here. An edition that is null or not in the known list leaves R unassigned by this
        /// constructor.
        /// </summary>
        public RecordEnumerator(string edition, bool flag)
        {
            // F is a cell-for-cell copy of DescribedProperties in declaration order. It keeps the
            // %APPDATA% defaults, every description and the visible cells as written, and it has
            // no internal rows. For example, CacheLocation is row 5, so its default path sits at
            // index 5 * 12 + 2 = 62.
            F = Flatten(DescribedProperties);

            // In O, the first list's rows come first with descriptions kept, then the second
            // list's rows with descriptions cleared and visible set to "false", then the internal
            // rows. Row position follows these lists, not DescribedProperties. For example,
            // AuthScheme is second in the first list, so its name is at index 12 and its display
            // name at 13.
            O = Compose(
                new[] { "AlwaysRequestTableDependencies", "AuthScheme", "BodyType", "DisableServerSideFiltering", "GroupId", "ImpersonationType", "ImpersonationUser", "IncludeContent", "MaxRows", "PageSize", "Password", "PseudoColumns", "Schema", "Server", "SSLServerCert", "SupportEnhancedSQL", "Tenant", "Timeout", "User", "UserId" },
                new[] { "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "CacheTolerance", "FirewallPassword", "FirewallPort", "FirewallServer", "FirewallType", "FirewallUser", "InitiateOAuth", "Location", "Logfile", "MaxLogFileCount", "MaxLogFileSize", "OAuthAccessToken", "OAuthClientId", "OAuthClientSecret", "OAuthGrantType", "OAuthSettingsLocation", "OAuthVerifier", "Offline", "Other", "Platform", "PoolIdleTimeout", "PoolMaxSize", "PoolMinSize", "PoolWaitTime", "ProxyAuthScheme", "ProxyAutoDetect", "ProxyExceptions", "ProxyPassword", "ProxyPort", "ProxyServer", "ProxySSLType", "ProxyUser", "Readonly", "RTK", "Tables", "Verbosity", "Views" });
            // This must run after Compose, because Compose copies Tenant's required cell as "true"
            // from DescribedProperties. Only O is changed, so Tenant stays required in F, B, k and
            // G. O is a fresh array, so the static row is untouched.
            MarkOptional(O, "Tenant");

            // B hides only the six OAuth-related names in the second list. Names in neither list,
            // such as CacheConnection, CacheProvider and the four Pool settings, get no row at all
            // in B. CacheLocation and Location are shown here, but Describe still blanks their
            // %APPDATA% defaults.
            B = Compose(
                new[] { "AlwaysRequestTableDependencies", "AuthScheme", "AutoCache", "BodyType", "CacheLocation", "CacheMetadata", "CacheTolerance", "DisableServerSideFiltering", "FirewallPassword", "FirewallPort", "FirewallServer", "FirewallType", "FirewallUser", "GroupId", "ImpersonationType", "ImpersonationUser", "IncludeContent", "Location", "Logfile", "MaxLogFileCount", "MaxLogFileSize", "MaxRows", "OAuthGrantType", "Offline", "Other", "PageSize", "Password", "Platform", "ProxyAuthScheme", "ProxyAutoDetect", "ProxyExceptions", "ProxyPassword", "ProxyPort", "ProxyServer", "ProxySSLType", "ProxyUser", "PseudoColumns", "Readonly", "RTK", "Schema", "Server", "SSLServerCert", "SupportEnhancedSQL", "Tables", "Tenant", "Timeout", "User", "UserId", "Verbosity", "Views" },
                new[] { "InitiateOAuth", "OAuthAccessToken", "OAuthClientId", "OAuthClientSecret", "OAuthSettingsLocation", "OAuthVerifier" });

            // k shows connection, proxy and firewall settings and hides caching, logging,
            // OAuth-token and pooling ones. Location is shown, but its default comes out empty
            // because it starts with %APPDATA%.
            k = Compose(
                new[] { "AlwaysRequestTableDependencies", "AuthScheme", "BodyType", "DisableServerSideFiltering", "FirewallPassword", "FirewallPort", "FirewallServer", "FirewallType", "FirewallUser", "GroupId", "ImpersonationType", "ImpersonationUser", "IncludeContent", "Location", "MaxRows", "OAuthGrantType", "Other", "PageSize", "Password", "Platform", "ProxyAuthScheme", "ProxyAutoDetect", "ProxyExceptions", "ProxyPassword", "ProxyPort", "ProxyServer", "ProxySSLType", "ProxyUser", "PseudoColumns", "Schema", "Server", "SSLServerCert", "SupportEnhancedSQL", "Tables", "Tenant", "Timeout", "User", "UserId", "Views" },
                new[] { "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "CacheTolerance", "InitiateOAuth", "Logfile", "MaxLogFileCount", "MaxLogFileSize", "OAuthAccessToken", "OAuthClientId", "OAuthClientSecret", "OAuthSettingsLocation", "OAuthVerifier", "Offline", "PoolIdleTimeout", "PoolMaxSize", "PoolMinSize", "PoolWaitTime", "Readonly", "RTK", "Verbosity" });

            // G has no rows for InitiateOAuth, OAuthSettingsLocation or any of the four Pool
            // settings, because they are in neither list. Logging size and count and Verbosity are
            // shown, while Logfile is hidden.
            G = Compose(
                new[] { "AlwaysRequestTableDependencies", "AuthScheme", "BodyType", "DisableServerSideFiltering", "FirewallPassword", "FirewallPort", "FirewallServer", "FirewallType", "FirewallUser", "GroupId", "ImpersonationType", "ImpersonationUser", "IncludeContent", "Location", "MaxLogFileCount", "MaxLogFileSize", "MaxRows", "OAuthGrantType", "Other", "PageSize", "Password", "Platform", "ProxyAuthScheme", "ProxyAutoDetect", "ProxyExceptions", "ProxyPassword", "ProxyPort", "ProxyServer", "ProxySSLType", "ProxyUser", "PseudoColumns", "Readonly", "Schema", "Server", "SSLServerCert", "SupportEnhancedSQL", "Tables", "Tenant", "Timeout", "User", "UserId", "Verbosity", "Views" },
                new[] { "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "CacheTolerance", "Logfile", "OAuthAccessToken", "OAuthClientId", "OAuthClientSecret", "OAuthVerifier", "Offline", "RTK" });

            // ewy keeps the edition exactly as passed, in its original case and possibly null. It
            // must be assigned before the lowercasing below, which reads ewy rather than the
            // parameter.
            ewy = edition;
            ewz = -RecordSize;
            // T receives the flag unchanged; this constructor never branches on it.
            T = flag;

            // Skipping selection on null avoids calling ToLower on a null reference, which would
            // throw NullReferenceException. R is then left as it was, and the same happens when a
            // non-null name matches nothing.
            if (edition != null)
            {
                // Lowercasing lets "ADO" or "CloudHub" match. Nothing is trimmed, so " ado" or
                // "ado.net" matches no entry.
                string editionName = ewy.ToLower();
                // These five names are case-sensitive keys once the input is lowercased. A new
                // edition needs an entry here and one at the same position in the array below.
                string[] editions = { "ado", "cloudhub", "apiserver", "datasync", "arcesb" };
                // Parallel to editions: position i of editions selects tables[i]. So "ado" gives
                // F, "cloudhub" O, "apiserver" B, "datasync" k and "arcesb" G. The loop bound
                // comes from editions, so this array must be at least as long.
                string[][] tables = { F, O, B, k, G };
                // A linear scan is enough for five entries. The first match ends the search, and
                // no match falls through with R unset.
                for (int index = 0; index < editions.Length; index++)
                {
                    // String Equals is an ordinal whole-string comparison here, so "cloud" does
                    // not match "cloudhub".
                    if (editions[index].Equals(editionName))
                    {
                        // R refers to the same array as the chosen field, not a copy. Later
                        // in-place edits through either reference are visible through the other.
                        R = tables[index];
                        // The edition names are distinct, so stopping at the first match loses
                        // nothing.
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Concatenates rows into one array so that cell j of row i lands at index i * RowWidth +
        /// j. For example, row 2, cell 5 lands at 29. That arithmetic holds only if every row has
        /// exactly RowWidth cells, which the row-stepping in MarkOptional relies on. An empty input
        /// gives an empty array.
        /// </summary>
        private static string[] Flatten(string[][] rows)
        {
            // Cells are collected in a new list, so the returned array is never one of the input
            // rows. Callers may therefore edit it without touching the static data.
            var cells = new List<string>();
            foreach (string[] row in rows)
            {
                // AddRange copies each string reference into the list. A null row would make it
                // throw ArgumentNullException.
                cells.AddRange(row);
            }
            // ToArray yields an array sized exactly to the cell count: rows times twelve.
            return cells.ToArray();
        }

        // Builds a table from the shown properties, the hidden properties and the internal ones.
        // Outside the ADO.NET edition, the per-user default paths are left empty.
        private static string[] Compose(string[] shown, string[] hidden)
        {
            // Row order in the result is fixed here: shown rows in list order, then hidden rows in
            // list order, then the internal rows. A name listed in both arrays would appear twice.
            var rows = new List<string[]>();
            foreach (string name in shown)
            {
                // Shown rows keep their description and visible cell as declared. Only a %APPDATA%
                // default is blanked.
                rows.Add(Describe(name, true));
            }
            foreach (string name in hidden)
            {
                // Hidden rows lose their description and are marked not visible. Their default,
                // required, type and password cells are kept.
                rows.Add(Describe(name, false));
            }
            // The internal rows are added by reference, but Flatten then copies their cells into a
            // new array. A later in-place edit such as MarkOptional therefore never reaches
            // InternalProperties.
            rows.AddRange(InternalProperties);
            // The flattened result places the first shown name at index 0 and each following row
            // 12 cells further on.
            return Flatten(rows.ToArray());
        }

        /// <summary>
        /// Linear search over DescribedProperties that returns an edited copy of the first row
        /// whose name matches. Each lookup scans from the start, so Compose costs names times rows
        /// comparisons per table.
        /// </summary>
        private static string[] Describe(string name, bool shown)
        {
            foreach (string[] row in DescribedProperties)
            {
                // The == operator on strings compares by ordinal value, so the match is
                // case-sensitive: "readonly" would not find "Readonly".
                if (row[0] != name)
                {
                    // Non-matching rows are passed over without being copied or changed.
                    continue;
                }
                // Array Clone makes a shallow copy, which is enough because strings are immutable.
                // Writing cells of the copy leaves the static row intact. Without the clone,
                // blanking a default here would also strip it from F in every later constructor
                // call, since F is flattened from the same rows.
                string[] copy = (string[])row.Clone();
                // An ordinal, case-sensitive prefix test. The defaults of CacheLocation, Location
                // and OAuthSettingsLocation start with %APPDATA%, so all three become empty. A
                // default written as "%appdata%" would be kept.
                if (copy[2].StartsWith("%APPDATA%", StringComparison.Ordinal))
                {
                    // Only the default cell is blanked; the row keeps its other cells, including
                    // the description that mentions the path.
                    copy[2] = "";
                }
                // This applies to names passed in Compose's hidden list, and the edits are made
                // only on the copy.
                if (!shown)
                {
                    // Cell 4 is the description; it is emptied so a hidden row carries no text.
                    copy[4] = "";
                    // Cell 8 is the visible cell. For example, OAuthClientSecret hidden in O ends
                    // with visible "false" but keeps password "true".
                    copy[8] = "false";
                }
                // The caller receives the edited copy, which is never shared with
                // DescribedProperties.
                return copy;
            }
            // Null comes back when no row has the name. Compose would add that null, and Flatten's
            // AddRange would then throw ArgumentNullException. So a misspelled name in a
            // constructor list makes the whole constructor fail.
            return null;
        }

        /// <summary>
        /// Sets the required cell to "false" in place for every row named name. A name with no row
        /// changes nothing and reports nothing.
        /// </summary>
        private static void MarkOptional(string[] table, string name)
        {
            // Steps row by row, 12 cells at a time; the condition admits only complete rows. For
            // example, a 24-cell table visits indexes 0 and 12, and a stray 25th cell would be
            // skipped.
            for (int index = 0; index + RowWidth <= table.Length; index += RowWidth)
            {
                // Only the first cell of each row is compared. This matters because Tenant's
                // display name at cell 1 is also "Tenant", and matching that cell would write to
                // the wrong place.
                if (table[index] == name)
                {
                    // Offset 5 is the required cell, which is stored as text like every other
                    // cell.
                    table[index + 5] = "false";
                }
            }
        }
    }
}
