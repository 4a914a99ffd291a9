using System;

namespace GoogleCalendarProvider {
    internal partial class ProviderSettingsCursor : System.Collections.IEnumerator
    {
        public ProviderSettingsCursor(string productName, bool started) {
            this.position = -12;
            this.isStarted = started;
            string[] i = new string[648] {
                /* caching */
                "AutoCache","Auto Cache","false","","Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .","false","Caching","bool","true","false","false","",
                "CacheConnection","Cache Connection","","","The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.","false","Caching","string","true","false","false","",
                "CacheLocation","Cache Location","%APPDATA%\\EvdeFen\\GoogleCalendar Data Provider","","Specifies the path to the cache when caching to a file.","false","Caching","string","true","false","false","",
                "CacheMetadata","Cache Metadata","false","","This property determines whether or not to cache the table metadata to a file store.","false","Caching","bool","true","false","false","",
                "CacheProvider","Cache Provider","","","The name of the provider to be used to cache data.","false","Caching","string","true","false","false","",
                "CacheTolerance","Cache Tolerance","600","","The tolerance for stale data in the cache specified in seconds when using AutoCache .","false","Caching","string","true","false","false","",
                /* connection */
                "ConnectionLifeTime","Connection Life Time","0","","The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.","false","","string","true","false","false","",
                /* firewall */
                "FirewallPassword","Firewall Password","","","A password used to authenticate to a proxy-based firewall.","false","Firewall","string","true","false","true","VARIANT PASSWORD ORDINAL=4",
                "FirewallPort","Firewall Port","","","The TCP port for a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=5",
                "FirewallServer","Firewall Server","","","The name or IP address of a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=2",
                "FirewallType","Firewall Type","NONE","NONE,TUNNEL,SOCKS4,SOCKS5","The protocol used by a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=1",
                "FirewallUser","Firewall User","","","The user name to use to authenticate with a proxy-based firewall.","false","Firewall","string","true","false","false","ORDINAL=3",
                /* oauth */
                "InitiateOAuth","Initiate OAuth","OFF","OFF,GETANDREFRESH,REFRESH","Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.","false","OAuth","string","true","false","false","CATORDINAL=1 DRAVERABASIC",
                /* schema */
                "Location","Location","%APPDATA%\\EvdeFen\\GoogleCalendar Data Provider\\Schema","","A path to the directory that contains the schema files defining tables, views, and stored procedures.","false","Schema","string","true","false","false","DEFAULT FOLDERSELECTOR",
                /* logging */
                "Logfile","Logfile","","","A path to the log file.","false","Logging","string","true","false","false","VARIANT FILESELECTOR",
                "MaxLogFileCount","Max Log File Count","","","A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.","false","Logging","string","true","false","false","",
                "MaxLogFileSize","Max Log File Size","100MB","","A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.","false","Logging","string","true","false","false","",
                /* misc */
                "MaxRows","Max Rows","-1","","Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.","false","","string","true","false","false","",
                /* oauth */
                "OAuthAccessToken","OAuth Access Token","","","The access token for connecting using OAuth.","true","OAuth","string","true","false","false","OAUTHREQ CATORDINAL=1",
                "OAuthClientId","OAuth Client Id","","","The client ID assigned when you register your application with an OAuth authorization server.","false","OAuth","string","true","false","false","OAUTHFIELD CATORDINAL=1 DRAVERABASIC",
                "OAuthClientSecret","OAuth Client Secret","","","The client secret assigned when you register your application with an OAuth authorization server.","false","OAuth","string","true","false","true","OAUTHFIELD CATORDINAL=1 DRAVERABASIC PASSWORD",
                "OAuthJWTCert","OAuth JWT Cert","","","The JWT Certificate store.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=1 MULTILINE",
                "OAuthJWTCertPassword","OAuth JWT Cert Password","","","The password for the OAuth JWT certificate.","false","JWTOAuth","string","true","false","true","PASSWORD CATORDINAL=3 ORDINAL=3",
                "OAuthJWTCertSubject","OAuth JWT Cert Subject","*","","The subject of the OAuth JWT certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=4",
                "OAuthJWTCertType","OAuth JWT Cert Type","","USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB","The type of key store containing the JWT Certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=2",
                "OAuthJWTIssuer","OAuth JWT Issuer","","","The issuer of the Java Web Token.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=5",
                "OAuthJWTSubject","OAuth JWT Subject","","","The user subject for which the application is requesting delegated access.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=6",
                "OAuthRefreshToken","OAuth Refresh Token","","","The OAuth refresh token for the corresponding OAuth access token.","false","OAuth","string","true","false","false","CATORDINAL=1",
                "OAuthSettingsLocation","OAuth Settings Location","%APPDATA%\\EvdeFen\\GoogleCalendar Data Provider\\OAuthSettings.txt","","The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.","false","OAuth","string","true","false","false","CATORDINAL=1 DRAVERABASIC",
                "OAuthVerifier","OAuth Verifier","","","The verifier code returned from the OAuth authorization URL.","false","OAuth","string","true","false","false","CATORDINAL=1",
                /* offline */
                "Offline","Offline","false","","Use offline mode to get the data from the cache instead of the live source.","false","Caching","bool","true","false","false","",
                /* other */
                "Other","Other","","","These hidden properties are used only in specific use cases.","false","","string","true","false","false","",
                "PoolIdleTimeout","Pool Idle Timeout","","","The allowed idle time for a connection before it is closed.","false","","string","true","false","false","",
                "PoolMaxSize","Pool Max Size","100","","The maximum connections in the pool.","false","","string","true","false","false","",
                "PoolMinSize","Pool Min Size","1","","The minimum number of connections in the pool.","false","","string","true","false","false","",
                "PoolWaitTime","Pool Wait Time","","","The max seconds to wait for an available connection.","false","","string","true","false","false","",
                /* proxies */
                "ProxyAuthScheme","Proxy Auth Scheme","BASIC","BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY","The authentication type to use to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","ORDINAL=3",
                "ProxyAutoDetect","Proxy Auto Detect","True","","This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.","false","Proxy","bool","true","false","false","VARIANT ORDINAL=1",
                "ProxyExceptions","Proxy Exceptions","","","A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .","false","Proxy","string","true","false","false","",
                "ProxyPassword","Proxy Password","","","A password to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","true","VARIANT PASSWORD ORDINAL=5",
                "ProxyPort","Proxy Port","80","","The TCP port the ProxyServer proxy is running on.","false","Proxy","string","true","false","false","VARIANT ORDINAL=6",
                "ProxyServer","Proxy Server","","","The hostname or IP address of a proxy to route HTTP traffic through.","false","Proxy","string","true","false","false","VARIANT ORDINAL=2",
                "ProxySSLType","Proxy SSL Type","AUTO","AUTO,ALWAYS,NEVER,TUNNEL","The SSL type to use when connecting to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=7",
                "ProxyUser","Proxy User","","","A user name to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=4",
                /* misc */
                "PseudoColumns","Pseudo Columns","","","This property indicates whether or not to include pseudo columns as columns to the table.","false","","string","true","false","false","",
                "Readonly","Readonly","false","","You can use this property to enforce read-only access to Google Calendar from the provider.","false","","bool","true","false","false","",
                "RTK","RTK","","","The runtime key used for licensing.","false","","string","true","false","false","VARIANT",
                "SSLServerCert","SSL Server Cert","","","The certificate to be accepted from the server when connecting using TLS/SSL.","false","","string","true","false","false","MULTILINE",
                "SupportEnhancedSQL","Support Enhanced SQL","true","","This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.","false","","bool","true","false","false","",
                /* schema */
                "Tables","Tables","","","This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.","false","Schema","string","true","false","false","VARIANT",
                "Timeout","Timeout","60","","The value in seconds until the timeout error is thrown, canceling the operation.","false","","string","true","false","false","VARIANT",
                "UseConnectionPooling","Use Connection Pooling","False","","This property enables connection pooling.","false","","bool","true","false","false","",
                /* logging */
                "Verbosity","Verbosity","1","","The verbosity level that determines the amount of detail included in the log file.","false","Logging","string","true","false","false","VARIANT",
                /* schema */
                "Views","Views","","","Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.","false","Schema","string","true","false","false","VARIANT",
            };
            this.Words = i;
            i = new string[1728]{
                /* misc */
                "MaxRows","Max Rows","-1","","Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.","false","","string","true","false","false","",
                "PseudoColumns","Pseudo Columns","","","This property indicates whether or not to include pseudo columns as columns to the table.","false","","string","true","false","false","",
                "SSLServerCert","SSL Server Cert","","","The certificate to be accepted from the server when connecting using TLS/SSL.","false","","string","true","false","false","MULTILINE",
                "SupportEnhancedSQL","Support Enhanced SQL","true","","This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.","false","","bool","true","false","false","",
                /* misc */
                "Timeout","Timeout","60","","The value in seconds until the timeout error is thrown, canceling the operation.","false","","string","true","false","false","VARIANT",
                /* caching */
                "AutoCache","Auto Cache","false","","","false","Caching","bool","false","false","false","",
                "CacheConnection","Cache Connection","","","","false","Caching","string","false","false","false","",
                "CacheLocation","Cache Location","","","","false","Caching","string","false","false","false","",
                "CacheMetadata","Cache Metadata","false","","","false","Caching","bool","false","false","false","",
                "CacheProvider","Cache Provider","","","","false","Caching","string","false","false","false","",
                "CacheTolerance","Cache Tolerance","600","","","false","Caching","string","false","false","false","",
                /* firewall */
                "FirewallPassword","Firewall Password","","","","false","Firewall","string","false","false","true","VARIANT PASSWORD ORDINAL=4",
                "FirewallPort","Firewall Port","","","","false","Firewall","string","false","false","false","VARIANT ORDINAL=5",
                "FirewallServer","Firewall Server","","","","false","Firewall","string","false","false","false","VARIANT ORDINAL=2",
                "FirewallType","Firewall Type","NONE","NONE,TUNNEL,SOCKS4,SOCKS5","","false","Firewall","string","false","false","false","VARIANT ORDINAL=1",
                "FirewallUser","Firewall User","","","","false","Firewall","string","false","false","false","ORDINAL=3",
                /* oauth */
                "InitiateOAuth","Initiate OAuth","OFF","OFF,GETANDREFRESH,REFRESH","","false","OAuth","string","false","false","false","CATORDINAL=1 DRAVERABASIC",
                /* schema */
                "Location","Location","","","","false","Schema","string","false","false","false","DEFAULT FOLDERSELECTOR",
                /* logging */
                "Logfile","Logfile","","","","false","Logging","string","false","false","false","VARIANT FILESELECTOR",
                "MaxLogFileCount","Max Log File Count","","","","false","Logging","string","false","false","false","",
                "MaxLogFileSize","Max Log File Size","100MB","","","false","Logging","string","false","false","false","",
                /* oauth */
                "OAuthAccessToken","OAuth Access Token","","","","true","OAuth","string","false","false","false","OAUTHREQ CATORDINAL=1",
                "OAuthClientId","OAuth Client Id","","","","false","OAuth","string","false","false","false","OAUTHFIELD CATORDINAL=1 DRAVERABASIC",
                "OAuthClientSecret","OAuth Client Secret","","","","false","OAuth","string","false","false","true","OAUTHFIELD CATORDINAL=1 DRAVERABASIC PASSWORD",
                "OAuthJWTCert","OAuth JWT Cert","","","","false","JWTOAuth","string","false","false","false","CATORDINAL=3 ORDINAL=1 MULTILINE",
                "OAuthJWTCertPassword","OAuth JWT Cert Password","","","","false","JWTOAuth","string","false","false","true","PASSWORD CATORDINAL=3 ORDINAL=3",
                "OAuthJWTCertSubject","OAuth JWT Cert Subject","*","","","false","JWTOAuth","string","false","false","false","CATORDINAL=3 ORDINAL=4",
                "OAuthJWTCertType","OAuth JWT Cert Type","","USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB","","false","JWTOAuth","string","false","false","false","CATORDINAL=3 ORDINAL=2",
                "OAuthJWTIssuer","OAuth JWT Issuer","","","","false","JWTOAuth","string","false","false","false","CATORDINAL=3 ORDINAL=5",
                "OAuthJWTSubject","OAuth JWT Subject","","","","false","JWTOAuth","string","false","false","false","CATORDINAL=3 ORDINAL=6",
                "OAuthRefreshToken","OAuth Refresh Token","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                "OAuthSettingsLocation","OAuth Settings Location","","","","false","OAuth","string","false","false","false","CATORDINAL=1 DRAVERABASIC",
                "OAuthVerifier","OAuth Verifier","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* offline */
                "Offline","Offline","false","","","false","Caching","bool","false","false","false","",
                /* other */
                "Other","Other","","","","false","","string","false","false","false","",
                "PoolIdleTimeout","Pool Idle Timeout","","","","false","","string","false","false","false","",
                "PoolMaxSize","Pool Max Size","100","","","false","","string","false","false","false","",
                "PoolMinSize","Pool Min Size","1","","","false","","string","false","false","false","",
                "PoolWaitTime","Pool Wait Time","","","","false","","string","false","false","false","",
                /* proxies */
                "ProxyAuthScheme","Proxy Auth Scheme","BASIC","BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY","","false","Proxy","string","false","false","false","ORDINAL=3",
                "ProxyAutoDetect","Proxy Auto Detect","True","","","false","Proxy","bool","false","false","false","VARIANT ORDINAL=1",
                "ProxyExceptions","Proxy Exceptions","","","","false","Proxy","string","false","false","false","",
                "ProxyPassword","Proxy Password","","","","false","Proxy","string","false","false","true","VARIANT PASSWORD ORDINAL=5",
                "ProxyPort","Proxy Port","80","","","false","Proxy","string","false","false","false","VARIANT ORDINAL=6",
                "ProxyServer","Proxy Server","","","","false","Proxy","string","false","false","false","VARIANT ORDINAL=2",
                "ProxySSLType","Proxy SSL Type","AUTO","AUTO,ALWAYS,NEVER,TUNNEL","","false","Proxy","string","false","false","false","VARIANT ORDINAL=7",
                "ProxyUser","Proxy User","","","","false","Proxy","string","false","false","false","VARIANT ORDINAL=4",
                /* misc */
                "Readonly","Readonly","false","","","false","","bool","false","false","false","",
                "RTK","RTK","","","","false","","string","false","false","false","VARIANT",
                /* schema */
                "Tables","Tables","","","","false","Schema","string","false","false","false","VARIANT",
                /* logging */
                "Verbosity","Verbosity","1","","","false","Logging","string","false","false","false","VARIANT",
                /* schema */
                "Views","Views","","","","false","Schema","string","false","false","false","VARIANT",
                /* connections */
                "AllowLoadLocalInfile","Allow Load Local Infile","","","","false","","string","false","false","false","",
                "AllowLocalInfile","Allow Local Infile","","","","false","","string","false","false","false","",
                "AllowReadOnlyColumnsInUpdate","Allow Read Only Columns In Update","false","","","false","","bool","false","false","false","",
                "BooleanAsBit","Boolean As Bit","True","","","false","","bool","false","false","false","",
                "BooleanColumnSize","Boolean Column Size","","","","false","","string","false","false","false","",
                /* caching */
                "CacheCommandTimeout","Cache Command Timeout","300","","","false","Caching","string","false","false","false","",
                "CacheOptions","Cache Options","","","","false","Caching","string","false","false","false","",
                "CacheSchema","Cache Schema","","","","false","Caching","string","false","false","false","",
                "CacheStatusConnection","Cache Status Connection","","","","false","Caching","string","false","false","false","",
                "CacheStatusProvider","Cache Status Provider","","","","false","Caching","string","false","false","false","",
                "CacheTransactionSize","Cache Transaction Size","","","","false","Caching","string","false","false","false","",
                /* oauth */
                "CallbackURL","Callback URL","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* connections */
                "Charset","Charset","","","","false","","string","false","false","false","",
                "CheckPromptMode","Check Prompt Mode","True","","","false","","bool","false","false","false","",
                /* connection */
                "Class","Class","","","","false","","string","false","false","false","",
                "ClientCulture","Client Culture","","","","false","","string","false","false","false","",
                "ConnectTimeout","Connect Timeout","","","","false","","string","false","false","false","",
                "ContentBidiFormatStr","Content Bidi Format Str","","","","false","","string","false","false","false","",
                "ConvertDatetimeToGMT","Convert Datetime To GMT","","","","false","","bool","false","false","false","",
                "Culture","Culture","","","","false","","string","false","false","false","",
                "Database","Database","","","","false","","string","false","false","false","",
                "DateStringFormat","Date String Format","","","","false","","string","false","false","false","",
                "DateTimeStringFormat","Date Time String Format","","","","false","","string","false","false","false","",
                "DefaultColumnSize","Default Column Size","","","","false","","string","false","false","false","",
                "DefaultDecimalPrecision","Default Decimal Precision","","","","false","","string","false","false","false","",
                "DefaultDecimalScale","Default Decimal Scale","","","","false","","string","false","false","false","",
                "DefaultTimestampScale","Default Timestamp Scale","","","","false","","string","false","false","false","",
                "DisableTelemetry","Disable Telemetry","","","","false","","string","false","false","false","",
                "Driver","Driver","","","","false","","string","false","false","false","",
                "EmptyDateValue","Empty Date Value","","","","false","","string","false","false","false","",
                "EnableLooseCriteriaEvaluation","Enable Loose Criteria Evaluation","false","","","false","","bool","false","false","false","",
                "EnableMultipeSyncs","Enable Multipe Syncs","false","","","false","","bool","false","false","false","",
                "EnablePowerBICriteriaModifier","Enable Power BI Criteria Modifier","false","","","false","","bool","false","false","false","",
                "EncAlgo","Enc Algo","","","","false","","string","false","false","false","",
                "EncIV","Enc IV","","","","false","","string","false","false","false","",
                "EncKey","Enc Key","","","","false","","string","false","false","false","",
                "EncKeyLen","Enc Key Len","","","","false","","string","false","false","false","",
                "ExcludeEmbeddedSchemas","Exclude Embedded Schemas","False","","","false","","string","false","false","false","",
                "ExecuteStoredProcForSchema","Execute Stored Proc For Schema","True","","","false","","string","false","false","false","",
                "HideConnectionStringInLog","Hide Connection String In Log","false","","","false","","bool","false","false","false","",
                "IgnoreTypeErrors","Ignore Type Errors","","","","false","","string","false","false","false","",
                "IgnoreTypes","Ignore Types","","","","false","","string","false","false","false","",
                "IncludeSynonyms","Include Synonyms","","","","false","","string","false","false","false","",
                "Jar","Jar","","","","false","","string","false","false","false","",
                "JdbcDriverClassName","Jdbc Driver Class Name","","","","false","","string","false","false","false","",
                "JdbcURL","Jdbc URL","","","","false","","string","false","false","false","",
                "LogPrefix","Log Prefix","","","","false","Logging","string","false","false","false","",
                "MaxKeyColumnSize","Max Key Column Size","","","","false","","string","false","false","false","",
                "MaxPrecision","Max Precision","","","","false","","string","false","false","false","",
                "MaxThreads","Max Threads","5","","","false","","string","false","false","false","",
                "MetadataBidiFormatStr","Metadata Bidi Format Str","","","","false","","string","false","false","false","",
                "MinimumDateTime","Minimum Date Time","","","","false","","bool","false","false","false","",
                /* oauth */
                "OAuthEncryptKey","OAuth Encrypt Key","","","","false","OAuth","string","false","true","false","SENSITIVE",
                "OAuthTokenLeaseTime","OAuth Token Lease Time","0","","","false","","int","false","false","false","MULTILINE",
                /* oda */
                "OdaDriverClass","Oda Driver Class","","","","false","","string","false","false","false","",
                "OdaJndiName","Oda Jndi Name","","","","false","","string","false","false","false","",
                "OdaPassword","Oda Password","","","","false","","string","false","false","false","",
                "OdaPropertyConfigId","Oda Property Config Id","","","","false","","string","false","false","false","",
                "OdaURL","Oda URL","","","","false","","string","false","false","false","",
                "OdaUser","Oda User","","","","false","","string","false","false","false","",
                /* other */
                "OEMKey","OEM Key","","","","false","","string","false","false","false","VARIANT",
                "Password","Password","","","","false","","string","false","false","false","",
                "PreferredDateFormats","Preferred Date Formats","","","","false","","string","false","false","false","",
                "PreloadDataLocation","Preload Data Location","","","","false","","string","false","false","false","",
                "Prompt","Prompt","","","","false","","string","false","false","false","",
                "PWD","PWD","","","","false","","string","false","false","false","",
                /* caching */
                "QueryCache","Query Cache","","","","false","Caching","string","false","false","false","",
                /* misc */
                "RemarksReporting","Remarks Reporting","","","","false","","string","false","false","false","",
                "ReplaceInvalidDatesWithNull","Replace Invalid Dates With Null","false","","","false","","bool","false","false","false","",
                "ReplaceInvalidTypesWithNull","Replace Invalid Types With Null","false","","","false","","bool","false","false","false","",
                /* caching */
                "ReplicateIgnoreDeletedErrors","Replicate Ignore Deleted Errors","false","","","false","Caching","bool","false","false","false","",
                "ReplicateInterval","Replicate Interval","","","","false","Caching","string","false","false","false","",
                "ReplicateStartDate","Replicate Start Date","","","","false","Caching","string","false","false","false","",
                /* schema */
                "ReturnCatalog","Return Catalog","","","","false","","bool","false","false","false","",
                "ReturnSchema","Return Schema","","","","false","","bool","false","false","false","",
                "ReturnViewsAsTables","Return Views As Tables","","","","false","","string","false","false","false","",
                "SchemaCacheDuration","Schema Cache Duration","3600","","","false","","string","false","false","false","",
                /* misc */
                "SelectMethod","Select Method","","","","false","","string","false","false","false","",
                "SetBigStringTryClob","Set Big String Try Clob","","","","false","","bool","false","false","false","",
                /* ssl */
                "SSLCert","SSL Cert","","","","false","","string","false","false","false","VARIANT MULTILINE",
                /* misc */
                "SupportAccessLinkedMode","Support Access Linked Mode","True","","","false","","bool","false","false","false","",
                /* schema */
                "SupportsCatalogsInTableDefinitions","Supports Catalogs In Table Definitions","False","","","false","","bool","false","false","false","",
                "SupportsSchemasInTableDefinitions","Supports Schemas In Table Definitions","False","","","false","","bool","false","false","false","",
                /* misc */
                "ThrowsKeyNotFound","Throws Key Not Found","","","","false","","bool","false","false","false","",
                "TimeStringFormat","Time String Format","","","","false","","string","false","false","false","",
                "TransactionAsBatch","Transaction As Batch","false","","","false","","bool","false","false","false","",
                /* connection */
                "UID","UID","","","","false","","string","false","false","false","",
                "URL","URL","","","","false","","string","false","false","false","",
                /* misc */
                "UseCacheInAccessLinkedMode","Use Cache In Access Linked Mode","","","","false","","string","false","false","false","",
                "User","User","","","","false","","string","false","false","false","",
                "Username","Username","","","","false","","string","false","false","false","",
                "ValidateStoredProcedureParameters","Validate Stored Procedure Parameters","False","","","false","","string","false","false","false","",
            };
            this.Prefixes = i;
            i = new string[1656]{
                /* caching */
                "AutoCache","Auto Cache","false","","Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .","false","Caching","bool","true","false","false","",
                "CacheLocation","Cache Location","","","Specifies the path to the cache when caching to a file.","false","Caching","string","true","false","false","",
                "CacheMetadata","Cache Metadata","false","","This property determines whether or not to cache the table metadata to a file store.","false","Caching","bool","true","false","false","",
                "CacheTolerance","Cache Tolerance","600","","The tolerance for stale data in the cache specified in seconds when using AutoCache .","false","Caching","string","true","false","false","",
                /* firewall */
                "FirewallPassword","Firewall Password","","","A password used to authenticate to a proxy-based firewall.","false","Firewall","string","true","false","true","VARIANT PASSWORD ORDINAL=4",
                "FirewallPort","Firewall Port","","","The TCP port for a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=5",
                "FirewallServer","Firewall Server","","","The name or IP address of a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=2",
                "FirewallType","Firewall Type","NONE","NONE,TUNNEL,SOCKS4,SOCKS5","The protocol used by a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=1",
                "FirewallUser","Firewall User","","","The user name to use to authenticate with a proxy-based firewall.","false","Firewall","string","true","false","false","ORDINAL=3",
                /* schema */
                "Location","Location","","","A path to the directory that contains the schema files defining tables, views, and stored procedures.","false","Schema","string","true","false","false","DEFAULT FOLDERSELECTOR",
                /* logging */
                "Logfile","Logfile","","","A path to the log file.","false","Logging","string","true","false","false","VARIANT FILESELECTOR",
                "MaxLogFileCount","Max Log File Count","","","A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.","false","Logging","string","true","false","false","",
                "MaxLogFileSize","Max Log File Size","100MB","","A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.","false","Logging","string","true","false","false","",
                /* misc */
                "MaxRows","Max Rows","-1","","Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.","false","","string","true","false","false","",
                /* oauth */
                "OAuthJWTCert","OAuth JWT Cert","","","The JWT Certificate store.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=1 MULTILINE",
                "OAuthJWTCertPassword","OAuth JWT Cert Password","","","The password for the OAuth JWT certificate.","false","JWTOAuth","string","true","false","true","PASSWORD CATORDINAL=3 ORDINAL=3",
                "OAuthJWTCertSubject","OAuth JWT Cert Subject","*","","The subject of the OAuth JWT certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=4",
                "OAuthJWTCertType","OAuth JWT Cert Type","","USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB","The type of key store containing the JWT Certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=2",
                "OAuthJWTIssuer","OAuth JWT Issuer","","","The issuer of the Java Web Token.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=5",
                "OAuthJWTSubject","OAuth JWT Subject","","","The user subject for which the application is requesting delegated access.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=6",
                /* offline */
                "Offline","Offline","false","","Use offline mode to get the data from the cache instead of the live source.","false","Caching","bool","true","false","false","",
                /* other */
                "Other","Other","","","These hidden properties are used only in specific use cases.","false","","string","true","false","false","",
                /* proxies */
                "ProxyAuthScheme","Proxy Auth Scheme","BASIC","BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY","The authentication type to use to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","ORDINAL=3",
                "ProxyAutoDetect","Proxy Auto Detect","True","","This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.","false","Proxy","bool","true","false","false","VARIANT ORDINAL=1",
                "ProxyExceptions","Proxy Exceptions","","","A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .","false","Proxy","string","true","false","false","",
                "ProxyPassword","Proxy Password","","","A password to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","true","VARIANT PASSWORD ORDINAL=5",
                "ProxyPort","Proxy Port","80","","The TCP port the ProxyServer proxy is running on.","false","Proxy","string","true","false","false","VARIANT ORDINAL=6",
                "ProxyServer","Proxy Server","","","The hostname or IP address of a proxy to route HTTP traffic through.","false","Proxy","string","true","false","false","VARIANT ORDINAL=2",
                "ProxySSLType","Proxy SSL Type","AUTO","AUTO,ALWAYS,NEVER,TUNNEL","The SSL type to use when connecting to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=7",
                "ProxyUser","Proxy User","","","A user name to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=4",
                /* misc */
                "PseudoColumns","Pseudo Columns","","","This property indicates whether or not to include pseudo columns as columns to the table.","false","","string","true","false","false","",
                "Readonly","Readonly","false","","You can use this property to enforce read-only access to Google Calendar from the provider.","false","","bool","true","false","false","",
                "RTK","RTK","","","The runtime key used for licensing.","false","","string","true","false","false","VARIANT",
                "SSLServerCert","SSL Server Cert","","","The certificate to be accepted from the server when connecting using TLS/SSL.","false","","string","true","false","false","MULTILINE",
                "SupportEnhancedSQL","Support Enhanced SQL","true","","This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.","false","","bool","true","false","false","",
                /* schema */
                "Tables","Tables","","","This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.","false","Schema","string","true","false","false","VARIANT",
                /* misc */
                "Timeout","Timeout","60","","The value in seconds until the timeout error is thrown, canceling the operation.","false","","string","true","false","false","VARIANT",
                /* logging */
                "Verbosity","Verbosity","1","","The verbosity level that determines the amount of detail included in the log file.","false","Logging","string","true","false","false","VARIANT",
                /* schema */
                "Views","Views","","","Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.","false","Schema","string","true","false","false","VARIANT",
                /* oauth */
                "InitiateOAuth","Initiate OAuth","OFF","OFF,GETANDREFRESH,REFRESH","","false","OAuth","string","false","false","false","CATORDINAL=1 DRAVERABASIC",
                "OAuthAccessToken","OAuth Access Token","","","","true","OAuth","string","false","false","false","OAUTHREQ CATORDINAL=1",
                "OAuthClientId","OAuth Client Id","","","","false","OAuth","string","false","false","false","OAUTHFIELD CATORDINAL=1 DRAVERABASIC",
                "OAuthClientSecret","OAuth Client Secret","","","","false","OAuth","string","false","false","true","OAUTHFIELD CATORDINAL=1 DRAVERABASIC PASSWORD",
                "OAuthRefreshToken","OAuth Refresh Token","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                "OAuthSettingsLocation","OAuth Settings Location","","","","false","OAuth","string","false","false","false","CATORDINAL=1 DRAVERABASIC",
                "OAuthVerifier","OAuth Verifier","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* connections */
                "AllowLoadLocalInfile","Allow Load Local Infile","","","","false","","string","false","false","false","",
                "AllowLocalInfile","Allow Local Infile","","","","false","","string","false","false","false","",
                "AllowReadOnlyColumnsInUpdate","Allow Read Only Columns In Update","false","","","false","","bool","false","false","false","",
                "BooleanAsBit","Boolean As Bit","True","","","false","","bool","false","false","false","",
                "BooleanColumnSize","Boolean Column Size","","","","false","","string","false","false","false","",
                /* caching */
                "CacheCommandTimeout","Cache Command Timeout","300","","","false","Caching","string","false","false","false","",
                "CacheOptions","Cache Options","","","","false","Caching","string","false","false","false","",
                "CacheSchema","Cache Schema","","","","false","Caching","string","false","false","false","",
                "CacheStatusConnection","Cache Status Connection","","","","false","Caching","string","false","false","false","",
                "CacheStatusProvider","Cache Status Provider","","","","false","Caching","string","false","false","false","",
                "CacheTransactionSize","Cache Transaction Size","","","","false","Caching","string","false","false","false","",
                /* oauth */
                "CallbackURL","Callback URL","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* connections */
                "Charset","Charset","","","","false","","string","false","false","false","",
                "CheckPromptMode","Check Prompt Mode","True","","","false","","bool","false","false","false","",
                /* connection */
                "Class","Class","","","","false","","string","false","false","false","",
                "ClientCulture","Client Culture","","","","false","","string","false","false","false","",
                "ConnectTimeout","Connect Timeout","","","","false","","string","false","false","false","",
                "ContentBidiFormatStr","Content Bidi Format Str","","","","false","","string","false","false","false","",
                "ConvertDatetimeToGMT","Convert Datetime To GMT","","","","false","","bool","false","false","false","",
                "Culture","Culture","","","","false","","string","false","false","false","",
                "Database","Database","","","","false","","string","false","false","false","",
                "DateStringFormat","Date String Format","","","","false","","string","false","false","false","",
                "DateTimeStringFormat","Date Time String Format","","","","false","","string","false","false","false","",
                "DefaultColumnSize","Default Column Size","","","","false","","string","false","false","false","",
                "DefaultDecimalPrecision","Default Decimal Precision","","","","false","","string","false","false","false","",
                "DefaultDecimalScale","Default Decimal Scale","","","","false","","string","false","false","false","",
                "DefaultTimestampScale","Default Timestamp Scale","","","","false","","string","false","false","false","",
                "DisableTelemetry","Disable Telemetry","","","","false","","string","false","false","false","",
                "Driver","Driver","","","","false","","string","false","false","false","",
                "EmptyDateValue","Empty Date Value","","","","false","","string","false","false","false","",
                "EnableLooseCriteriaEvaluation","Enable Loose Criteria Evaluation","false","","","false","","bool","false","false","false","",
                "EnableMultipeSyncs","Enable Multipe Syncs","false","","","false","","bool","false","false","false","",
                "EnablePowerBICriteriaModifier","Enable Power BI Criteria Modifier","false","","","false","","bool","false","false","false","",
                "EncAlgo","Enc Algo","","","","false","","string","false","false","false","",
                "EncIV","Enc IV","","","","false","","string","false","false","false","",
                "EncKey","Enc Key","","","","false","","string","false","false","false","",
                "EncKeyLen","Enc Key Len","","","","false","","string","false","false","false","",
                "ExcludeEmbeddedSchemas","Exclude Embedded Schemas","False","","","false","","string","false","false","false","",
                "ExecuteStoredProcForSchema","Execute Stored Proc For Schema","True","","","false","","string","false","false","false","",
                "HideConnectionStringInLog","Hide Connection String In Log","false","","","false","","bool","false","false","false","",
                "IgnoreTypeErrors","Ignore Type Errors","","","","false","","string","false","false","false","",
                "IgnoreTypes","Ignore Types","","","","false","","string","false","false","false","",
                "IncludeSynonyms","Include Synonyms","","","","false","","string","false","false","false","",
                "Jar","Jar","","","","false","","string","false","false","false","",
                "JdbcDriverClassName","Jdbc Driver Class Name","","","","false","","string","false","false","false","",
                "JdbcURL","Jdbc URL","","","","false","","string","false","false","false","",
                "LogPrefix","Log Prefix","","","","false","Logging","string","false","false","false","",
                "MaxKeyColumnSize","Max Key Column Size","","","","false","","string","false","false","false","",
                "MaxPrecision","Max Precision","","","","false","","string","false","false","false","",
                "MaxThreads","Max Threads","5","","","false","","string","false","false","false","",
                "MetadataBidiFormatStr","Metadata Bidi Format Str","","","","false","","string","false","false","false","",
                "MinimumDateTime","Minimum Date Time","","","","false","","bool","false","false","false","",
                /* oauth */
                "OAuthEncryptKey","OAuth Encrypt Key","","","","false","OAuth","string","false","true","false","SENSITIVE",
                "OAuthTokenLeaseTime","OAuth Token Lease Time","0","","","false","","int","false","false","false","MULTILINE",
                /* oda */
                "OdaDriverClass","Oda Driver Class","","","","false","","string","false","false","false","",
                "OdaJndiName","Oda Jndi Name","","","","false","","string","false","false","false","",
                "OdaPassword","Oda Password","","","","false","","string","false","false","false","",
                "OdaPropertyConfigId","Oda Property Config Id","","","","false","","string","false","false","false","",
                "OdaURL","Oda URL","","","","false","","string","false","false","false","",
                "OdaUser","Oda User","","","","false","","string","false","false","false","",
                /* other */
                "OEMKey","OEM Key","","","","false","","string","false","false","false","VARIANT",
                "Password","Password","","","","false","","string","false","false","false","",
                "PreferredDateFormats","Preferred Date Formats","","","","false","","string","false","false","false","",
                "PreloadDataLocation","Preload Data Location","","","","false","","string","false","false","false","",
                "Prompt","Prompt","","","","false","","string","false","false","false","",
                "PWD","PWD","","","","false","","string","false","false","false","",
                /* caching */
                "QueryCache","Query Cache","","","","false","Caching","string","false","false","false","",
                /* misc */
                "RemarksReporting","Remarks Reporting","","","","false","","string","false","false","false","",
                "ReplaceInvalidDatesWithNull","Replace Invalid Dates With Null","false","","","false","","bool","false","false","false","",
                "ReplaceInvalidTypesWithNull","Replace Invalid Types With Null","false","","","false","","bool","false","false","false","",
                /* caching */
                "ReplicateIgnoreDeletedErrors","Replicate Ignore Deleted Errors","false","","","false","Caching","bool","false","false","false","",
                "ReplicateInterval","Replicate Interval","","","","false","Caching","string","false","false","false","",
                "ReplicateStartDate","Replicate Start Date","","","","false","Caching","string","false","false","false","",
                /* schema */
                "ReturnCatalog","Return Catalog","","","","false","","bool","false","false","false","",
                "ReturnSchema","Return Schema","","","","false","","bool","false","false","false","",
                "ReturnViewsAsTables","Return Views As Tables","","","","false","","string","false","false","false","",
                "SchemaCacheDuration","Schema Cache Duration","3600","","","false","","string","false","false","false","",
                /* misc */
                "SelectMethod","Select Method","","","","false","","string","false","false","false","",
                "SetBigStringTryClob","Set Big String Try Clob","","","","false","","bool","false","false","false","",
                /* ssl */
                "SSLCert","SSL Cert","","","","false","","string","false","false","false","VARIANT MULTILINE",
                /* misc */
                "SupportAccessLinkedMode","Support Access Linked Mode","True","","","false","","bool","false","false","false","",
                /* schema */
                "SupportsCatalogsInTableDefinitions","Supports Catalogs In Table Definitions","False","","","false","","bool","false","false","false","",
                "SupportsSchemasInTableDefinitions","Supports Schemas In Table Definitions","False","","","false","","bool","false","false","false","",
                /* misc */
                "ThrowsKeyNotFound","Throws Key Not Found","","","","false","","bool","false","false","false","",
                "TimeStringFormat","Time String Format","","","","false","","string","false","false","false","",
                "TransactionAsBatch","Transaction As Batch","false","","","false","","bool","false","false","false","",
                /* connection */
                "UID","UID","","","","false","","string","false","false","false","",
                "URL","URL","","","","false","","string","false","false","false","",
                /* misc */
                "UseCacheInAccessLinkedMode","Use Cache In Access Linked Mode","","","","false","","string","false","false","false","",
                "User","User","","","","false","","string","false","false","false","",
                "Username","Username","","","","false","","string","false","false","false","",
                "ValidateStoredProcedureParameters","Validate Stored Procedure Parameters","False","","","false","","string","false","false","false","",
            };
            this.Suffixes = i;
            i = new string[1728]{
                /* firewall */
                "FirewallPassword","Firewall Password","","","A password used to authenticate to a proxy-based firewall.","false","Firewall","string","true","false","true","VARIANT PASSWORD ORDINAL=4",
                "FirewallPort","Firewall Port","","","The TCP port for a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=5",
                "FirewallServer","Firewall Server","","","The name or IP address of a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=2",
                "FirewallType","Firewall Type","NONE","NONE,TUNNEL,SOCKS4,SOCKS5","The protocol used by a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=1",
                "FirewallUser","Firewall User","","","The user name to use to authenticate with a proxy-based firewall.","false","Firewall","string","true","false","false","ORDINAL=3",
                /* schema */
                "Location","Location","","","A path to the directory that contains the schema files defining tables, views, and stored procedures.","false","Schema","string","true","false","false","DEFAULT FOLDERSELECTOR",
                /* misc */
                "MaxRows","Max Rows","-1","","Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.","false","","string","true","false","false","",
                /* oauth */
                "OAuthJWTCert","OAuth JWT Cert","","","The JWT Certificate store.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=1 MULTILINE",
                "OAuthJWTCertPassword","OAuth JWT Cert Password","","","The password for the OAuth JWT certificate.","false","JWTOAuth","string","true","false","true","PASSWORD CATORDINAL=3 ORDINAL=3",
                "OAuthJWTCertSubject","OAuth JWT Cert Subject","*","","The subject of the OAuth JWT certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=4",
                "OAuthJWTCertType","OAuth JWT Cert Type","","USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB","The type of key store containing the JWT Certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=2",
                "OAuthJWTIssuer","OAuth JWT Issuer","","","The issuer of the Java Web Token.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=5",
                "OAuthJWTSubject","OAuth JWT Subject","","","The user subject for which the application is requesting delegated access.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=6",
                /* other */
                "Other","Other","","","These hidden properties are used only in specific use cases.","false","","string","true","false","false","",
                /* proxies */
                "ProxyAuthScheme","Proxy Auth Scheme","BASIC","BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY","The authentication type to use to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","ORDINAL=3",
                "ProxyAutoDetect","Proxy Auto Detect","True","","This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.","false","Proxy","bool","true","false","false","VARIANT ORDINAL=1",
                "ProxyExceptions","Proxy Exceptions","","","A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .","false","Proxy","string","true","false","false","",
                "ProxyPassword","Proxy Password","","","A password to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","true","VARIANT PASSWORD ORDINAL=5",
                "ProxyPort","Proxy Port","80","","The TCP port the ProxyServer proxy is running on.","false","Proxy","string","true","false","false","VARIANT ORDINAL=6",
                "ProxyServer","Proxy Server","","","The hostname or IP address of a proxy to route HTTP traffic through.","false","Proxy","string","true","false","false","VARIANT ORDINAL=2",
                "ProxySSLType","Proxy SSL Type","AUTO","AUTO,ALWAYS,NEVER,TUNNEL","The SSL type to use when connecting to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=7",
                "ProxyUser","Proxy User","","","A user name to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=4",
                /* misc */
                "PseudoColumns","Pseudo Columns","","","This property indicates whether or not to include pseudo columns as columns to the table.","false","","string","true","false","false","",
                "SSLServerCert","SSL Server Cert","","","The certificate to be accepted from the server when connecting using TLS/SSL.","false","","string","true","false","false","MULTILINE",
                "SupportEnhancedSQL","Support Enhanced SQL","true","","This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.","false","","bool","true","false","false","",
                /* schema */
                "Tables","Tables","","","This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.","false","Schema","string","true","false","false","VARIANT",
                /* misc */
                "Timeout","Timeout","60","","The value in seconds until the timeout error is thrown, canceling the operation.","false","","string","true","false","false","VARIANT",
                /* schema */
                "Views","Views","","","Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.","false","Schema","string","true","false","false","VARIANT",
                /* caching */
                "AutoCache","Auto Cache","false","","","false","Caching","bool","false","false","false","",
                "CacheConnection","Cache Connection","","","","false","Caching","string","false","false","false","",
                "CacheLocation","Cache Location","","","","false","Caching","string","false","false","false","",
                "CacheMetadata","Cache Metadata","false","","","false","Caching","bool","false","false","false","",
                "CacheProvider","Cache Provider","","","","false","Caching","string","false","false","false","",
                "CacheTolerance","Cache Tolerance","600","","","false","Caching","string","false","false","false","",
                /* oauth */
                "InitiateOAuth","Initiate OAuth","OFF","OFF,GETANDREFRESH,REFRESH","","false","OAuth","string","false","false","false","CATORDINAL=1 DRAVERABASIC",
                /* logging */
                "Logfile","Logfile","","","","false","Logging","string","false","false","false","VARIANT FILESELECTOR",
                "MaxLogFileCount","Max Log File Count","","","","false","Logging","string","false","false","false","",
                "MaxLogFileSize","Max Log File Size","100MB","","","false","Logging","string","false","false","false","",
                /* oauth */
                "OAuthAccessToken","OAuth Access Token","","","","true","OAuth","string","false","false","false","OAUTHREQ CATORDINAL=1",
                "OAuthClientId","OAuth Client Id","","","","false","OAuth","string","false","false","false","OAUTHFIELD CATORDINAL=1 DRAVERABASIC",
                "OAuthClientSecret","OAuth Client Secret","","","","false","OAuth","string","false","false","true","OAUTHFIELD CATORDINAL=1 DRAVERABASIC PASSWORD",
                "OAuthRefreshToken","OAuth Refresh Token","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                "OAuthSettingsLocation","OAuth Settings Location","","","","false","OAuth","string","false","false","false","CATORDINAL=1 DRAVERABASIC",
                "OAuthVerifier","OAuth Verifier","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* offline */
                "Offline","Offline","false","","","false","Caching","bool","false","false","false","",
                /* other */
                "PoolIdleTimeout","Pool Idle Timeout","","","","false","","string","false","false","false","",
                "PoolMaxSize","Pool Max Size","100","","","false","","string","false","false","false","",
                "PoolMinSize","Pool Min Size","1","","","false","","string","false","false","false","",
                "PoolWaitTime","Pool Wait Time","","","","false","","string","false","false","false","",
                /* misc */
                "Readonly","Readonly","false","","","false","","bool","false","false","false","",
                "RTK","RTK","","","","false","","string","false","false","false","VARIANT",
                /* logging */
                "Verbosity","Verbosity","1","","","false","Logging","string","false","false","false","VARIANT",
                /* connections */
                "AllowLoadLocalInfile","Allow Load Local Infile","","","","false","","string","false","false","false","",
                "AllowLocalInfile","Allow Local Infile","","","","false","","string","false","false","false","",
                "AllowReadOnlyColumnsInUpdate","Allow Read Only Columns In Update","false","","","false","","bool","false","false","false","",
                "BooleanAsBit","Boolean As Bit","True","","","false","","bool","false","false","false","",
                "BooleanColumnSize","Boolean Column Size","","","","false","","string","false","false","false","",
                /* caching */
                "CacheCommandTimeout","Cache Command Timeout","300","","","false","Caching","string","false","false","false","",
                "CacheOptions","Cache Options","","","","false","Caching","string","false","false","false","",
                "CacheSchema","Cache Schema","","","","false","Caching","string","false","false","false","",
                "CacheStatusConnection","Cache Status Connection","","","","false","Caching","string","false","false","false","",
                "CacheStatusProvider","Cache Status Provider","","","","false","Caching","string","false","false","false","",
                "CacheTransactionSize","Cache Transaction Size","","","","false","Caching","string","false","false","false","",
                /* oauth */
                "CallbackURL","Callback URL","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* connections */
                "Charset","Charset","","","","false","","string","false","false","false","",
                "CheckPromptMode","Check Prompt Mode","True","","","false","","bool","false","false","false","",
                /* connection */
                "Class","Class","","","","false","","string","false","false","false","",
                "ClientCulture","Client Culture","","","","false","","string","false","false","false","",
                "ConnectTimeout","Connect Timeout","","","","false","","string","false","false","false","",
                "ContentBidiFormatStr","Content Bidi Format Str","","","","false","","string","false","false","false","",
                "ConvertDatetimeToGMT","Convert Datetime To GMT","","","","false","","bool","false","false","false","",
                "Culture","Culture","","","","false","","string","false","false","false","",
                "Database","Database","","","","false","","string","false","false","false","",
                "DateStringFormat","Date String Format","","","","false","","string","false","false","false","",
                "DateTimeStringFormat","Date Time String Format","","","","false","","string","false","false","false","",
                "DefaultColumnSize","Default Column Size","","","","false","","string","false","false","false","",
                "DefaultDecimalPrecision","Default Decimal Precision","","","","false","","string","false","false","false","",
                "DefaultDecimalScale","Default Decimal Scale","","","","false","","string","false","false","false","",
                "DefaultTimestampScale","Default Timestamp Scale","","","","false","","string","false","false","false","",
                "DisableTelemetry","Disable Telemetry","","","","false","","string","false","false","false","",
                "Driver","Driver","","","","false","","string","false","false","false","",
                "EmptyDateValue","Empty Date Value","","","","false","","string","false","false","false","",
                "EnableLooseCriteriaEvaluation","Enable Loose Criteria Evaluation","false","","","false","","bool","false","false","false","",
                "EnableMultipeSyncs","Enable Multipe Syncs","false","","","false","","bool","false","false","false","",
                "EnablePowerBICriteriaModifier","Enable Power BI Criteria Modifier","false","","","false","","bool","false","false","false","",
                "EncAlgo","Enc Algo","","","","false","","string","false","false","false","",
                "EncIV","Enc IV","","","","false","","string","false","false","false","",
                "EncKey","Enc Key","","","","false","","string","false","false","false","",
                "EncKeyLen","Enc Key Len","","","","false","","string","false","false","false","",
                "ExcludeEmbeddedSchemas","Exclude Embedded Schemas","False","","","false","","string","false","false","false","",
                "ExecuteStoredProcForSchema","Execute Stored Proc For Schema","True","","","false","","string","false","false","false","",
                "HideConnectionStringInLog","Hide Connection String In Log","false","","","false","","bool","false","false","false","",
                "IgnoreTypeErrors","Ignore Type Errors","","","","false","","string","false","false","false","",
                "IgnoreTypes","Ignore Types","","","","false","","string","false","false","false","",
                "IncludeSynonyms","Include Synonyms","","","","false","","string","false","false","false","",
                "Jar","Jar","","","","false","","string","false","false","false","",
                "JdbcDriverClassName","Jdbc Driver Class Name","","","","false","","string","false","false","false","",
                "JdbcURL","Jdbc URL","","","","false","","string","false","false","false","",
                "LogPrefix","Log Prefix","","","","false","Logging","string","false","false","false","",
                "MaxKeyColumnSize","Max Key Column Size","","","","false","","string","false","false","false","",
                "MaxPrecision","Max Precision","","","","false","","string","false","false","false","",
                "MaxThreads","Max Threads","5","","","false","","string","false","false","false","",
                "MetadataBidiFormatStr","Metadata Bidi Format Str","","","","false","","string","false","false","false","",
                "MinimumDateTime","Minimum Date Time","","","","false","","bool","false","false","false","",
                /* oauth */
                "OAuthEncryptKey","OAuth Encrypt Key","","","","false","OAuth","string","false","true","false","SENSITIVE",
                "OAuthTokenLeaseTime","OAuth Token Lease Time","0","","","false","","int","false","false","false","MULTILINE",
                /* oda */
                "OdaDriverClass","Oda Driver Class","","","","false","","string","false","false","false","",
                "OdaJndiName","Oda Jndi Name","","","","false","","string","false","false","false","",
                "OdaPassword","Oda Password","","","","false","","string","false","false","false","",
                "OdaPropertyConfigId","Oda Property Config Id","","","","false","","string","false","false","false","",
                "OdaURL","Oda URL","","","","false","","string","false","false","false","",
                "OdaUser","Oda User","","","","false","","string","false","false","false","",
                /* other */
                "OEMKey","OEM Key","","","","false","","string","false","false","false","VARIANT",
                "Password","Password","","","","false","","string","false","false","false","",
                "PreferredDateFormats","Preferred Date Formats","","","","false","","string","false","false","false","",
                "PreloadDataLocation","Preload Data Location","","","","false","","string","false","false","false","",
                "Prompt","Prompt","","","","false","","string","false","false","false","",
                "PWD","PWD","","","","false","","string","false","false","false","",
                /* caching */
                "QueryCache","Query Cache","","","","false","Caching","string","false","false","false","",
                /* misc */
                "RemarksReporting","Remarks Reporting","","","","false","","string","false","false","false","",
                "ReplaceInvalidDatesWithNull","Replace Invalid Dates With Null","false","","","false","","bool","false","false","false","",
                "ReplaceInvalidTypesWithNull","Replace Invalid Types With Null","false","","","false","","bool","false","false","false","",
                /* caching */
                "ReplicateIgnoreDeletedErrors","Replicate Ignore Deleted Errors","false","","","false","Caching","bool","false","false","false","",
                "ReplicateInterval","Replicate Interval","","","","false","Caching","string","false","false","false","",
                "ReplicateStartDate","Replicate Start Date","","","","false","Caching","string","false","false","false","",
                /* schema */
                "ReturnCatalog","Return Catalog","","","","false","","bool","false","false","false","",
                "ReturnSchema","Return Schema","","","","false","","bool","false","false","false","",
                "ReturnViewsAsTables","Return Views As Tables","","","","false","","string","false","false","false","",
                "SchemaCacheDuration","Schema Cache Duration","3600","","","false","","string","false","false","false","",
                /* misc */
                "SelectMethod","Select Method","","","","false","","string","false","false","false","",
                "SetBigStringTryClob","Set Big String Try Clob","","","","false","","bool","false","false","false","",
                /* ssl */
                "SSLCert","SSL Cert","","","","false","","string","false","false","false","VARIANT MULTILINE",
                /* misc */
                "SupportAccessLinkedMode","Support Access Linked Mode","True","","","false","","bool","false","false","false","",
                /* schema */
                "SupportsCatalogsInTableDefinitions","Supports Catalogs In Table Definitions","False","","","false","","bool","false","false","false","",
                "SupportsSchemasInTableDefinitions","Supports Schemas In Table Definitions","False","","","false","","bool","false","false","false","",
                /* misc */
                "ThrowsKeyNotFound","Throws Key Not Found","","","","false","","bool","false","false","false","",
                "TimeStringFormat","Time String Format","","","","false","","string","false","false","false","",
                "TransactionAsBatch","Transaction As Batch","false","","","false","","bool","false","false","false","",
                /* connection */
                "UID","UID","","","","false","","string","false","false","false","",
                "URL","URL","","","","false","","string","false","false","false","",
                /* misc */
                "UseCacheInAccessLinkedMode","Use Cache In Access Linked Mode","","","","false","","string","false","false","false","",
                "User","User","","","","false","","string","false","false","false","",
                "Username","Username","","","","false","","string","false","false","false","",
                "ValidateStoredProcedureParameters","Validate Stored Procedure Parameters","False","","","false","","string","false","false","false","",
            };
            this.Separators = i;
            i = new string[1656]{
                /* firewall */
                "FirewallPassword","Firewall Password","","","A password used to authenticate to a proxy-based firewall.","false","Firewall","string","true","false","true","VARIANT PASSWORD ORDINAL=4",
                "FirewallPort","Firewall Port","","","The TCP port for a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=5",
                "FirewallServer","Firewall Server","","","The name or IP address of a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=2",
                "FirewallType","Firewall Type","NONE","NONE,TUNNEL,SOCKS4,SOCKS5","The protocol used by a proxy-based firewall.","false","Firewall","string","true","false","false","VARIANT ORDINAL=1",
                "FirewallUser","Firewall User","","","The user name to use to authenticate with a proxy-based firewall.","false","Firewall","string","true","false","false","ORDINAL=3",
                /* schema */
                "Location","Location","","","A path to the directory that contains the schema files defining tables, views, and stored procedures.","false","Schema","string","true","false","false","DEFAULT FOLDERSELECTOR",
                /* logging */
                "MaxLogFileCount","Max Log File Count","","","A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.","false","Logging","string","true","false","false","",
                "MaxLogFileSize","Max Log File Size","100MB","","A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.","false","Logging","string","true","false","false","",
                /* misc */
                "MaxRows","Max Rows","-1","","Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.","false","","string","true","false","false","",
                /* oauth */
                "OAuthJWTCert","OAuth JWT Cert","","","The JWT Certificate store.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=1 MULTILINE",
                "OAuthJWTCertPassword","OAuth JWT Cert Password","","","The password for the OAuth JWT certificate.","false","JWTOAuth","string","true","false","true","PASSWORD CATORDINAL=3 ORDINAL=3",
                "OAuthJWTCertSubject","OAuth JWT Cert Subject","*","","The subject of the OAuth JWT certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=4",
                "OAuthJWTCertType","OAuth JWT Cert Type","","USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB","The type of key store containing the JWT Certificate.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=2",
                "OAuthJWTIssuer","OAuth JWT Issuer","","","The issuer of the Java Web Token.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=5",
                "OAuthJWTSubject","OAuth JWT Subject","","","The user subject for which the application is requesting delegated access.","false","JWTOAuth","string","true","false","false","CATORDINAL=3 ORDINAL=6",
                /* other */
                "Other","Other","","","These hidden properties are used only in specific use cases.","false","","string","true","false","false","",
                /* proxies */
                "ProxyAuthScheme","Proxy Auth Scheme","BASIC","BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY","The authentication type to use to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","ORDINAL=3",
                "ProxyAutoDetect","Proxy Auto Detect","True","","This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.","false","Proxy","bool","true","false","false","VARIANT ORDINAL=1",
                "ProxyExceptions","Proxy Exceptions","","","A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .","false","Proxy","string","true","false","false","",
                "ProxyPassword","Proxy Password","","","A password to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","true","VARIANT PASSWORD ORDINAL=5",
                "ProxyPort","Proxy Port","80","","The TCP port the ProxyServer proxy is running on.","false","Proxy","string","true","false","false","VARIANT ORDINAL=6",
                "ProxyServer","Proxy Server","","","The hostname or IP address of a proxy to route HTTP traffic through.","false","Proxy","string","true","false","false","VARIANT ORDINAL=2",
                "ProxySSLType","Proxy SSL Type","AUTO","AUTO,ALWAYS,NEVER,TUNNEL","The SSL type to use when connecting to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=7",
                "ProxyUser","Proxy User","","","A user name to be used to authenticate to the ProxyServer proxy.","false","Proxy","string","true","false","false","VARIANT ORDINAL=4",
                /* misc */
                "PseudoColumns","Pseudo Columns","","","This property indicates whether or not to include pseudo columns as columns to the table.","false","","string","true","false","false","",
                "Readonly","Readonly","false","","You can use this property to enforce read-only access to Google Calendar from the provider.","false","","bool","true","false","false","",
                "SSLServerCert","SSL Server Cert","","","The certificate to be accepted from the server when connecting using TLS/SSL.","false","","string","true","false","false","MULTILINE",
                "SupportEnhancedSQL","Support Enhanced SQL","true","","This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.","false","","bool","true","false","false","",
                /* schema */
                "Tables","Tables","","","This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.","false","Schema","string","true","false","false","VARIANT",
                /* misc */
                "Timeout","Timeout","60","","The value in seconds until the timeout error is thrown, canceling the operation.","false","","string","true","false","false","VARIANT",
                /* logging */
                "Verbosity","Verbosity","1","","The verbosity level that determines the amount of detail included in the log file.","false","Logging","string","true","false","false","VARIANT",
                /* schema */
                "Views","Views","","","Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.","false","Schema","string","true","false","false","VARIANT",
                /* caching */
                "AutoCache","Auto Cache","false","","","false","Caching","bool","false","false","false","",
                "CacheConnection","Cache Connection","","","","false","Caching","string","false","false","false","",
                "CacheLocation","Cache Location","","","","false","Caching","string","false","false","false","",
                "CacheMetadata","Cache Metadata","false","","","false","Caching","bool","false","false","false","",
                "CacheProvider","Cache Provider","","","","false","Caching","string","false","false","false","",
                "CacheTolerance","Cache Tolerance","600","","","false","Caching","string","false","false","false","",
                /* logging */
                "Logfile","Logfile","","","","false","Logging","string","false","false","false","VARIANT FILESELECTOR",
                /* oauth */
                "OAuthAccessToken","OAuth Access Token","","","","true","OAuth","string","false","false","false","OAUTHREQ CATORDINAL=1",
                "OAuthClientId","OAuth Client Id","","","","false","OAuth","string","false","false","false","OAUTHFIELD CATORDINAL=1 DRAVERABASIC",
                "OAuthClientSecret","OAuth Client Secret","","","","false","OAuth","string","false","false","true","OAUTHFIELD CATORDINAL=1 DRAVERABASIC PASSWORD",
                "OAuthRefreshToken","OAuth Refresh Token","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                "OAuthVerifier","OAuth Verifier","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* offline */
                "Offline","Offline","false","","","false","Caching","bool","false","false","false","",
                /* misc */
                "RTK","RTK","","","","false","","string","false","false","false","VARIANT",
                /* connections */
                "AllowLoadLocalInfile","Allow Load Local Infile","","","","false","","string","false","false","false","",
                "AllowLocalInfile","Allow Local Infile","","","","false","","string","false","false","false","",
                "AllowReadOnlyColumnsInUpdate","Allow Read Only Columns In Update","false","","","false","","bool","false","false","false","",
                "BooleanAsBit","Boolean As Bit","True","","","false","","bool","false","false","false","",
                "BooleanColumnSize","Boolean Column Size","","","","false","","string","false","false","false","",
                /* caching */
                "CacheCommandTimeout","Cache Command Timeout","300","","","false","Caching","string","false","false","false","",
                "CacheOptions","Cache Options","","","","false","Caching","string","false","false","false","",
                "CacheSchema","Cache Schema","","","","false","Caching","string","false","false","false","",
                "CacheStatusConnection","Cache Status Connection","","","","false","Caching","string","false","false","false","",
                "CacheStatusProvider","Cache Status Provider","","","","false","Caching","string","false","false","false","",
                "CacheTransactionSize","Cache Transaction Size","","","","false","Caching","string","false","false","false","",
                /* oauth */
                "CallbackURL","Callback URL","","","","false","OAuth","string","false","false","false","CATORDINAL=1",
                /* connections */
                "Charset","Charset","","","","false","","string","false","false","false","",
                "CheckPromptMode","Check Prompt Mode","True","","","false","","bool","false","false","false","",
                /* connection */
                "Class","Class","","","","false","","string","false","false","false","",
                "ClientCulture","Client Culture","","","","false","","string","false","false","false","",
                "ConnectTimeout","Connect Timeout","","","","false","","string","false","false","false","",
                "ContentBidiFormatStr","Content Bidi Format Str","","","","false","","string","false","false","false","",
                "ConvertDatetimeToGMT","Convert Datetime To GMT","","","","false","","bool","false","false","false","",
                "Culture","Culture","","","","false","","string","false","false","false","",
                "Database","Database","","","","false","","string","false","false","false","",
                "DateStringFormat","Date String Format","","","","false","","string","false","false","false","",
                "DateTimeStringFormat","Date Time String Format","","","","false","","string","false","false","false","",
                "DefaultColumnSize","Default Column Size","","","","false","","string","false","false","false","",
                "DefaultDecimalPrecision","Default Decimal Precision","","","","false","","string","false","false","false","",
                "DefaultDecimalScale","Default Decimal Scale","","","","false","","string","false","false","false","",
                "DefaultTimestampScale","Default Timestamp Scale","","","","false","","string","false","false","false","",
                "DisableTelemetry","Disable Telemetry","","","","false","","string","false","false","false","",
                "Driver","Driver","","","","false","","string","false","false","false","",
                "EmptyDateValue","Empty Date Value","","","","false","","string","false","false","false","",
                "EnableLooseCriteriaEvaluation","Enable Loose Criteria Evaluation","false","","","false","","bool","false","false","false","",
                "EnableMultipeSyncs","Enable Multipe Syncs","false","","","false","","bool","false","false","false","",
                "EnablePowerBICriteriaModifier","Enable Power BI Criteria Modifier","false","","","false","","bool","false","false","false","",
                "EncAlgo","Enc Algo","","","","false","","string","false","false","false","",
                "EncIV","Enc IV","","","","false","","string","false","false","false","",
                "EncKey","Enc Key","","","","false","","string","false","false","false","",
                "EncKeyLen","Enc Key Len","","","","false","","string","false","false","false","",
                "ExcludeEmbeddedSchemas","Exclude Embedded Schemas","False","","","false","","string","false","false","false","",
                "ExecuteStoredProcForSchema","Execute Stored Proc For Schema","True","","","false","","string","false","false","false","",
                "HideConnectionStringInLog","Hide Connection String In Log","false","","","false","","bool","false","false","false","",
                "IgnoreTypeErrors","Ignore Type Errors","","","","false","","string","false","false","false","",
                "IgnoreTypes","Ignore Types","","","","false","","string","false","false","false","",
                "IncludeSynonyms","Include Synonyms","","","","false","","string","false","false","false","",
                "Jar","Jar","","","","false","","string","false","false","false","",
                "JdbcDriverClassName","Jdbc Driver Class Name","","","","false","","string","false","false","false","",
                "JdbcURL","Jdbc URL","","","","false","","string","false","false","false","",
                "LogPrefix","Log Prefix","","","","false","Logging","string","false","false","false","",
                "MaxKeyColumnSize","Max Key Column Size","","","","false","","string","false","false","false","",
                "MaxPrecision","Max Precision","","","","false","","string","false","false","false","",
                "MaxThreads","Max Threads","5","","","false","","string","false","false","false","",
                "MetadataBidiFormatStr","Metadata Bidi Format Str","","","","false","","string","false","false","false","",
                "MinimumDateTime","Minimum Date Time","","","","false","","bool","false","false","false","",
                /* oauth */
                "OAuthEncryptKey","OAuth Encrypt Key","","","","false","OAuth","string","false","true","false","SENSITIVE",
                "OAuthTokenLeaseTime","OAuth Token Lease Time","0","","","false","","int","false","false","false","MULTILINE",
                /* oda */
                "OdaDriverClass","Oda Driver Class","","","","false","","string","false","false","false","",
                "OdaJndiName","Oda Jndi Name","","","","false","","string","false","false","false","",
                "OdaPassword","Oda Password","","","","false","","string","false","false","false","",
                "OdaPropertyConfigId","Oda Property Config Id","","","","false","","string","false","false","false","",
                "OdaURL","Oda URL","","","","false","","string","false","false","false","",
                "OdaUser","Oda User","","","","false","","string","false","false","false","",
                /* other */
                "OEMKey","OEM Key","","","","false","","string","false","false","false","VARIANT",
                "Password","Password","","","","false","","string","false","false","false","",
                "PreferredDateFormats","Preferred Date Formats","","","","false","","string","false","false","false","",
                "PreloadDataLocation","Preload Data Location","","","","false","","string","false","false","false","",
                "Prompt","Prompt","","","","false","","string","false","false","false","",
                "PWD","PWD","","","","false","","string","false","false","false","",
                /* caching */
                "QueryCache","Query Cache","","","","false","Caching","string","false","false","false","",
                /* misc */
                "RemarksReporting","Remarks Reporting","","","","false","","string","false","false","false","",
                "ReplaceInvalidDatesWithNull","Replace Invalid Dates With Null","false","","","false","","bool","false","false","false","",
                "ReplaceInvalidTypesWithNull","Replace Invalid Types With Null","false","","","false","","bool","false","false","false","",
                /* caching */
                "ReplicateIgnoreDeletedErrors","Replicate Ignore Deleted Errors","false","","","false","Caching","bool","false","false","false","",
                "ReplicateInterval","Replicate Interval","","","","false","Caching","string","false","false","false","",
                "ReplicateStartDate","Replicate Start Date","","","","false","Caching","string","false","false","false","",
                /* schema */
                "ReturnCatalog","Return Catalog","","","","false","","bool","false","false","false","",
                "ReturnSchema","Return Schema","","","","false","","bool","false","false","false","",
                "ReturnViewsAsTables","Return Views As Tables","","","","false","","string","false","false","false","",
                "SchemaCacheDuration","Schema Cache Duration","3600","","","false","","string","false","false","false","",
                /* misc */
                "SelectMethod","Select Method","","","","false","","string","false","false","false","",
                "SetBigStringTryClob","Set Big String Try Clob","","","","false","","bool","false","false","false","",
                /* ssl */
                "SSLCert","SSL Cert","","","","false","","string","false","false","false","VARIANT MULTILINE",
                /* misc */
                "SupportAccessLinkedMode","Support Access Linked Mode","True","","","false","","bool","false","false","false","",
                /* schema */
                "SupportsCatalogsInTableDefinitions","Supports Catalogs In Table Definitions","False","","","false","","bool","false","false","false","",
                "SupportsSchemasInTableDefinitions","Supports Schemas In Table Definitions","False","","","false","","bool","false","false","false","",
                /* misc */
                "ThrowsKeyNotFound","Throws Key Not Found","","","","false","","bool","false","false","false","",
                "TimeStringFormat","Time String Format","","","","false","","string","false","false","false","",
                "TransactionAsBatch","Transaction As Batch","false","","","false","","bool","false","false","false","",
                /* connection */
                "UID","UID","","","","false","","string","false","false","false","",
                "URL","URL","","","","false","","string","false","false","false","",
                /* misc */
                "UseCacheInAccessLinkedMode","Use Cache In Access Linked Mode","","","","false","","string","false","false","false","",
                "User","User","","","","false","","string","false","false","false","",
                "Username","Username","","","","false","","string","false","false","false","",
                "ValidateStoredProcedureParameters","Validate Stored Procedure Parameters","False","","","false","","string","false","false","false","",
            };
            this.Tokens = i;
            this.currentItem = productName;
            if (productName != null) {
                string productKey = this.currentItem.ToLower();
                string[] productNames = new string[5] {
                    /* product name (lowercase) */
                    "ado","cloudhub","apiserver","datasync",
                    "arcesb"
                };
                string[][] propertyLists = new string[5][]{
                    /* property lists */
                    this.Words, this.Prefixes, this.Suffixes,
                    this.Separators, this.Tokens
                };
                for (int index = 0; index < productNames.Length; index++) {
                    if (productNames[index].Equals(productKey)) {
                        this.items = propertyLists[index];
                        break;
                    }
                }
            }
        }
    }
}
