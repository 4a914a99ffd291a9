using System;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;

using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// Abstract: subclasses supply CreateProviderInfo. After Close the property dictionary has been
	/// replaced by an empty one, so a caller that wants to open the same object again must set its
	/// properties again first.
	/// </summary>
	internal abstract class SharePointConnection2 : ConnectionBase, IDataConnection, IConnectionInfo
	{
		public int commandTimeout = -1;
		/// <summary>
		/// Holds every connection property. SetConnectionValue stores most keys lowercased with
		/// whitespace removed, and GetRawConnectionProperty looks names up lowercased. Values are
		/// objects, but GetConnectionProperty returns only string values, so a non-string entry
		/// reads as null there and is also skipped by BuildConnectionString.
		/// </summary>
		protected internal StringDictionary<string, object> connectionProperties = new StringDictionary<string, object>();
		/// <summary>
		/// Carries the format string given to the constructor, the two cultures that OpenCore sets,
		/// and the types that CreateDataAccessWithOptions and InitializeDialect read for custom
		/// data access and dialect creation.
		/// </summary>
		protected internal FormatSettings propertyBag = new FormatSettings();
		private string instanceName = UniqueIdGenerator.NewId();
		/// <summary>
		/// Assigned from the process-wide counter in the constructor; it prefixes every WriteLog
		/// line and is returned for the virtual property name "_userconnection".
		/// </summary>
		private string instanceId = null;
		/// <summary>
		/// Set only as the last step of OpenCore and cleared by ResetState. While it is true,
		/// SetConnectionProperty ignores names that do not start with "_", and GetCatalogName and
		/// GetSchemaName stop supplying their built-in defaults.
		/// </summary>
		private bool isOpen = false;
		private ILogSink logSink = null;
		private LogWriter logWriter = null;
		private RowFilter rowFilter = null;
		private ProfileStore profileStore = null;
		/// <summary>
		/// Both modes keep these defaults unless LoadValueModes finds emptyvaluemode or
		/// nullvaluemode properties during open.
		/// </summary>
		internal NullHandlingMode emptyValueMode = NullHandlingMode.EmptyDefault;
		internal NullHandlingMode nullValueMode = NullHandlingMode.NullDefault;

		private bool readOnly = false;
		private BaseResultSet activeReader = null;

		public static object lockObject = new object();
		/// <summary>
		/// Static, so it is shared by every connection in the process; IsBulkKeywordEnabled fills
		/// it once under bulkKeywordsLock and it is never rebuilt afterwards.
		/// </summary>
		private static StringDictionary<string, bool> bulkKeywords;
		private static object bulkKeywordsLock = new object();
		/// <summary>
		/// Filled lazily by EnsureCacheKeyPropertyNames with the names that IsCacheKeyProperty
		/// excludes when no CacheKeyProperties option is configured.
		/// </summary>
		private static string[] defaultCacheKeyProperties;
		/// <summary>
		/// Incremented atomically by NextInstanceId, so concurrent constructors still receive
		/// distinct ids.
		/// </summary>
		private static long instanceCounter = 0L;
		protected internal CacheDriver cacheDriver;
		/// <summary>
		/// Lazily loaded snapshot of frequently read properties. SetConnectionValue and
		/// LoadDynamicProperties call Reset on it, and the next LoadFromConnection rereads every
		/// field.
		/// </summary>
		protected internal ConnectionSettings settings;

		/// <summary>
		/// Created lazily by GetDataAccess, EnsureDataAccess or ConnectTransport. When creation
		/// fails it stays null, so the next of those calls tries again.
		/// </summary>
		private IDataAccess dataAccess;
		/// <summary>
		/// The decorated chain built once by GetMetadataAccess; it is kept until ResetState, so
		/// property changes made after it was built do not change its layers.
		/// </summary>
		private IDataAccess metadataAccess;

		private EvdeFen.Sql.Dialect dialect;
		private EvdeFen.Sql.ILogger logger;

		private MetadataStore metadataStore;
		private ConnectionInfo connectionInfo;
		private CacheAccess cacheAccess;
		private IJsonTransformListener queryEvaluator;
		private DbOption dbOption;

		private ProviderCapabilities providerCapabilities;
		private FunctionRegistry functionRegistry;
		/// <summary>
		/// Built lazily: the primary set uses the culture from GetCurrentCulture and the secondary
		/// set the configured culture. ResetState drops both so that the next open rebuilds them
		/// with the cultures chosen then.
		/// </summary>
		private EvaluationOptions secondaryCache;
		private EvaluationOptions primaryCache;
		private BatchManager batchManager;
		private ProviderExtensions extensions;
		/// <summary>
		/// Cached result of GetApiCallColumns; it stays null until the extension-column script
		/// returns at least one row.
		/// </summary>
		private ColumnResolver apiCallColumns;

		/// <summary>
		/// Removes every whitespace run from property keys, so a key given as "Max Log File Count"
		/// is stored as "maxlogfilecount".
		/// </summary>
		private System.Text.RegularExpressions.Regex whitespacePattern = new System.Text.RegularExpressions.Regex("\\s+");
		private string applicationName;
		private string clientLabel;

		public abstract ExecutionTypes CreateProviderInfo();
		public SharePointConnection2() : this(null)
		{
		}

		public SharePointConnection2(string format)
		{
			// Extensions are created before anything else because GetDbOption dereferences the
			// extensions object, and InitializeDialect reads DbOptions through it.
			// InitializeExtensions assigns the empty holder first, so its own option lookups fall
			// through to ConfigAccess.v.
			InitializeExtensions();
			InitializeDialect();

			// The counter is static, so ids increase across all connections in the process: the
			// third connection created gets "3".
			instanceId = NextInstanceId();
			cacheDriver = new CacheDriver(this);
			functionRegistry = new FunctionRegistry((ConnectionBase)this);
			propertyBag.SetFormat(format);
			settings = new ConnectionSettings();
			// Built here and rebuilt on demand by GetDbOptionBuilder after ResetState sets it back
			// to null.
			dbOption = ConfigAccess.v.Build();
		}

		/// <summary>
		/// Resolves the catalog name from the property named by the CatalogProperty option, or from
		/// the "catalog" property when that option is empty, and then applies the defaults and
		/// uppercasing below.
		/// </summary>
		public string GetCatalogName()
		{
			string catalog;
			// GetDbOptionString returns an empty string when the option is missing or not text,
			// which selects the plain "catalog" property.
			string catalogProperty = this.GetDbOptionString(EvdeFen.Sql.DbOptions.CatalogProperty);
			if (StringHelper.IsNullOrEmpty(catalogProperty))
			{
				catalog = GetConnectionProperty("catalog");
			}
			else
			{
				catalog = GetConnectionProperty(catalogProperty);
			}
			// Before open, a missing catalog falls back to the DefaultCatalog option or else
			// "EvdeFen". After open, a missing catalog becomes "".
			if (!isOpen && catalog == null)
			{
				string defaultCatalog = this.GetDbOptionString(EvdeFen.Sql.DbOptions.DefaultCatalog);
				if (!StringHelper.IsNullOrEmpty(defaultCatalog))
				{
					catalog = defaultCatalog;
				}
				else
				{
					catalog = "EvdeFen";
				}
			}
			// Both null and empty end up as the empty string here, so this method never returns
			// null and the uppercasing below is always safe to call.
			if (StringHelper.IsNullOrEmpty(catalog))
			{
				catalog = "";
			}
			// Uppercasing comes last, so defaults are uppercased too: with
			// UpperCaseIdentifiers=true and catalog "Sales", the result is "SALES".
			if (IsUpperCaseIdentifiers())
			{
				catalog = catalog.ToUpper();
			}
			return catalog;
		}

		/// <summary>
		/// Resolves the schema name: when multiple schemas are allowed, GetAllowedSchema supplies
		/// it from the schema or profile property; otherwise it comes from the property named by
		/// the SchemaProperty option, or from "schema".
		/// </summary>
		public string GetSchemaName()
		{
			string schema = GetAllowedSchema();
			if (schema == null || schema.Length <= 0)
			{
				// The SchemaProperty option is read from ConfigAccess.v directly rather than
				// through GetDbOption, so a provider options extension has no influence on this
				// lookup, unlike the catalog lookup.
				string schemaProperty = ConfigAccess.v.GetConfigAsString(EvdeFen.Sql.DbOptions.SchemaProperty);
				if (StringHelper.IsNullOrEmpty(schemaProperty))
				{
					schema = GetConnectionProperty("schema");
				}
				else
				{
					schema = GetConnectionProperty(schemaProperty);
				}
			}
			// Before open, an unset schema becomes the fixed default schema name. Unlike
			// GetCatalogName there is no empty-string normalization, so after open an unset schema
			// returns null and an empty property returns "".
			if (!isOpen && schema == null)
			{
				schema = "SharePoint";
			}
			// The null check is needed because, after open, schema may still be null at this
			// point.
			if (IsUpperCaseIdentifiers() && schema != null)
			{
				schema = schema.ToUpper();
			}
			return schema;
		}

		public bool IsOpen()
		{
			return isOpen;
		}

		/// <summary>
		/// Closes the current reader, ignoring any exception from its Close, and clears the
		/// reference even when closing failed, so a broken reader is never closed twice.
		/// </summary>
		protected internal void CloseActiveReader()
		{
			if (activeReader != null)
			{
				try
				{
					activeReader.Close();
				}
				catch (Exception)
				{
				}
				activeReader = null;
			}
		}

		/// <summary>
		/// Opens the connection through OpenCore and logs the outcome with the connection string
		/// either hidden, masked or in full. On failure the messages are written at level 0 and the
		/// exception is rethrown as a CompileException.
		/// </summary>
		public virtual void Open()
		{
			CamlStringBuilder message = new CamlStringBuilder();
			// The edition text is the format value passed to the constructor; it is added to the
			// log lines only when it is non-empty.
			string edition = propertyBag.GetFormat();
			bool hideConnectionString = false;
			bool maskSensitive = false;

			try
			{
				OpenCore();
			}
			catch (Exception ex)
			{
				// These flags are read after OpenCore has run because LoadStoredSettings and
				// LoadRuntimeSettings may have added or changed the properties that control
				// masking.
				hideConnectionString = this.GetBoolProperty("HideConnectionStringInLog", false);
				maskSensitive = this.GetBoolProperty("MaskSensitiveConnectionProperties", true);

				message.vQ("Failed to open SharePoint connection. Version: [19.0.7285.0].");
				if (!StringHelper.IsNullOrEmpty(edition))
				{
					message.vQ(" Edition: [" + edition + "].");
				}
				WriteLog(message.ToString(), 0);
				WriteLog("Connection String: " + (hideConnectionString ? "***connection string masked***" : this.BuildConnectionString(false, maskSensitive)), 0);

				// An existing CompileException is rethrown unchanged, so its own category is kept;
				// any other exception is wrapped with the "ConnectionException" category and keeps
				// the original as the inner exception.
				if (ex is CompileException)
				{
					throw;
				}

				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
			hideConnectionString = this.GetBoolProperty("HideConnectionStringInLog", false);
			maskSensitive = this.GetBoolProperty("MaskSensitiveConnectionProperties", true);

			message.vQ(LogMessages.Format("Opened {0} connection. Version: {1}.", "SharePoint", "19.0.7285.0"));

			if (!StringHelper.IsNullOrEmpty(edition)) message.vQ(" ").vQ(LogMessages.Format("Edition: [{0}].", edition));

			WriteLog(message.ToString(), 1);
			WriteLog(LogMessages.Format("Connection String: {0}", (hideConnectionString ? "***connection string masked***" : this.BuildConnectionString(false, maskSensitive))), 1);

			// The optional connection test runs after isOpen is already true, so if TestConnection
			// throws, the connection is still reported as open and needs Close.
			if (this.GetBoolProperty("ConnectOnOpen", false))
			{
				TestConnection();
			}
		}

		/// <summary>
		/// Closes any active reader first, then disconnects and resets state only when the
		/// connection is open. The closing message is logged in every case, including when the
		/// connection was never opened.
		/// </summary>
		public virtual void Close()
		{
			CloseActiveReader();

			try
			{
				if (isOpen)
				{
					// DisconnectTransport logs and swallows its own failures, so ResetState still
					// runs and the catch below mainly reports failures from ResetState.
					DisconnectTransport();
					ResetState();
				}
			}
			catch (Exception ex)
			{
				WriteLog("Failed to close SharePoint connection. " + StringHelper.GetMessage(ex), 1);
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}

			WriteLog(LogMessages.Format("Closed {0} connection.", "SharePoint"), 1);

			// The logger is dropped only after the closing message has been written through it. A
			// NamedLogger receives its G call before the reference is cleared, and
			// InitializeLogger creates a new logger on the next open.
			if (logger != null)
			{
				if (logger is NamedLogger)
				{
					((NamedLogger)logger).G();
				}
				logger = null;
			}
		}

		/// <summary>
		/// Tests through GetTestableDataAccess, so user-defined views take part in the test. The
		/// innermost cause is logged at level 1 before a CompileException is rethrown or a new one
		/// wraps the failure.
		/// </summary>
		public void TestConnection()
		{
			IDataAccess access = GetTestableDataAccess();
			try
			{
				access.TestConnection();
			}
			catch (Exception ex)
			{
				WriteException(ex, 1);
				if (ex is CompileException)
				{
					throw;
				}
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// With the SupportsMultipleCatalogs option, the catalogs come from the metadata access
		/// chain. Otherwise the result is a single entry built from GetCatalogName, or an empty
		/// array when ReturnCatalog is false.
		/// </summary>
		public CatalogInfo[] ListCatalogs()
		{
			if (GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false))
			{
				return GetMetadataAccess().GetCatalogs();
			}
			else
			{
				// LoadFromConnection rereads properties only after a change has reset the
				// settings; otherwise it keeps the values already loaded.
				settings.LoadFromConnection(this);
				if (!settings.ReturnCatalog)
				{
					return new EvdeFen.Sql.CatalogInfo[0];
				}
				return new CatalogInfo[] { new CatalogInfo(GetCatalogName(), null) };
			}
		}

		/// <summary>
		/// An empty catalog argument is replaced by the connection's catalog name before anything
		/// else, so both branches below see a concrete catalog whenever one is configured.
		/// </summary>
		public EvdeFen.Sql.SchemaInfo[] ListSchemas(string catalog)
		{
			string catalogName = catalog;
			if (StringHelper.IsNullOrEmpty(catalogName) && !StringHelper.IsNullOrEmpty(GetCatalogName()))
			{
				catalogName = GetCatalogName();
			}

			if (GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false))
			{
				return GetMetadataAccess().GetSchemas(catalogName);
			}
			else
			{
				settings.LoadFromConnection(this);
				bool allowMultipleSchemas = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.AllowMultipleSchemas, false);
				// In single-schema mode the schema is the fixed default name unless
				// AllowMultipleSchemas is set, in which case GetSchemaName resolves it from the
				// properties.
				string schemaName = allowMultipleSchemas ? GetSchemaName() : "SharePoint";
				// ReturnCatalog and ReturnSchema blank the corresponding part: with
				// ReturnSchema=false and catalog "Main", the single entry is SchemaInfo("Main",
				// null, null).
				return new EvdeFen.Sql.SchemaInfo[] { new EvdeFen.Sql.SchemaInfo(settings.ReturnCatalog ? catalogName : null, settings.ReturnSchema ? schemaName : null, null) };
			}
		}

		public virtual EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table)
		{
			ListingOptions options = new ListingOptions();
			options.y = false;
			options.I = true;
			options.x = false;

			return ListTableInfos(catalog, schema, table, options);
		}

		/// <summary>
		/// Uses the same fixed flags as GetTables but lists views through ListViewInfos.
		/// </summary>
		public virtual EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema, string view)
		{
			ListingOptions options = new ListingOptions();
			options.y = false;
			options.I = true;
			options.x = false;

			return ListViewInfos(catalog, schema, view, options);
		}

		/// <summary>
		/// Fixed flags: e false makes ListColumnInfos fetch columns in a single call rather than
		/// table by table, X true leaves out the 1001 restriction, and v true leaves out the 1002
		/// restriction.
		/// </summary>
		public virtual EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			ColumnQueryOptions options = new ColumnQueryOptions();
			options.e = false;
			options.X = true;
			options.v = true;

			return ListColumnInfos(catalog, schema, table, options);
		}

		/// <summary>
		/// Fixed flags: s false makes ListIndexInfos ask the access layer once instead of once per
		/// listed table, M false is passed on as the X flag of the key-column lookup, and f false
		/// skips the final G call.
		/// </summary>
		public virtual EvdeFen.Sql.IndexInfo[] ListIndexesAll(string catalog, string schema, string table)
		{
			IndexOptions options = new IndexOptions();
			options.s = false;
			options.M = false;
			options.f = false;

			return ListIndexInfos(catalog, schema, table, options);
		}

		/// <summary>
		/// Fixed flags: e false queries procedures once with the given filters, X true leaves out
		/// the 1001 restriction, and v false skips sorting.
		/// </summary>
		public virtual EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			ProcedureOptions options = new ProcedureOptions();
			options.e = false;
			options.X = true;
			options.v = false;

			return ListProcedureInfos(catalog, schema, procedure, options);
		}

		/// <summary>
		/// Differs from GetProcedureParameters only in w: with w true no Direction restriction is
		/// added, so every parameter returned by the access layer is kept.
		/// </summary>
		public virtual EvdeFen.Sql.SpParameterInfo[] ListProcedureParams(string catalog, string schema, string procedure)
		{
			ProcedureParameterOptions options = new ProcedureParameterOptions();
			options.Y = false;
			options.h = true;
			options.w = true;
			return ListProcedureParameterInfos(catalog, schema, procedure, options);
		}

		/// <summary>
		/// With w false, ListProcedureParameterInfos adds a Direction restriction built from "!6"
		/// whenever that restriction counts as a pattern.
		/// </summary>
		public virtual EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			ProcedureParameterOptions options = new ProcedureParameterOptions();
			options.Y = false;
			options.h = true;
			options.w = false;
			return ListProcedureParameterInfos(catalog, schema, procedure, options);
		}

		/// <summary>
		/// Convenience form of ListTablesSorted with includeHidden false, so the 1001 restriction
		/// is applied.
		/// </summary>
		public TableInfoList ListTables(string catalog, string schema, string table)
		{
			return ListTablesSorted(catalog, schema, table, false);
		}

		public TableInfoList ListTablesSorted(string catalog, string schema, string table, bool includeHidden)
		{
			ListingOptions options = new ListingOptions();
			options.y = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
			options.I = includeHidden;
			// SortTables is read from ConfigAccess.v directly, so a provider options extension
			// does not affect it, unlike ExpandCatalogSchemas on the line above.
			options.x = ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);

			try
			{
				return new TableInfoList(ListTableInfos(catalog, schema, table, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		public TableInfoList ListViews(string catalog, string schema, string view)
		{
			return ListViewsSorted(catalog, schema, view, false);
		}

		/// <summary>
		/// Mirrors ListTablesSorted for views, using the same ExpandCatalogSchemas and SortTables
		/// sources.
		/// </summary>
		public TableInfoList ListViewsSorted(string catalog, string schema, string view, bool includeHidden)
		{
			ListingOptions options = new ListingOptions();
			options.y = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
			options.I = includeHidden;
			options.x = ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);

			try
			{
				return new TableInfoList(ListViewInfos(catalog, schema, view, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Convenience form of ListProceduresSorted with includeHidden false.
		/// </summary>
		public StoredProcedureList ListProcedures(string catalog, string schema, string procedure)
		{
			return ListProceduresSorted(catalog, schema, procedure, false);
		}

		/// <summary>
		/// Y true means that, when the procedure name is not passed down as a filter,
		/// ListProcedureParameterInfos first lists the procedures and then queries each one's
		/// parameters. h false is handed to that procedure listing as its X flag, and w true keeps
		/// every parameter direction.
		/// </summary>
		public StoredProcedureParameterList ListProcedureParameters(string catalog, string schema, string procedure)
		{
			ProcedureParameterOptions options = new ProcedureParameterOptions();
			options.Y = true;
			options.h = false;
			options.w = true;
			try
			{
				return new StoredProcedureParameterList(this.ListProcedureParameterInfos(catalog, schema, procedure, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Same as ListProcedureParameters except that w is false, so the Direction restriction
		/// from "!6" may be applied.
		/// </summary>
		public StoredProcedureParameterList ListProcedureParametersRaw(string catalog, string schema, string procedure)
		{
			ProcedureParameterOptions options = new ProcedureParameterOptions();
			options.Y = true;
			options.h = false;
			options.w = false;
			try
			{
				return new StoredProcedureParameterList(this.ListProcedureParameterInfos(catalog, schema, procedure, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Passes true for includeHidden, which ListColumnsWithOption maps to the v flag only, so
		/// the 1001 restriction still applies while the 1002 restriction does not.
		/// </summary>
		public ColumnResolver ListColumns(string catalog, string schema, string table)
		{
			return this.ListColumnsWithOption(catalog, schema, table, true);
		}

		/// <summary>
		/// e true lets ListColumnInfos expand a missing table filter into one column query per
		/// listed table and view. includeHidden becomes the v flag, and X false adds the 1001
		/// restriction.
		/// </summary>
		public ColumnResolver ListColumnsWithOption(string catalog, string schema, string table, bool includeHidden)
		{
			table = table != null ? ColumnInfoFactory.W(table) : table;

			ColumnQueryOptions options = new ColumnQueryOptions();
			options.e = true;
			options.X = false;
			options.v = includeHidden;
			try
			{
				return new ColumnResolver(ListColumnInfos(catalog, schema, table, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Sorted variant (f true) of the index listing, with a single access-layer call (s false)
		/// and M false for the key-column lookup.
		/// </summary>
		public IndexCollection ListIndexes(string catalog, string schema, string table)
		{
			table = table == null ? null : ColumnInfoFactory.W(table);
			IndexOptions options = new IndexOptions();
			options.s = false;
			options.M = false;
			options.f = true;
			try
			{
				return new IndexCollection(this.ListIndexInfos(catalog, schema, table, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Collects the columns that are keys or carry a reference, in the order ListColumns
		/// returns them. A reference must contain a dot separating table and column.
		/// </summary>
		public ColumnSetMarker ListPrimaryKeys(string catalog, string schema, string table)
		{
			ColumnResolver columns = ListColumns(catalog, schema, table);
			ValueList<EvdeFen.Sql.ColumnInfo> keyColumns = new ValueList<EvdeFen.Sql.ColumnInfo>();
			for (int index = 0; index < columns.e(); index++)
			{
				EvdeFen.Sql.ColumnInfo column = columns.e(index);
				bool isKey = column.GetIsKey();
				string reference = column.GetReference();
				bool hasReference = !StringHelper.IsNullOrEmpty(reference);

				// "Customers.Id" passes this check, while "Customers" throws at once, even if
				// earlier columns were already collected.
				if (hasReference && reference.IndexOf('.') == -1)
				{
					throw ErrorFactory2.Create("ConnectionException", "Reference [{0}] does not contain table name and column name.", reference);
				}

				if (isKey || hasReference)
				{
					keyColumns.Add(column);
				}
			}
			return new ColumnSetMarker((EvdeFen.Sql.ColumnInfo[])keyColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// The helper is created on demand and not stored, so each call while connectionInfo is
		/// null builds a new ConnectionInfo over this connection.
		/// </summary>
		public ConnectionInfo GetConnectionHelper()
		{
			return connectionInfo == null ? new ConnectionInfo(this) : connectionInfo;
		}

		/// <summary>
		/// Builds a data access for the cache database from the CacheDriver and CacheConnection
		/// settings plus selected connection properties. The primary flag chooses between
		/// cacheAccess.Y and cacheAccess.a.
		/// </summary>
		public IDataAccess CreateCacheDataAccess(bool primary)
		{
			if (cacheAccess == null)
			{
				cacheAccess = new CacheAccess(this);
			}

			// The provider name and the cache connection string are both required; a missing one
			// raises a CacheException that names the property to set.
			string providerName = GetCacheDriver().W();
			if (StringHelper.IsNullOrEmpty(providerName))
			{
				throw ErrorFactory2.Create("CacheException", "No driver for the cache database was configured. Set this with the CacheDriver property.");
			}

			string cacheConnection = GetCacheDriver().m();
			if (StringHelper.IsNullOrEmpty(cacheConnection))
			{
				throw ErrorFactory2.Create("CacheException", "The connection string to the cache was not configured. Set this with the CacheConnection property.");
			}

			// Non-string cache options are turned into text by concatenating them with "", so each
			// is passed in its ToString form. SetCacheProperty drops any name whose value is null,
			// so unset connection properties such as BooleanAsBit do not appear at all.
			NameValueStore cacheProperties = new NameValueStore();
			CacheConfig cacheOptions = GetCacheOptions();
			SetCacheProperty(cacheProperties, "storegmtdatetime", "" + cacheOptions.B);
			SetCacheProperty(cacheProperties, "datetimestringformat", GetConnectionProperty("DateTimeStringFormat"));
			SetCacheProperty(cacheProperties, "booleanasbit", GetConnectionProperty("BooleanAsBit"));
			SetCacheProperty(cacheProperties, "ignoretypeerrors", GetConnectionProperty("ignoretypeerrors"));
			SetCacheProperty(cacheProperties, "providername", providerName);
			SetCacheProperty(cacheProperties, "connectionstring", cacheConnection);
			SetCacheProperty(cacheProperties, "commandtimeout", "" + cacheOptions.w);
			SetCacheProperty(cacheProperties, "tablenamemaxsize", "" + cacheOptions.l);
			SetCacheProperty(cacheProperties, "replaceinvaliddateswithnull", "" + cacheOptions.I);
			SetCacheProperty(cacheProperties, "bytespercharacter", "" + cacheOptions.blp);
			// The lowercase and uppercase identifier entries are added only when their guarding
			// flags in cacheOptions are set.
			if (cacheOptions.Q)
			{
				SetCacheProperty(cacheProperties, "storeslowercaseidentifiers", "" + cacheOptions.p);
			}
			if (cacheOptions.X)
			{
				SetCacheProperty(cacheProperties, "storesuppercaseidentifiers", "" + cacheOptions.blw);
			}
			// GetCacheSchema returns null for an empty cacheschema property, so the "schema" entry
			// is then removed rather than set to an empty string.
			SetCacheProperty(cacheProperties, "schema", GetCacheSchema());

			IDataAccess access;
			if (primary)
			{
				access = cacheAccess.Y(providerName, cacheProperties);
			}
			else
			{
				access = cacheAccess.a(providerName, cacheProperties);
			}

			return access;
		}

		/// <summary>
		/// A null statement yields an empty map. Otherwise the map is keyed by lowercased table and
		/// subquery names, and CollectStatementColumns fills it recursively.
		/// </summary>
		public StringDictionary<string, ColumnResolver> GetStatementColumns(SqlStatement statement)
		{
			if (statement != null)
			{
				StringDictionary<string, ColumnResolver> columnsByTable = new StringDictionary<string, ColumnResolver>();
				CollectStatementColumns(statement, columnsByTable);
				return columnsByTable;
			}
			return new StringDictionary<string, ColumnResolver>();
		}

		/// <summary>
		/// Created lazily and kept across ResetState, which calls this method itself and only
		/// clears the store's contents, so the same store object serves every open of this
		/// connection.
		/// </summary>
		public MetadataStore GetSchemaCache()
		{
			if (metadataStore == null)
			{
				metadataStore = new MetadataStore(this);
			}
			return metadataStore;
		}

		/// <summary>
		/// Returns keys as they are stored, so most are lowercased and free of whitespace, while
		/// names stored through the uid/user and pwd/password aliases keep the case they were
		/// given.
		/// </summary>
		public ValueList<string> ListConnectionPropertyNames()
		{
			ValueList<string> names = new ValueList<string>();

			KeyEnumerator keys = connectionProperties.b();
			while (keys.Dn())
			{
				string name = (string)keys.DS();
				names.Add(name);
			}

			return names;
		}

		/// <summary>
		/// While the connection is open, only names starting with "_" are accepted; any other name
		/// is silently ignored.
		/// </summary>
		public void SetConnectionProperty(string name, string value)
		{
			if (IsOpen() && name != null && !name.StartsWith("_"))
			{
				return;
			}

			// The "_modify_" prefix is removed, which lets a caller change a normal property while
			// open: "_modify_Timeout" passes the open check and then stores "timeout".
			if (name.StartsWith("_modify_"))
			{
				name = name.Substring("_modify_".Length);
			}

			SetConnectionValue(name, value);
		}

		/// <summary>
		/// Non-string values, as well as missing ones, come back as null.
		/// </summary>
		public string GetConnectionProperty(string name)
		{
			object value = GetRawConnectionProperty(name);
			return value is string ? (string)value : null;
		}

		/// <summary>
		/// Looks in the property dictionary first and then answers two virtual names,
		/// "_userconnection" and "_defaultlocation"; any other missing name yields null.
		/// </summary>
		public object GetRawConnectionProperty(string name)
		{
			// The lookup key is only lowercased, while SetConnectionValue also removes whitespace:
			// a property set as "Log Prefix" is stored under "logprefix" and is not found when
			// looked up as "Log Prefix".
			string key = StringHelper.ToLowerCase(name);

			// Stored entries are checked first, so an explicitly stored "_userconnection" or
			// "_defaultlocation" value hides the computed one.
			if (connectionProperties.ContainsKey(key))
			{
				return connectionProperties.e(key);
			}
			else if (StringHelper.EqualsIgnoreCase("_userconnection", name))
			{
				return instanceId;
			}
			else if (StringHelper.EqualsIgnoreCase("_defaultlocation", name))
			{
				// Location wins. When it is empty, the cache driver's default location is turned
				// into a path through PathInfo, and any failure there leaves location null or
				// empty.
				string location = GetConnectionProperty("Location");
				if (location == null || location.Length <= 0)
				{
					try {
						location = new PathInfo(GetDefaultLocation()).N();
					}
					catch (Exception) {
					}
				}
				else if (location.StartsWith("file://"))
				{
					location = StringHelper.W(location);
				}

				return location;
			}
			else
			{
				return null;
			}
		}

		/// <summary>
		/// Only a CompileException from the conversion falls back to the default; other exception
		/// types propagate. Missing properties are handled by StringHelper.ToBool with the same
		/// default.
		/// </summary>
		public bool GetBoolProperty(string name, bool defaultValue)
		{
			try
			{
				return StringHelper.ToBool(GetConnectionProperty(name), defaultValue);
			}
			catch (CompileException)
			{
				return defaultValue;
			}
		}

		/// <summary>
		/// Same fallback rule as GetBoolProperty, for integers.
		/// </summary>
		public int GetIntProperty(string name, int defaultValue)
		{
			try
			{
				return StringHelper.ToInt(GetConnectionProperty(name), defaultValue);
			}
			catch (CompileException)
			{
				return defaultValue;
			}
		}

		public void SetReadOnly(bool value)
		{
			readOnly = value;
		}

		public bool IsReadOnly()
		{
			return readOnly;
		}

		/// <summary>
		/// With an existing NamedLogger the sink is handed to it directly. Otherwise
		/// InitializeLogger rebuilds the logger, which may rewrite the logfile and verbosity
		/// properties and therefore reset settings.
		/// </summary>
		public void SetLogSink(ILogSink sink)
		{
			logSink = sink;
			if (logger is NamedLogger)
			{
				((NamedLogger)logger).G(sink);
			}
			else
			{
				InitializeLogger();
			}
		}

		/// <summary>
		/// Each line is prefixed with "[Connection: instanceId]" and a tab. Nothing is written when
		/// GetLogger returns null, and every logging failure is swallowed so that logging can never
		/// break the calling operation.
		/// </summary>
		public void WriteLog(string message, int level)
		{
			try
			{
				ILogger currentLogger = GetLogger();
				if (currentLogger != null)
				{
					currentLogger.Log(level, "", "[Connection: {0}]\t{1}", new string[] { instanceId, message });
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Logs only the innermost cause, walking InnerException to the end of the chain;
		/// exceptions from logging are swallowed.
		/// </summary>
		public void WriteException(Exception exception, int level)
		{
			try
			{
				ILogger currentLogger = GetLogger();
				if (currentLogger != null)
				{
					// For a CompileException wrapping an IOException, only the IOException is
					// logged.
					Exception innermost = exception;
					while (innermost.InnerException != null)
					{
						innermost = innermost.InnerException;
					}
					currentLogger.LogException(level, "", innermost);
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// The transaction methods share one pattern: any failure, including one caused by
		/// GetDataAccess returning null after a failed creation, surfaces as a CompileException
		/// with the "ConnectionException" category.
		/// </summary>
		public void BeginTransaction()
		{
			IDataAccess access = GetDataAccess();
			try
			{
				access.BeginTransaction();
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		public void CommitTransaction()
		{
			IDataAccess access = GetDataAccess();
			try
			{
				access.CommitTransaction();
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		public void RollbackTransaction()
		{
			IDataAccess access = GetDataAccess();
			try
			{
				access.RollbackTransaction();
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		public void SetIsolationLevel(int level)
		{
			IDataAccess access = GetDataAccess();
			try
			{
				access.SetIsolationLevel(level);
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		public FormatSettings GetPropertyBag()
		{
			return propertyBag;
		}

		public EvdeFen.Sql.Dialect GetDialect()
		{
			return dialect;
		}

		/// <summary>
		/// Creates the data access on first use. A creation failure is logged at level 1 and null
		/// is returned, and the next call tries again.
		/// </summary>
		public virtual IDataAccess GetDataAccess()
		{
			if (dataAccess == null)
			{
				try
				{
					dataAccess = CreateDataAccess();
				}
				catch (Exception ex)
				{
					WriteLog(StringHelper.GetMessage(ex), 1);
				}
			}

			return dataAccess;
		}

		/// <summary>
		/// The supportenhancedsql property (default false) selects EnhancedQuery options, which
		/// makes CreateDataAccessWithOptions wrap the result in EnhancedDataAccess.
		/// </summary>
		public virtual IDataAccess CreateDataAccess()
		{
			EvdeFen.Sql.DataAccessOptions options;
			if (this.GetBoolProperty("supportenhancedsql", false))
			{
				options = EvdeFen.Sql.DataAccessOptions.EnhancedQuery;
			}
			else
			{
				options = EvdeFen.Sql.DataAccessOptions.Default;
			}
			return CreateDataAccessWithOptions(options);
		}

		/// <summary>
		/// Returns the plain data access, or a new ViewAwareDataAccess over it when user-defined
		/// views are configured; the wrapper is rebuilt on every call.
		/// </summary>
		public IDataAccess GetTestableDataAccess()
		{
			IDataAccess access = GetDataAccess();
			// settings is read here without LoadFromConnection, so UserDefinedViews reflects the
			// last load; after a property change the field keeps its old value until something
			// reloads the settings.
			if (StringHelper.IsNullOrEmpty(settings.UserDefinedViews))
			{
				return access;
			}
			ViewAwareDataAccess viewAccess = new ViewAwareDataAccess(this, access);
			viewAccess.AddSource(new DefinedView(this, settings.UserDefinedViews));
			return viewAccess;
		}

		/// <summary>
		/// When propertyBag names a data-access type, that type is instantiated and the options
		/// argument is ignored; otherwise ConfigAccess.l builds the access and EnhancedQuery adds
		/// the enhanced wrapper.
		/// </summary>
		public IDataAccess CreateDataAccessWithOptions(EvdeFen.Sql.DataAccessOptions options)
		{
			Type accessType = GetPropertyBag().GetDataType();
			if (accessType != null)
			{
				System.Reflection.ConstructorInfo[] constructors = accessType.GetConstructors();
				for (int index = 0; index < constructors.Length; index++)
				{
					System.Reflection.ConstructorInfo constructor = constructors[index];
					System.Reflection.ParameterInfo[] parameters = constructor.GetParameters();
					// GetConstructors lists public instance constructors. The first one whose only
					// parameter can hold an IDataConnection receives this connection.
					if (parameters.Length == 1 && typeof(EvdeFen.Sql.IDataConnection).IsAssignableFrom(parameters[0].ParameterType))
					{
						return (IDataAccess)constructor.Invoke(new object[] { this });
					}
				}

				// With no such constructor, the type needs a public parameterless constructor,
				// because Activator.CreateInstance throws otherwise.
				return (IDataAccess)Activator.CreateInstance(accessType);
			}

			IDataAccess access = ConfigAccess.l(this, options);
			return options == EvdeFen.Sql.DataAccessOptions.EnhancedQuery ? new EnhancedDataAccess(this, access) : access;
		}

		public string GetInstanceId()
		{
			return instanceId;
		}

		public FunctionRegistry CloneFunctionResolver()
		{
			return new FunctionRegistry((ConnectionBase)this, functionRegistry);
		}

		/// <summary>
		/// A null statement gets the connection-wide registry itself; a non-null statement gets
		/// whatever functionRegistry.h derives for it.
		/// </summary>
		public IFunctionResolver GetFunctionResolver(SqlStatement statement)
		{
			if (statement == null)
			{
				return functionRegistry;
			}
			return functionRegistry.h(statement);
		}

		/// <summary>
		/// When no logger exists yet and a logWriter is present, wraps it using the verbosity from
		/// the current settings; otherwise returns the current logger, which may be null.
		/// </summary>
		public ILogger GetLogger()
		{
			if (logger == null && logWriter != null)
			{
				logger = new LogWriterLogger(logWriter, this.GetVerbosity());
			}
			return logger;
		}

		/// <summary>
		/// The primary options are created with the culture set from GetCurrentCulture, and the
		/// secondary ones below with the configured culture; both are kept until ResetState.
		/// </summary>
		public EvaluationOptions GetPrimaryCache()
		{
			if (primaryCache == null)
			{
				primaryCache = EvaluationOptions.s((IDataConnection)this);
				primaryCache.JJ(propertyBag.GetCulture());
			}
			return primaryCache;
		}

		public EvaluationOptions GetSecondaryCache()
		{
			if (secondaryCache == null)
			{
				secondaryCache = EvaluationOptions.m((IDataConnection)this);
				secondaryCache.JJ(propertyBag.GetInvariantCulture());
			}
			return secondaryCache;
		}

		public ProfileStore GetProfileStore()
		{
			return profileStore;
		}

		public void RegisterFunction(IFunction function)
		{
			functionRegistry.W(function);
		}

		/// <summary>
		/// Uses the type named by the QueryEvaluation option when one is set; otherwise the
		/// NewGeneralEvaluation flag picks between Placeholder and QueryEvaluatorBase. Either way
		/// the connection is attached before the evaluation is returned.
		/// </summary>
		public IQueryEvaluation CreateQueryEvaluation()
		{
			Type evaluationType = (Type)GetDbOption(EvdeFen.Sql.DbOptions.QueryEvaluation);
			IQueryEvaluation evaluation = evaluationType == null ? null : (IQueryEvaluation)Activator.CreateInstance(evaluationType);
			if (evaluation == null)
			{
				// NewGeneralEvaluation is read from ConfigAccess.v, bypassing any provider options
				// extension, while the QueryEvaluation type above goes through GetDbOption.
				if (ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.NewGeneralEvaluation, false))
				{
					evaluation = new Placeholder();
				}
				else
				{
					evaluation = new QueryEvaluatorBase();
				}
			}
			evaluation.SetConnection(this);
			return evaluation;
		}

		public IJsonTransformListener GetQueryEvaluator()
		{
			return queryEvaluator;
		}

		public void SetQueryEvaluator(IJsonTransformListener evaluator)
		{
			queryEvaluator = evaluator;
		}

		public void SetApplicationName(string name)
		{
			applicationName = name;
		}

		public string GetClientLabel()
		{
			return clientLabel;
		}

		public void SetClientLabel(string label)
		{
			clientLabel = label;
		}

		public void SetRowFilter(RowFilter filter)
		{
			rowFilter = filter;
		}

		public RowFilter GetRowFilter()
		{
			return rowFilter;
		}

		/// <summary>
		/// Unlike direct reads of the settings field, this always calls LoadFromConnection first,
		/// so callers get values that match the current properties.
		/// </summary>
		internal ConnectionSettings GetSettings()
		{
			settings.LoadFromConnection(this);
			return settings;
		}

		internal CacheDriver GetCacheDriver()
		{
			return cacheDriver;
		}

		/// <summary>
		/// Starts from the preset RebuildOptions value and overrides its identifier quoting only
		/// when both quote options are configured.
		/// </summary>
		internal RebuildOptions GetRebuildOptions()
		{

			RebuildOptions options = RebuildOptions.SQLite;
			string openQuote = ConfigAccess.v.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, null);
			string closeQuote = ConfigAccess.v.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, null);
			if (openQuote != null && closeQuote != null)
			{
				// With open quote "[" and close quote "]", the pattern becomes "[{0}]".
				options.SetIdentifierQuotePattern(openQuote + "{0}" + closeQuote);
			}
			return options;
		}

		/// <summary>
		/// Uses 15 when the Timeout property cannot be parsed: any exception from
		/// BooleanParser.ParseInt, for example on "abc", leaves the default.
		/// </summary>
		internal int GetTimeout()
		{
			int timeout = 15;
			try
			{
				timeout = BooleanParser.ParseInt(GetConnectionProperty("Timeout"));
			}
			catch (Exception) {
			}
			return timeout;
		}

		/// <summary>
		/// Returns "" for a missing location and never returns null. A location whose scheme is
		/// "file" is first converted through StringHelper.W before StringHelper.EG is applied.
		/// </summary>
		public string GetLocation()
		{
			string location = GetConnectionProperty("Location");
			if (StringHelper.IsNullOrEmpty(location))
			{
				return "";
			}

			string scheme = StringHelper.Wm(location);
			if (StringHelper.EqualsIgnoreCase("file", scheme))
			{
				location = StringHelper.W(location);
			}

			location = StringHelper.EG(location);
			return location == null ? "" : location;
		}

		/// <summary>
		/// These three readers reload settings before reading and fall back to false, 1 and false
		/// respectively when the property is unset or cannot be parsed.
		/// </summary>
		public bool GetQueryPassthrough()
		{
			settings.LoadFromConnection(this);
			if (settings.QueryPassthrough.HasValue)
			{
				return settings.QueryPassthrough.Value;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// Verbosity defaults to 1 when the property is missing or not an integer.
		/// </summary>
		public int GetVerbosity()
		{
			settings.LoadFromConnection(this);
			if (settings.Verbosity.HasValue)
			{
				return settings.Verbosity.Value;
			}
			else
			{
				return 1;
			}
		}

		public bool GetOfflineFlag()
		{
			settings.LoadFromConnection(this);
			if (settings.Offline.HasValue)
			{
				return settings.Offline.Value;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// Matches the requested type exactly, so asking for a derived or related interface type
		/// returns null even when a compatible extension exists.
		/// </summary>
		public object GetExtensionObject(Type extensionType)
		{
			if (extensionType == typeof(EvdeFen.Sql.IDataTypeExtension))
			{
				return extensions.DataTypeExtension;
			}
			else if (extensionType == typeof(EvdeFen.Sql.IProviderOptionsExtension))
			{
				return extensions.ProviderOptionsExtension;
			}
			else if (extensionType == typeof(EvdeFen.Sql.IFunctionResolver))
			{
				return extensions.FunctionResolverExtension;
			}
			else if (extensionType == typeof(IBulkInfoColumns))
			{
				return extensions.BulkInfoColumns;
			}
			return null;
		}

		public EvdeFen.Sql.IDataTypeExtension GetDataTypeExtension()
		{
			return extensions.DataTypeExtension;
		}

		public IBulkInfoColumns GetExternalBulkInfo()
		{
			return extensions.BulkInfoColumns;
		}

		public ITableCapabilities GetCapabilities()
		{
			return extensions.CapabilitySettings;
		}

		/// <summary>
		/// Provides the folder used for the connection's schema. With multiple schemas supported,
		/// or when the schema is null or the fixed default schema name, it is the plain location;
		/// otherwise StringHelper.G combines the location with the schema name.
		/// </summary>
		internal string GetSchemaLocation()
		{
			if (this.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas))
			{
				return this.GetLocation();
			}
			string schema = GetSchemaName();
			if (schema == null || TextHelper.EqualsIgnoreCase(schema, "SharePoint"))
			{
				return this.GetLocation();
			}
			return StringHelper.G(this.GetLocation(), schema, false);
		}

		/// <summary>
		/// Without the AllowMultipleSchemas option this returns "", which makes GetSchemaName fall
		/// back to the schema property lookup. Otherwise the schema property is used, or else the
		/// profile property.
		/// </summary>
		internal string GetAllowedSchema()
		{
			if (!this.GetDbOptionBool(EvdeFen.Sql.DbOptions.AllowMultipleSchemas))
			{
				return "";
			}

			string schema = GetConnectionProperty("schema");
			if (schema == null || schema.Length <= 0)
			{
				string profile = GetConnectionProperty("profile");
				// A profile ending in ".apip" is reduced by removing StringHelper.Y(profile)
				// followed by a backslash and then the ".apip" text; any other profile value is
				// used as the schema unchanged.
				if (StringHelper.z(profile, ".apip", true))
				{
					schema = StringHelper.Replace(StringHelper.Replace(profile, StringHelper.Y(profile) + "\\", ""), ".apip", "");
				}
				else
				{
					schema = profile;
				}
			}
			return schema;
		}

		/// <summary>
		/// Returns "" rather than null when no log file is configured, which InitializeLogger
		/// relies on when it compares the result with the Logfile property.
		/// </summary>
		internal string GetLogFileSetting()
		{
			settings.LoadFromConnection(this);
			if (settings.LogFile != null)
			{
				return settings.LogFile;
			}
			else
			{
				return "";
			}
		}

		internal bool IsUpperCaseIdentifiers()
		{
			return this.GetBoolProperty("UpperCaseIdentifiers", false);
		}

		/// <summary>
		/// The three settings blocks are applied in a fixed order, so for a name present in more
		/// than one block, profilesettings overrides applicationsettings, which overrides other.
		/// </summary>
		internal void LoadStoredSettings()
		{
			if (connectionProperties.ContainsKey("other"))
			{
				this.LoadSettingsBlock((string)connectionProperties.e("other"));
			}

			if (connectionProperties.ContainsKey("applicationsettings"))
			{
				this.LoadSettingsBlock((string)connectionProperties.e("applicationsettings"));
			}

			if (connectionProperties.ContainsKey("profilesettings"))
			{
				this.LoadSettingsBlock((string)connectionProperties.e("profilesettings"));
			}
		}

		/// <summary>
		/// Each parsed pair goes through SetConnectionValue, so keys are normalized and the
		/// uid/user, pwd/password and catalog/schema aliasing applies exactly as for directly set
		/// properties.
		/// </summary>
		internal void LoadSettingsBlock(string block)
		{
			NameValueStore values = ColumnProvider.O(block);
			KeyEnumerator keys = values.i();
			while (keys.Dn())
			{
				string name = (string)keys.DS();
				SetConnectionValue(name, (string)values.r(name));
			}
		}

		internal string GetInstanceName()
		{
			return instanceName;
		}

		public string GetConnectionString(bool cacheKeysOnly)
		{
			return this.BuildConnectionString(cacheKeysOnly, false);
		}

		/// <summary>
		/// Builds a name="value" list joined by ";" from the string-valued properties in sorted
		/// order. cacheKeysOnly keeps only cache-key names, and maskSensitive hides credentials,
		/// with one masking call for the cache connection, one for the "other" block and one for
		/// every other name.
		/// </summary>
		public string BuildConnectionString(bool cacheKeysOnly, bool maskSensitive)
		{
			CamlStringBuilder builder = new CamlStringBuilder();
			EventQueue names = new EventQueue();

			KeyEnumerator keys = connectionProperties.b();
			while (keys.Dn())
			{
				string key = (string)keys.DS();
				names.Add(key);
			}

			// Sorting makes the output independent of dictionary order, so two connections with
			// the same properties produce the same string, which GetCacheOptions and cache-key
			// comparisons can rely on.
			names.Sort();

			for (int index = 0; index < names.F(); index++)
			{
				string name = (string)names.vJ(index);
				object rawValue = connectionProperties.e(name);

				if (!(rawValue is string))
				{
					continue;
				}
				string value = (string)rawValue;

				// The connectionobject entry is always left out, even when its value is a string.
				if (name.Equals("connectionobject"))
				{
					continue;
				}

				// In cache-key mode, internal names starting with "_" are dropped before the
				// cache-key check is made.
				if (cacheKeysOnly && name.StartsWith("_"))
				{
					continue;
				}

				if (cacheKeysOnly && !this.IsCacheKeyProperty(name))
				{
					continue;
				}
				if (maskSensitive)
				{
					if (StringHelper.EqualsIgnoreCase(name, "cacheconnection"))
					{
						value = StringHelper.Ud(value, false);
					}
					else if (StringHelper.EqualsIgnoreCase(name, "other"))
					{
						value = StringHelper.jy(value, false, ConnectionProperties.GetPasswordPropertyNames());
					}
					else
					{
						value = StringHelper.jS(name, value, ConnectionProperties.GetPasswordPropertyNames());
					}
				}

				// Values are always quoted, and embedded quotes are doubled: timeout 30 becomes
				// timeout="30", and a value of a"b becomes "a""b".
				value = "\"" + value.Replace("\"", "\"\"") + "\"";

				if (builder.X() > 0)
				{
					builder.vQ(";");
				}
				builder.vQ(StringHelper.Format("{0}={1}", name, value));
			}

			return builder.ToString();
		}

		public string GetDefaultLocation()
		{
			return cacheDriver.r();
		}

		/// <summary>
		/// Internal form that passes explicit table types down to ListTableInfosFiltered; failures
		/// are rethrown as ConnectionException.
		/// </summary>
		internal TableInfoList ListTableInfosWithInfo(string catalog, string schema, string table, string[] tableTypes, ListingOptions options)
		{
			try
			{
				TableInfoList result = new TableInfoList();
				result.m(this.ListTableInfosFiltered(catalog, schema, table, options, tableTypes));
				return result;
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Tables are appended before views in the returned list. Sorting is always off here,
		/// whatever SortTables says.
		/// </summary>
		public TableInfoList ListTablesAndViews(string catalog, string schema, string table, bool includeHidden)
		{
			ListingOptions options = new ListingOptions();
			options.y = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
			options.I = includeHidden;
			options.x = false;

			try
			{
				TableInfoList result = new TableInfoList();
				result.m(ListTableInfos(catalog, schema, table, options));
				result.m(ListViewInfos(catalog, schema, table, options));
				return result;
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// A null type list means tables only. Otherwise "TABLE" and "VIEW" are searched for with
		/// StringHelper.sM: {"VIEW"} returns only views, and a list holding neither name returns an
		/// empty list.
		/// </summary>
		internal TableInfoList ListTablesOfTypes(string catalog, string schema, string table, string[] tableTypes, ListingOptions options)
		{
			bool includeTables;
			bool includeViews;
			if (tableTypes != null)
			{
				includeTables = StringHelper.sM(tableTypes, "TABLE") > -1;
				includeViews = StringHelper.sM(tableTypes, "VIEW") > -1;
			}
			else
			{
				includeTables = true;
				includeViews = false;
			}
			try
			{
				TableInfoList result = new TableInfoList();
				if (includeTables)
				{
					result.m(ListTableInfos(catalog, schema, table, options));
				}
				if (includeViews)
				{
					result.m(ListViewInfos(catalog, schema, table, options));
				}
				return result;
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// When a provider options extension exists, it answers every option and ConfigAccess.v is
		/// not consulted at all.
		/// </summary>
		public object GetDbOption(EvdeFen.Sql.DbOptions option)
		{
			IProviderOptionsExtension optionsExtension = extensions.ProviderOptionsExtension;
			if (optionsExtension != null)
			{
				return optionsExtension.GetConfig(option);
			}
			else
			{
				return ConfigAccess.v.GetConfigAsObject(option);
			}
		}

		public string GetDbOptionString(EvdeFen.Sql.DbOptions option)
		{
			return GetDbOptionStringOr(option, "");
		}

		/// <summary>
		/// A string option is returned as is, and a string array is joined with commas through
		/// StringHelper.jR, so {"a","b"} becomes "a,b"; any other value type, or null, yields the
		/// default.
		/// </summary>
		public string GetDbOptionStringOr(EvdeFen.Sql.DbOptions option, string defaultValue)
		{
			object value = GetDbOption(option);
			if (value is String)
			{
				return (string)value;
			}
			else if (value is String[])
			{
				return StringHelper.jR(",", (String[])value, true);
			}
			else
			{
				return defaultValue;
			}
		}

		public string[] GetDbOptionStrings(EvdeFen.Sql.DbOptions option)
		{
			return GetDbOptionStringsOr(option, new string[0]);
		}

		public string[] GetDbOptionStringsOr(EvdeFen.Sql.DbOptions option, string[] defaultValue)
		{
			object value = GetDbOption(option);
			return value is String[] ? (String[])value : defaultValue;
		}

		public bool GetDbOptionBool(EvdeFen.Sql.DbOptions option)
		{
			return GetDbOptionBoolOr(option, false);
		}

		/// <summary>
		/// Only a stored bool counts: an option holding the string "true" still returns the
		/// default. The int reader below follows the same rule.
		/// </summary>
		public bool GetDbOptionBoolOr(EvdeFen.Sql.DbOptions option, bool defaultValue)
		{
			object value = GetDbOption(option);
			return value is bool ? (bool)value : defaultValue;
		}

		public int GetDbOptionIntOr(EvdeFen.Sql.DbOptions option, int defaultValue)
		{
			object value = GetDbOption(option);
			return value is int ? (int)value : defaultValue;
		}

		public object GetDbOptionObject(EvdeFen.Sql.DbOptions option)
		{
			return GetDbOption(option);
		}

		public object GetDbOptionObjectOr(EvdeFen.Sql.DbOptions option, object defaultValue)
		{
			object value = GetDbOption(option);
			return value == null ? defaultValue : value;
		}

		/// <summary>
		/// Builds the static keyword set once per process with double-checked locking. The
		/// dictionary is filled in a local variable and published only when complete, so readers
		/// outside the lock see either null or the full set.
		/// </summary>
		public bool IsBulkKeywordEnabled(string keyword)
		{
			if (bulkKeywords == null)
			{
				lock (bulkKeywordsLock)
				{
					if (bulkKeywords == null)
					{
						StringDictionary<string, bool> keywords = new StringDictionary<string, bool>();
						string[] supported = StringHelper.Split(ConnectionProperties.GetSupportedKeywords(), true, ",", true);
						if (supported != null)
						{
							foreach (string name in supported)
							{
								keywords.O(name, true);
							}
						}
						bulkKeywords = keywords;
					}
				}
			}
			return bulkKeywords.ContainsKey(keyword);
		}

		/// <summary>
		/// The BatchOperationMode option "General" selects GeneralBatchManager for every statement.
		/// Otherwise a bulk manager is used only when the keyword list holds the keyword matching
		/// the statement kind: an update with only BULK_INSERT available gets a
		/// BatchOperationManager.
		/// </summary>
		public EvdeFen.Sql.IBatchOperationMgr CreateBatchManager(SqlStatement statement)
		{
			if (StringHelper.EqualsIgnoreCase("General", this.GetDbOptionString(EvdeFen.Sql.DbOptions.BatchOperationMode)))
			{
				return new GeneralBatchManager(this);
			}
			string[] keywords = GetBatchKeywords(statement);
			bool useBulk = false;
			if (keywords != null && keywords.Length > 0)
			{
				if (statement is SqlInsertStatement)
				{
					if (StringHelper.ContainsIgnoreCase(keywords, "BULK_INSERT"))
					{
						useBulk = true;
					}
				}
				else if (statement is SqlUpdateStatement)
				{
					if (StringHelper.ContainsIgnoreCase(keywords, "BULK_UPDATE"))
					{
						useBulk = true;
					}
				}
				else if (statement is SqlDeleteStatement)
				{
					if (StringHelper.ContainsIgnoreCase(keywords, "BULK_DELETE"))
					{
						useBulk = true;
					}
				}
				else if (statement is SqlUpsertStatement)
				{
					if (StringHelper.ContainsIgnoreCase(keywords, "BULK_UPSERT"))
					{
						useBulk = true;
					}
				}
			}
			if (useBulk)
			{
				return new BulkBatchManager(this);
			}
			else
			{
				return new BatchOperationManager(this);
			}
		}

		/// <summary>
		/// With custom capabilities, keywords come from capabilities.xQ for the statement's table
		/// and stay null when there is no statement or table. Without them, each enabled bulk
		/// keyword name maps to its upper-case form, for example bulkinsert to BULK_INSERT.
		/// </summary>
		public string[] GetBatchKeywords(SqlStatement statement)
		{
			string[] keywords = null;
			ITableCapabilities capabilities = GetCapabilities();
			if (capabilities != null)
			{
				if (statement != null && statement.GetTable() != null)
				{
					SqlTable table = statement.GetTable();
					keywords = capabilities.xQ(table.GetCatalog(), table.GetSchema(), table.GetName());
				}
			}
			else
			{
				ValueList<string> supported = new ValueList<string>();
				if (IsBulkKeywordEnabled("bulkinsert"))
				{
					supported.Add("BULK_INSERT");
				}
				if (IsBulkKeywordEnabled("bulkupdate"))
				{
					supported.Add("BULK_UPDATE");
				}
				if (IsBulkKeywordEnabled("bulkdelete"))
				{
					supported.Add("BULK_DELETE");
				}
				if (IsBulkKeywordEnabled("bulkupsert"))
				{
					supported.Add("BULK_UPSERT");
				}
				keywords = supported.O();
			}

			return keywords;
		}

		/// <summary>
		/// When no ProviderCapabilities property was parsed at open, every capability counts as
		/// enabled.
		/// </summary>
		public bool IsProviderCapability(ProviderCapability capability)
		{
			if (providerCapabilities == null)
			{
				return true;
			}

			return providerCapabilities.IsEnabled(capability);
		}

		/// <summary>
		/// A configured SQLKeywords list applies only in query passthrough mode; otherwise the
		/// built-in list is always used.
		/// </summary>
		internal string GetSqlKeywords()
		{
			string defaultKeywords = "ALTER, AND, ANY, ASC, AUTO_INCREMENT, AUTOINCREMENT, BETWEEN, BY, CACHE, CALL, CASE, CHECKCACHE, CREATE, COLLATE, COMMIT, CONSTRAINT, CROSS, CURRENT, CURRENT_DATE, CURRENT_TIMESTAMP, CURRENT_TIME, DEFAULT, DELETE, DESC, DISTINCT, DROP, EACH, ELSE, END, EXCEPT, EXISTS, FIRST, FOLLOWING, FROM, FALSE, GETDELETED, GROUP, HAVING, IF, INNER, INSERT, INTERSECT, IS, IN, INNER, INTERSECT, INTERVAL, INTO, JOIN, KILL, LAST, LIMIT, LIKE, LOADMEMORYQUERY, MERGE, METAQUERY, MINUS, NOT, NATURAL, NULL, NULLS, ON, OFFSET, OR, ORDER, OUTER, OUTPUT, OVER, PARTITION, PRECEDING, PRIMARY, RANGE, REPLICATE, RESET, ROWS, SELECT, SOME, THEN, TRUE, UNBOUNDED, UNION, UNIQUE, UPSERT, VALUES, WHEN, WHERE, WITH";
			string keywords;
			if (this.GetQueryPassthrough())
			{
				keywords = ConfigAccess.v.GetConfigAsString(EvdeFen.Sql.DbOptions.SQLKeywords, defaultKeywords);
			}
			else
			{
				keywords = defaultKeywords;
			}
			return keywords;
		}

		/// <summary>
		/// Returns extension columns only when ShowAPICallColumn is set, running the
		/// sys_extensionColumns.rsd script on the first call.
		/// </summary>
		internal ColumnResolver GetApiCallColumns()
		{
			if (this.GetBoolProperty("ShowAPICallColumn", false))
			{
				if (apiCallColumns == null)
				{
					QueryHandle query = new QueryHandle(this, null);
					ExecutionTicket ticket = query.m("sys_extensionColumns.rsd");
					if (ticket != null)
					{
						ValueList<BuilderState> rows = query.G(ticket);
						// The result is cached only when the script returns rows, so an empty or
						// missing result makes the next call run the script again.
						if (rows.G() > 0)
						{
							apiCallColumns = ColumnInfoFactory.Uy(rows, this);
						}
					}
				}
			}
			return apiCallColumns;
		}

		/// <summary>
		/// includeHidden and includeAll become the X and v flags, which control the 1001 and 1002
		/// restrictions in ListColumnInfos.
		/// </summary>
		internal ColumnResolver ListColumnsFull(string catalog, string schema, string table, bool includeHidden, bool includeAll)
		{
			ColumnQueryOptions options = new ColumnQueryOptions();
			options.e = false;
			options.X = includeHidden;
			options.v = includeAll;
			try
			{
				return new ColumnResolver(ListColumnInfos(catalog, schema, table, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// SortProcedures (default true, read from ConfigAccess.v) decides whether
		/// ListProcedureInfos sorts the result; failures become ConnectionException.
		/// </summary>
		internal StoredProcedureList ListProceduresSorted(string catalog, string schema, string procedure, bool includeHidden)
		{
			ProcedureOptions options = new ProcedureOptions();
			options.e = false;
			options.X = includeHidden;
			options.v = ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortProcedures, true);
			try
			{
				return new StoredProcedureList(ListProcedureInfos(catalog, schema, procedure, options));
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
		}

		/// <summary>
		/// Rebuilds the option object after ResetState has cleared it, so LoadDynamicProperties
		/// always has one to query.
		/// </summary>
		protected internal virtual DbOption GetDbOptionBuilder()
		{
			if (dbOption == null)
			{
				dbOption = ConfigAccess.v.Build();
			}
			return dbOption;
		}

		/// <summary>
		/// Both cache helpers turn an empty property into null, which SetCacheProperty treats as
		/// absent.
		/// </summary>
		protected internal string GetCacheCatalog()
		{
			string cacheCatalog = GetConnectionProperty("cachecatalog");
			return StringHelper.IsNullOrEmpty(cacheCatalog) ? null : cacheCatalog;
		}

		protected internal string GetCacheSchema()
		{
			string cacheSchema = GetConnectionProperty("cacheschema");
			return StringHelper.IsNullOrEmpty(cacheSchema) ? null : cacheSchema;
		}

		/// <summary>
		/// Clears the cached contents of the schema cache, cache driver, batch manager, metadata
		/// cache, cache access and profile store before dropping references, so those objects can
		/// release their data while still reachable.
		/// </summary>
		internal void ResetState()
		{
			MetadataStore store = GetSchemaCache();
			store.nn();

			cacheDriver.b();
			if (batchManager != null)
			{
				batchManager.Ax();
			}
			if (metadataAccess != null && metadataAccess is SchemaCache2)
			{
				((SchemaCache2)metadataAccess).i();
			}
			if (cacheAccess != null)
			{
				cacheAccess.a();
			}
			if (profileStore != null)
			{
				profileStore.Lp();
			}

			ResultSetManager.d(this);
			// The property dictionary is replaced, not cleared, so properties from the previous
			// session do not carry into the next open.
			connectionProperties = new StringDictionary<string, object>();

			isOpen = false;

			dataAccess = null;
			metadataAccess = null;
			primaryCache = null;
			secondaryCache = null;

			dbOption = null;
			cacheAccess = null;
		}

		/// <summary>
		/// Ensures the Location property points at an existing file or folder. An http location is
		/// skipped, the default location's folder is created when missing, and a missing
		/// non-default folder raises a ConnectionException.
		/// </summary>
		internal void ValidateLocation()
		{
			string location = this.GetLocation();
			string scheme = StringHelper.Wm(location);
			if (StringHelper.EqualsIgnoreCase("http", scheme))
			{
				return;
			}
			bool isDefaultLocation = false;
			string defaultLocation = ConnectionProperties.GetConnectionProperty("DefaultLocation");
			defaultLocation = StringHelper.EG(defaultLocation);
			if (!StringHelper.IsNullOrEmpty(location) && location.Equals(defaultLocation))
			{
				isDefaultLocation = true;
			}
			// If the default location cannot be created, the location is blanked, which also skips
			// the existence check further down.
			if (isDefaultLocation && !StringHelper.j(location))
			{
				try
				{
					StringHelper.CreateDirectory(defaultLocation);
				}
				catch (Exception)
				{
					location = "";
				}
			}

			// The possibly blanked or normalized location is written back, so later GetLocation
			// and GetSchemaLocation calls see the same value.
			SetConnectionValue("Location", location);

			string schemaLocation = this.GetSchemaLocation();
			// A separate schema folder is expected only when multiple schemas are allowed and the
			// schema location differs from the base location; the error message below then
			// mentions the schema subfolder.
			bool usesSchemaFolder = this.GetDbOptionBool(EvdeFen.Sql.DbOptions.AllowMultipleSchemas) && schemaLocation != location;

			if (!StringHelper.IsNullOrEmpty(location))
			{
				string folder = StringHelper.Gb(usesSchemaFolder ? schemaLocation : location);
				if (!StringHelper.j(folder))
				{
					if (isDefaultLocation)
					{
						StringHelper.CreateDirectory(folder);
					}
					else if (usesSchemaFolder)
					{
						throw ErrorFactory2.Create("ConnectionException", "The file or the folder provided in the connection string does not exist. This provider uses multiple schemas so you must ensure a subfolder exists for the specified schema. Location: {0}", folder);
					}
					else
					{
						throw ErrorFactory2.Create("ConnectionException", "The file or the folder provided in the connection string does not exist. Location: {0}", folder);
					}
				}
			}
		}

		/// <summary>
		/// The order matters: stored settings are expanded before anything reads properties,
		/// cultures are set before data access is built, and isOpen is set last so that a failure
		/// at any step leaves the connection closed.
		/// </summary>
		private void OpenCore()
		{
			LoadStoredSettings();

			propertyBag.SetCulture(GetCurrentCulture());
			propertyBag.SetInvariantCulture(GetConfiguredCulture());

			// Validation runs before the runtime settings file is read, so a Location supplied
			// only by that file is not checked here.
			ValidateLocation();
			LoadRuntimeSettings();
			// Dynamic properties fill only names that are still missing, so explicit, stored and
			// runtime values set above always take precedence over script defaults.
			LoadDynamicProperties();
			cacheDriver.q();
			LoadValueModes();
			// The logger is created before the data access, so creation and connect failures can
			// be written to it.
			InitializeLogger();
			EnsureDataAccess();
			if (this.GetBoolProperty("TransportConnectOnOpen", true))
			{
				ConnectTransport();
			}
			// Runs while isOpen is still false, so GetCatalogName and GetSchemaName still apply
			// their built-in defaults when choosing the first catalog and schema.
			ResolveDefaultCatalogAndSchema();
			ApplyCustomFunctionSetting();
			LoadProfileStore();
			LoadProviderCapabilities();

			isOpen = true;
		}

		/// <summary>
		/// Stores a property under its lowercased, whitespace-free key and resets settings. A null
		/// value stores nothing, so there is no way to remove a property through this method,
		/// although settings are still reset.
		/// </summary>
		public void SetConnectionValue(string name, object value)
		{
			string key = StringHelper.ToLowerCase(name);
			key = whitespacePattern.Replace(key, string.Empty);

			if (connectionProperties == null)
			{
				connectionProperties = new StringDictionary<string, object>();
			}

			if (value != null)
			{
				string catalogProperty = this.GetDbOptionString(EvdeFen.Sql.DbOptions.CatalogProperty);
				string schemaProperty = this.GetDbOptionString(EvdeFen.Sql.DbOptions.SchemaProperty);
				// A key matching the CatalogProperty or SchemaProperty option is also stored under
				// "catalog" or "schema", and then stored under its own key by the else branch
				// below.
				if (!StringHelper.IsNullOrEmpty(catalogProperty) && StringHelper.EqualsIgnoreCase(key, catalogProperty))
				{
					connectionProperties.O("catalog", value);
				}
				else if (!StringHelper.IsNullOrEmpty(schemaProperty) && StringHelper.EqualsIgnoreCase(key, schemaProperty))
				{
					connectionProperties.O("schema", value);
				}

				// The name is compared exactly as given: "uid" stores both "user" and "uid", while
				// "User" fails these checks and is stored under "user" by the else branch. An
				// empty value for these names is ignored.
				if (name.Equals("uid") || name.Equals("user"))
				{
					if (!"".Equals(value))
					{
						connectionProperties.O("user", value);
						connectionProperties.O(name, value);
					}
				}
				else if (name.Equals("pwd") || name.Equals("password"))
				{
					if (!"".Equals(value))
					{
						connectionProperties.O("password", value);
						connectionProperties.O(name, value);
					}
				}
				else
				{
					connectionProperties.O(key, value);
				}
			}
			settings.Reset();
		}

		/// <summary>
		/// Only in single-catalog or single-schema mode: when no catalog or schema property exists,
		/// the first entry from ListCatalogs or ListSchemas is stored. With ReturnCatalog false the
		/// catalog list is empty and nothing is stored; with ReturnSchema false the schema name is
		/// null and SetConnectionValue ignores it.
		/// </summary>
		private void ResolveDefaultCatalogAndSchema()
		{
			if (GetConnectionProperty("catalog") == null && !GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false))
			{
				EvdeFen.Sql.CatalogInfo[] catalogs = ListCatalogs();
				if (catalogs != null && catalogs.Length > 0)
				{
					SetConnectionValue("catalog", catalogs[0].GetCatalogName());
				}
			}
			if (GetConnectionProperty("schema") == null && !GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false))
			{
				EvdeFen.Sql.SchemaInfo[] schemas = ListSchemas(GetCatalogName());
				if (schemas != null && schemas.Length > 0)
				{
					SetConnectionValue("schema", schemas[0].GetSchemaName());
				}
			}
		}

		/// <summary>
		/// Rebuilds the logger from the log file and verbosity settings. Any exception is
		/// swallowed, leaving logger null, in which case WriteLog writes nothing.
		/// </summary>
		private void InitializeLogger()
		{
			try
			{
				logger = null;

				string logFile = GetLogFileSetting();
				int verbosity = this.GetVerbosity();
				if (StringHelper.IsNullOrEmpty(logFile) && logSink != null)
				{
					logFile = "SINKEVENT://" + this.GetInstanceName();
				}

				if (logFile != null && logFile.Length > 0)
				{
					// With a sink, the stored verbosity is raised to at least 3: "1" becomes "3",
					// and a missing or unparsable value also becomes 3. Writing these properties
					// resets settings.
					if (logSink != null)
					{
						SetConnectionValue("logfile", logFile);
						int sinkVerbosity = StringHelper.ToInt(GetConnectionProperty("Verbosity"), 3);
						if (sinkVerbosity < 3)
						{
							sinkVerbosity = 3;
						}
						SetConnectionValue("verbosity", StringHelper.Gj(sinkVerbosity));
					}

					Logger fileLogger = Logger.n(logFile, verbosity, GetMaxLogFileSize(), GetMaxLogFileCount());
					if (logSink != null)
					{
						fileLogger.a(logSink);
					}

					string logPrefix = GetConnectionProperty("LogPrefix");
					if (!StringHelper.IsNullOrEmpty(logPrefix))
					{
						fileLogger.Y(logPrefix);
					}

					string loggerName = fileLogger.q();
					logger = new NamedLogger(loggerName, verbosity);
				}

				// Keeps the Logfile property in line with the path actually used. When no Logfile
				// property exists, it is stored as the resolved path, or as "" when none was
				// configured.
				if (!logFile.Equals(GetConnectionProperty("Logfile")))
				{
					SetConnectionValue("Logfile", logFile);
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Used by ConnectionSettings to resolve relative log paths: the location when one is set,
		/// otherwise the process's current directory.
		/// </summary>
		private string GetWorkingDirectory()
		{
			string location = this.GetLocation();
			return StringHelper.IsNullOrEmpty(location) ? System.IO.Directory.GetCurrentDirectory() : location;
		}

		private CultureInfo GetCurrentCulture()
		{
			string cultureName = "Current";
			return EvaluationOptions.JA(cultureName);
		}

		/// <summary>
		/// The culture property wins; otherwise the CultureName option supplies the name, and
		/// EvaluationOptions.Jn turns either into a CultureInfo.
		/// </summary>
		private CultureInfo GetConfiguredCulture()
		{
			string cultureName = GetConnectionProperty("culture");
			if (StringHelper.IsNullOrEmpty(cultureName))
			{
				cultureName = this.GetDbOptionString(EvdeFen.Sql.DbOptions.CultureName);
			}
			return EvaluationOptions.Jn(cultureName);
		}

		private string GetMaxLogFileSize()
		{
			return GetConnectionProperty("maxlogfilesize");
		}

		/// <summary>
		/// -1 is passed to Logger.n when maxlogfilecount is missing or cannot be parsed.
		/// </summary>
		private int GetMaxLogFileCount()
		{
			return GetIntProperty("maxlogfilecount", -1);
		}

		/// <summary>
		/// Reads name=value lines from the file named by runtimesettings and stores them through
		/// SetConnectionValue. A named but missing file raises a ConnectionException; an empty
		/// property does nothing.
		/// </summary>
		private void LoadRuntimeSettings()
		{
			string path = (string)connectionProperties.e("runtimesettings");
			if (path == null || path.Length <= 0)
			{
				return;
			}
			PathInfo file = new PathInfo(path);
			if (!file.F())
			{
				throw ErrorFactory2.Create("ConnectionException", "Loading runtime settings failed. The file specified does not exist. File: {0}.", path);
			}
			string content = StringHelper.s(path);
			int start;
			for (start = 0; start < content.Length; start++)
			{
				char current = content[start];
				if (!char.IsWhiteSpace(current))
				{
					break;
				}
			}
			int end;
			for (end = content.Length - 1; end > start; end--)
			{
				char current = content[end];
				if (!char.IsWhiteSpace(current))
				{
					break;
				}
			}
			// The content is trimmed to the span from the first to the last non-whitespace
			// character, then each line break becomes ";": after trimming, "a=1\r\nb=2" becomes
			// "a=1;b=2".
			content = TextHelper.Substring(content, start, end + 1).Replace("\r\n", "\n").Replace("\n", ";");

			NameValueStore values = ColumnProvider.O(content);
			KeyEnumerator keys = values.i();
			while (keys.Dn())
			{
				string name = (string)keys.DS();
				SetConnectionValue(name, (string)values.r(name));
			}
		}

		/// <summary>
		/// Adds script-defined properties with their defaults, writing straight into the dictionary
		/// and bypassing SetConnectionValue's aliasing, then resets settings once at the end.
		/// </summary>
		private void LoadDynamicProperties()
		{
			if (!GetDbOptionBuilder().GetHasDynamicProperty())
			{
				return;
			}

			ValueList<BuilderState> rows = GetDynamicPropertyRows();
			using (ColumnEnumerator<BuilderState> rowEnumerator = rows.b())
			{
				while (rowEnumerator.MoveNext())
				{
					BuilderState row = rowEnumerator.get_Current();

					string name = row.GetValue("info:name");
					if (name != null)
					{
						// Names are normalized the same way as SetConnectionValue keys, lowercased
						// with whitespace removed, so the presence check matches properties that
						// were already set.
						name = StringHelper.jn(name.ToLower(), "\\s+", "");
						if (!connectionProperties.ContainsKey(name))
						{
							string defaultValue = row.GetValue("info:default");
							// A missing default is stored as "", so the property exists and later
							// presence checks treat it as set.
							connectionProperties.O(name, (defaultValue == null ? "" : defaultValue));
						}
					}
				}
			}
			settings.Reset();
		}

		/// <summary>
		/// A CompileException from running the sys_connect.rsd script yields an empty list rather
		/// than an error. Rows whose info:type is SUMMARY, in any case, are left out.
		/// </summary>
		internal ValueList<BuilderState> GetDynamicPropertyRows()
		{
			ValueList<BuilderState> rows;
			try
			{
				SchemaScriptQuery query = new SchemaScriptQuery(this, null);
				rows = query.s("sys_connect.rsd", true);
			}
			catch (CompileException)
			{
				rows = null;
			}

			ValueList<BuilderState> result = new ValueList<BuilderState>();
			if (rows != null)
			{
				using (ColumnEnumerator<BuilderState> rowEnumerator = rows.b())
				{
					while (rowEnumerator.MoveNext())
					{
						BuilderState row = rowEnumerator.get_Current();
						string type = row.GetValue("info:type");
						if (!StringHelper.EqualsIgnoreCase("SUMMARY", type))
						{
							result.Add(row);
						}
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Connects the data access, creating it first if EnsureDataAccess could not, so a creation
		/// failure now surfaces as an exception. The elapsed time is logged at level 4: started at
		/// 1000 ms and finished at 1250 ms gives "(250 ms)".
		/// </summary>
		private void ConnectTransport()
		{
			CamlStringBuilder message = new CamlStringBuilder();

			message.vQ("Executed connect: ");
			long started = ArrayHelper.CurrentTimeMillis();
			try
			{
				if (dataAccess == null)
				{
					dataAccess = CreateDataAccess();
				}
				dataAccess.Connect();
			}
			catch (Exception ex)
			{
				message.vQ(" Error: " + StringHelper.GetMessage(ex));
				WriteLog(message.ToString(), 0);
				WriteException(ex, 0);
				if (ex is CompileException)
				{
					throw;
				}
				// Unlike the other wrappers in this class, the new CompileException here has an
				// empty category.
				throw new CompileException("", ErrorFormatter.GetMessage(ex), ex);
			}

			long finished = ArrayHelper.CurrentTimeMillis();
			message.vQ("Success: (" + (finished - started) + " ms)");
			WriteLog(message.ToString(), 4);
		}

		/// <summary>
		/// Failures are logged at level 0 and then swallowed, so Close always goes on to
		/// ResetState.
		/// </summary>
		private void DisconnectTransport()
		{
			CamlStringBuilder message = new CamlStringBuilder();
			
			message.vQ("Executed sys_disconnect: ");
			long started = ArrayHelper.CurrentTimeMillis();
			try
			{
				IDataAccess access = GetDataAccess();
				access.Disconnect();
			}
			catch (Exception ex)
			{
				message.vQ(" Error: " + StringHelper.GetMessage(ex));
				WriteLog(message.ToString(), 0);
				WriteException(ex, 0);
				return;
			}
			long finished = ArrayHelper.CurrentTimeMillis();
			message.vQ("Success: (" + (finished - started) + " ms)");
			WriteLog(message.ToString(), 4);
		}

		/// <summary>
		/// allowcustomfunctions defaults to false and is handed to functionRegistry.Y on every
		/// open.
		/// </summary>
		private void ApplyCustomFunctionSetting()
		{
			functionRegistry.Y(this.GetBoolProperty("allowcustomfunctions", false));
		}

		/// <summary>
		/// Creation failures are only logged here, leaving dataAccess null so that ConnectTransport
		/// tries again and reports the error.
		/// </summary>
		private void EnsureDataAccess()
		{
			if (dataAccess == null)
			{
				try
				{
					dataAccess = CreateDataAccess();
				}
				catch (Exception ex)
				{
					WriteLog(StringHelper.GetMessage(ex), 1);
				}
			}
		}

		/// <summary>
		/// Three fallbacks are tried in order, each only while the dialect is still null: a type
		/// from propertyBag, then the Dialect option as an instance or as the one recognized name,
		/// then the parser's default dialect.
		/// </summary>
		private void InitializeDialect()
		{
			if (dialect == null)
			{
				try
				{
					Type dialectType = GetPropertyBag().GetValueType();
					if (dialectType != null)
					{
						dialect = (EvdeFen.Sql.Dialect)Activator.CreateInstance(dialectType);
					}
				}
				catch (Exception ex)
				{
					// This runs during construction, when no logger or logWriter exists yet, so
					// WriteLog writes nothing and a failure here goes unseen.
					WriteLog(StringHelper.GetMessage(ex), 1);
				}
			}

			if (dialect == null)
			{
				object configured = this.GetDbOptionObject(EvdeFen.Sql.DbOptions.Dialect);
				if (configured is EvdeFen.Sql.Dialect)
				{
					dialect = (EvdeFen.Sql.Dialect)configured;
				}
				else if (configured is string)
				{
					if (StringHelper.EqualsIgnoreCase("MySQL", (String)configured))
					{
						dialect = new EvdeFen.Sql.MySQLDialect();
					}
				}
			}

			if (dialect == null)
			{
				dialect = EvdeFen.Sql.SqlParser.GetDialectProcessor();
			}
		}
		/// <summary>
		/// Each extension is created in its own try block, so one failing extension does not stop
		/// the rest; failures are only logged.
		/// </summary>
		private void InitializeExtensions()
		{
			extensions = new ProviderExtensions();

			try
			{
				Type extensionType = (Type)this.GetDbOptionObject(EvdeFen.Sql.DbOptions.DataTypeExtensionClass);
				extensions.DataTypeExtension = extensionType == null ? null : (IDataTypeExtension)Activator.CreateInstance(extensionType);
			}
			catch (Exception ex)
			{
				WriteLog(StringHelper.GetMessage(ex), 1);
			}

			// The options extension is attached and initialized before it is published in
			// extensions, so until then GetDbOption reads ConfigAccess.v. The three lookups after
			// this block already go through the extension when one exists.
			try
			{
				Type extensionType = (Type)this.GetDbOptionObject(EvdeFen.Sql.DbOptions.ProviderOptionsExtensionClass);
				IProviderOptionsExtension optionsExtension = extensionType == null ? null : (IProviderOptionsExtension)Activator.CreateInstance(extensionType);
				if (optionsExtension != null)
				{
					AttachConnection(optionsExtension);
					optionsExtension.Initialize();
				}
				extensions.ProviderOptionsExtension = optionsExtension;
			}
			catch (Exception ex)
			{
				WriteLog(StringHelper.GetMessage(ex), 1);
			}

			try
			{
				// AttachConnection ignores a null resolver, so a missing FunctionResolverExtension
				// option simply leaves the slot null.
				Type extensionType = (Type)this.GetDbOptionObject(EvdeFen.Sql.DbOptions.FunctionResolverExtension);
				IFunctionResolver resolver = extensionType == null ? null : (IFunctionResolver)Activator.CreateInstance(extensionType);
				AttachConnection(resolver);
				extensions.FunctionResolverExtension = resolver;
			}
			catch (Exception ex)
			{
				WriteLog(StringHelper.GetMessage(ex), 1);
			}

			try
			{
				// The bulk-info and capability options are used only when they hold a Type; any
				// other value leaves the corresponding slot null.
				object configured = this.GetDbOptionObject(EvdeFen.Sql.DbOptions.ExternalBulkInfoColumns);
				if (configured is Type)
				{
					Type extensionType = (Type)configured;
					IBulkInfoColumns bulkInfo = extensionType == null ? null : (IBulkInfoColumns)Activator.CreateInstance(extensionType);
					AttachConnection(bulkInfo);
					extensions.BulkInfoColumns = bulkInfo;
				}
			}
			catch (Exception ex)
			{
				WriteLog(StringHelper.GetMessage(ex), 1);
			}

			try
			{
				object configured = this.GetDbOptionObject(EvdeFen.Sql.DbOptions.CustomizedCapabilities);
				if (configured is Type)
				{
					Type extensionType = (Type)configured;
					ITableCapabilities capabilities = extensionType == null ? null : (ITableCapabilities)Activator.CreateInstance(extensionType);
					AttachConnection(capabilities);
					extensions.CapabilitySettings = capabilities;
				}
			}
			catch (Exception ex)
			{
				WriteLog(StringHelper.GetMessage(ex), 1);
			}
		}

		/// <summary>
		/// Each mode changes only when its property is present; otherwise the field keeps its
		/// current value.
		/// </summary>
		private void LoadValueModes()
		{
			if (connectionProperties.ContainsKey("emptyvaluemode"))
			{
				emptyValueMode = NullHandlingMode.ParseEmptyMode((String)connectionProperties.e("emptyvaluemode"));
			}

			if (connectionProperties.ContainsKey("nullvaluemode"))
			{
				nullValueMode = NullHandlingMode.ParseNullMode((String)connectionProperties.e("nullvaluemode"));
			}
		}

		/// <summary>
		/// Runs only when no store exists; profileStore survives ResetState, so the store chosen at
		/// the first open is kept. A profile ending in ".APIP" wins over a location with that
		/// ending.
		/// </summary>
		private void LoadProfileStore()
		{
			if (profileStore == null)
			{
				string profile = GetConnectionProperty("profile");
				if (StringHelper.z(profile, ".APIP", true))
				{
					profileStore = new ApiProfileFile(profile);
				}
				else
				{
					string location = this.GetLocation();
					if (StringHelper.z(location, ".APIP", true))
					{
						profileStore = new ApiProfileFile(location);
					}
				}
			}
		}

		/// <summary>
		/// Parses the ProviderCapabilities property as comma-separated entries. Every capability
		/// starts enabled, and when the property is empty providerCapabilities stays null, which
		/// IsProviderCapability also treats as all enabled.
		/// </summary>
		private void LoadProviderCapabilities()
		{
			string configured = GetConnectionProperty("ProviderCapabilities");

			if (StringHelper.IsNullOrEmpty(configured)) return;

            Array capabilityValues = Enum.GetValues(typeof(ProviderCapability));
            // Flags are stored in Enum.GetValues order, one slot per enum value.
            bool[] enabled = new bool[capabilityValues.Length];

            for (int index = 0; index < enabled.Length; index++)
            {
                enabled[index] = true;
            }
            ConnectionStringParser parser = new ConnectionStringParser(configured);
            parser.b(',');
            parser.r(true);

            ParsedSettings entry;
            while ((entry = parser.G()) != null)
            {
				for (int index = 0; index < capabilityValues.Length; index++)
				{
					if (StringHelper.G(entry.E, 5, Enum.GetName(typeof(ProviderCapability), capabilityValues.GetValue(index)), 0))
					{
						// On the first enum name that StringHelper.G matches with entry.E, the
						// flag is set from entry.M: a null value or "true" in any case enables it,
						// and any other text disables it. Entries that match no name change
						// nothing.
						enabled[index] = entry.M == null || StringHelper.EqualsIgnoreCase("true", entry.M);
						break;
					}
				}
			}

			providerCapabilities = new ProviderCapabilities(enabled);
		}

		/// <summary>
		/// With the CacheKeyProperties option set, a name counts when its lowercase form occurs
		/// anywhere in the option text. Without it, every name except the four defaults counts.
		/// </summary>
		private bool IsCacheKeyProperty(string name)
		{
			bool isKey = false;
			string cacheKeyProperties = this.GetDbOptionString(EvdeFen.Sql.DbOptions.CacheKeyProperties);
			if (!StringHelper.IsNullOrEmpty(cacheKeyProperties))
			{
				// This is a substring search, not a list match: with the option "location,user",
				// both "user" and "loc" count as cache keys.
				if (cacheKeyProperties.IndexOf(name.ToLower()) != -1)
				{
					isKey = true;
				}
			}
			else
			{
				if (!IsDefaultCacheKeyProperty(name))
				{
					isKey = true;
				}
			}
			return isKey;
		}

		/// <summary>
		/// Concatenates the columns of every table in the map. A column whose name and alias
		/// already appear raises an error, so two tables sharing a column name cannot be merged.
		/// </summary>
		private ColumnResolver MergeAllColumns(StringDictionary<string, ColumnResolver> columnsByTable)
		{
			ColumnResolver merged = new ColumnResolver();
			KeyEnumerator keys = columnsByTable.b();
			while (keys.Dn())
			{
				string key = keys.DS().ToString();
				ColumnResolver tableColumns = columnsByTable.e(key);
				for (int index = 0; index < tableColumns.e(); index++)
				{
					EvdeFen.Sql.ColumnInfo column = tableColumns.e(index);
					if (!merged.b(column.GetColumnName(), column.GetColumnAlias()))
					{
						merged.Y(column);
					}
					else
					{
						throw new ErrorFormatter(ErrorFactory2.Format("The column name [{0}] already exists.", column.GetColumnName()));
					}
				}
			}

			return merged;
		}

		/// <summary>
		/// Resolves the select list of a subquery or WITH table into columns, using columns already
		/// collected for its source tables. Columns that cannot be found are skipped without error.
		/// </summary>
		private ColumnResolver ResolveSelectColumns(EvdeFen.Sql.SqlStatement statement, StringDictionary<string, ColumnResolver> columnsByTable)
		{
			ColumnResolver result = new ColumnResolver();
			SqlCollection<EvdeFen.Sql.SqlColumn> columns = statement.GetColumns();
			foreach (EvdeFen.Sql.SqlColumn column in columns)
			{
				// A wildcard replaces the result built so far instead of appending to it. An
				// unqualified wildcard uses the statement's table when it is in the map, or
				// otherwise every table merged together.
				if (column is SqlWildcardColumn)
				{
					SqlTable table = column.GetTable();
					if (table == null)
					{
						String tableName = statement.GetTableName();
						if (!columnsByTable.ContainsKey(tableName.ToLower()))
						{
							result = this.MergeAllColumns(columnsByTable);
						}
						else
						{
							result = columnsByTable.e(tableName.ToLower());
						}
					}
					else if (columnsByTable.ContainsKey(table.GetName().ToLower()))
					{
						result = columnsByTable.e(table.GetName().ToLower());
					}
				}
				else
				{
					// An unqualified column is looked up in the statement's own table. A qualified
					// one is first mapped through GetResolvedTableName and GetResolvedColumn
					// before the lookup.
					SqlTable table = column.GetTable();
					if (table == null)
					{
						SqlTable statementTable = statement.GetTable();
						if (statementTable != null && columnsByTable.ContainsKey(statementTable.GetName().ToLower()))
						{
							ColumnResolver tableColumns = columnsByTable.e(statementTable.GetName().ToLower());
							if (tableColumns.b(column.GetColumnName(), column.GetAlias()))
							{
								result.Y(tableColumns.X(column.GetColumnName(), column.GetAlias()));
							}
						}
					}
					else
					{
						string resolvedName = statement.GetResolvedTableName(table.GetName());
						if (columnsByTable.ContainsKey(resolvedName.ToLower()))
						{
							ColumnResolver tableColumns = columnsByTable.e(resolvedName.ToLower());
							if (tableColumns.b(statement.GetResolvedColumn(table.GetName(), column.GetColumnName()).GetColumnName(), column.GetAlias()))
							{
								result.Y(tableColumns.X(statement.GetResolvedColumn(table.GetName(), column.GetColumnName()).GetColumnName(), column.GetAlias()));
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Fills the map with columns for every table a statement reads. WITH tables are handled
		/// first, so later references to them find their columns under the lowercased valid name.
		/// </summary>
		private void CollectStatementColumns(EvdeFen.Sql.SqlStatement statement, StringDictionary<string, ColumnResolver> columnsByTable)
		{
			if (statement.GetWithClause() != null)
			{
				foreach (SqlTable withTable in statement.GetWithClause())
				{
					if (withTable.GetQuery() != null)
					{
						CollectStatementColumns((EvdeFen.Sql.SqlStatement)withTable.GetQuery(), columnsByTable);
						columnsByTable.O(withTable.GetValidName().ToLower(), ResolveSelectColumns((EvdeFen.Sql.SqlStatement)withTable.GetQuery(), columnsByTable));
					}
				}
			}

			// A statement counts as joined when it lists more than one FROM table or has any join.
			// Joined tables then get their columns through ToJoinColumns.
			bool hasJoins = false;
			SqlCollection<SqlJoin> joins = null;
			SqlCollection<SqlTable> tables = null;
			if (statement is SqlQueryStatement)
			{
				joins = ((SqlQueryStatement)statement).GetJoins();
				if (statement is SqlSelectStatement)
				{
					tables = ((SqlSelectStatement)statement).GetTables();
				}
			}
			if ((tables != null && tables.Size() > 1) || (joins != null && joins.Size() > 0))
			{
				hasJoins = true;
			}

			if (joins != null)
			{
				foreach (SqlJoin join in joins)
				{
					if (join.GetTable() != null)
					{
						CollectTableColumns(join.GetTable(), columnsByTable, hasJoins);
					}
				}
			}

			if (tables != null)
			{
				foreach (SqlTable table in tables)
				{
					CollectTableColumns(table, columnsByTable, hasJoins);
				}
			}

			if (statement.GetTable() != null)
			{
				CollectTableColumns(statement.GetTable(), columnsByTable, hasJoins);
			}
		}

		/// <summary>
		/// Adds one table's columns to the map, following subqueries, nested joins and join chains.
		/// Table-valued functions and unnamed tables are not queried.
		/// </summary>
		private void CollectTableColumns(EvdeFen.Sql.SqlTable table, StringDictionary<string, ColumnResolver> columnsByTable, bool hasJoins)
		{
			// Because a subquery's columns are stored under the same lowercased valid name that
			// the named-table branch below checks, that branch finds the key and does not query
			// metadata for the subquery.
			if (table.GetQuery() != null)
			{
				CollectStatementColumns((EvdeFen.Sql.SqlStatement)table.GetQuery(), columnsByTable);
				columnsByTable.O(table.GetValidName().ToLower(), ResolveSelectColumns((EvdeFen.Sql.SqlStatement)table.GetQuery(), columnsByTable));
			}

			if (table.GetNestedJoin() != null)
			{
				SqlTable nestedTable = table.GetNestedJoin();
				if (nestedTable != null)
				{
					CollectTableColumns(nestedTable, columnsByTable, hasJoins);
				}
			}
			else
			{
				if (table.GetJoin() != null)
				{
					SqlTable joinedTable = table.GetJoin().GetTable();
					if (joinedTable != null)
					{
						CollectTableColumns(joinedTable, columnsByTable, hasJoins);
					}
				}

				// Only the first occurrence of a table name queries metadata; later occurrences
				// reuse the stored columns.
				if (table.GetTableValueFunction() == null)
				{
					if (!StringHelper.IsNullOrEmpty(table.GetName()))
					{
						string key = table.GetValidName().ToLower();
						if (!columnsByTable.ContainsKey(key))
						{
							string pseudoColumns = GetConnectionProperty("PseudoColumns");
							ColumnQueryOptions options = new ColumnQueryOptions();
							options.e = true;
							options.X = false;
							options.v = true;
							if (this.GetBoolProperty("ShowAPICallColumn", false))
							{
								options.B = true;
							}

							ColumnResolver tableColumns = new ColumnResolver(ListColumnInfos(table.GetCatalog(), table.GetSchema(), table.GetName(), options)).l(table.GetName(), false, pseudoColumns);
							// In joined statements the columns are rebuilt as nullable, non-key
							// and reference-free, with ordinals renumbered from 0.
							if (hasJoins)
							{
								tableColumns = ToJoinColumns(tableColumns);
							}
							columnsByTable.O(key, tableColumns);
						}
					}
				}
			}
		}

		/// <summary>
		/// Only objects implementing ISupportConnection receive this connection; null and other
		/// objects are ignored.
		/// </summary>
		private void AttachConnection(object target)
		{
			if (target is ISupportConnection)
			{
				ISupportConnection supportConnection = (ISupportConnection)target;
				supportConnection.SetConnection(this);
			}
		}

		internal TableInfo[] ListTableInfos(string catalog, string schema, string table, ListingOptions options)
		{
			return this.ListTableInfosFiltered(catalog, schema, table, options, null);
		}

		/// <summary>
		/// Lists tables in two ways. With "Tables" in QueryFullMetadata, everything is fetched and
		/// every non-zero restriction is applied afterwards. Otherwise restrictions whose w is 1
		/// are passed to the access layer as filters, and pattern restrictions are applied to the
		/// result.
		/// </summary>
		internal TableInfo[] ListTableInfosFiltered(string catalog, string schema, string table, ListingOptions options, string[] tableTypes)
		{
			IDataAccess access = GetMetadataAccess();

			Restriction catalogRestriction = Restriction.G(catalog, "CatalogName");
			Restriction schemaRestriction = Restriction.G(schema, "SchemaName");
			Restriction tableRestriction = Restriction.G(table, "TableName");

			TableInfoList tables = new TableInfoList();
			ValueList<Restriction> restrictions = new ValueList<Restriction>();
			// A null QueryFullMetadata option is fine here, because IndexOfIgnoreCase returns -1
			// for a null array.
			if (IndexOfIgnoreCase((string[])GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Tables") > -1)
			{
				tables.m(access.GetTables(null, null, null));
				if (catalogRestriction.w != 0)
				{
					restrictions.Add(catalogRestriction);
				}
				if (schemaRestriction.w != 0)
				{
					restrictions.Add(schemaRestriction);
				}
				if (tableRestriction.w != 0)
				{
					restrictions.Add(tableRestriction);
				}
			}
			else
			{
				// The table name is passed down only when SupportsMetadataTableExactFilter is set;
				// otherwise it is always filtered afterwards through the table restriction added
				// below.
				string catalogFilter = catalogRestriction.w == 1 ? catalog : null;
				string schemaFilter = schemaRestriction.w == 1 ? schema : null;

				string tableFilter = null;
				if (ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMetadataTableExactFilter, false))
				{
					tableFilter = tableRestriction.w == 1 ? table : null;
				}

				// With y set, the access layer is called once per scope from ListSchemaScopes.
				// Access layers that implement ITableTypeLister also receive the table types.
				if (options.y)
				{
					ValueList<EvdeFen.Sql.SchemaInfo> schemas = ListSchemaScopes(catalogFilter, schemaFilter);
					using (ColumnEnumerator<EvdeFen.Sql.SchemaInfo> schemaEnumerator = schemas.b())
					{
						while (schemaEnumerator.MoveNext())
						{
							EvdeFen.Sql.SchemaInfo schemaInfo = schemaEnumerator.get_Current();

							if (access is ITableTypeLister) 
							{
								tables.m(((ITableTypeLister)access).ListTablesLogged(schemaInfo.GetCatalogName(), schemaInfo.GetSchemaName(), tableFilter, tableTypes));
							}
							else
							{
								tables.m(access.GetTables(schemaInfo.GetCatalogName(), schemaInfo.GetSchemaName(), tableFilter));
							}
						}
					}
				}
				else
				{
					if (access is ITableTypeLister) 
					{
						tables.m(((ITableTypeLister)access).ListTablesLogged(catalogFilter, schemaFilter, tableFilter, tableTypes));
					}
					else
					{
						tables.m(access.GetTables(catalogFilter, schemaFilter, tableFilter));
					}
				}

				if (IsPatternRestriction(catalogRestriction))
				{
					restrictions.Add(catalogRestriction);
				}
				if (IsPatternRestriction(schemaRestriction))
				{
					restrictions.Add(schemaRestriction);
				}
				if (tableFilter == null)
				{
					restrictions.Add(tableRestriction);
				}
			}

			if (!options.I)
			{
				restrictions.Add(new Restriction(1001, null, "TableName"));
			}
			tables.s(restrictions);
			if (options.x)
			{
				tables.G();
			}
			return tables.ToArray();
		}

		/// <summary>
		/// Follows the same two ways as ListTableInfosFiltered but always calls GetViews and takes
		/// no table types. QueryFullMetadata must contain "Views" for the fetch-everything way.
		/// </summary>
		internal TableInfo[] ListViewInfos(string catalog, string schema, string view, ListingOptions options)
		{
			IDataAccess access = GetMetadataAccess();

			Restriction catalogRestriction = Restriction.G(catalog, "CatalogName");
			Restriction schemaRestriction = Restriction.G(schema, "SchemaName");
			Restriction tableRestriction = Restriction.G(view, "TableName");

			TableInfoList views = new TableInfoList();
			ValueList<Restriction> restrictions = new ValueList<Restriction>();
			if (IndexOfIgnoreCase((string[])GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Views") > -1)
			{
				views.m(access.GetViews(null, null, null));
				if (catalogRestriction.w != 0)
				{
					restrictions.Add(catalogRestriction);
				}
				if (schemaRestriction.w != 0)
				{
					restrictions.Add(schemaRestriction);
				}
				if (tableRestriction.w != 0)
				{
					restrictions.Add(tableRestriction);
				}
			}
			else
			{
				String catalogFilter = catalogRestriction.w == 1 ? catalog : null;
				String schemaFilter = schemaRestriction.w == 1 ? schema : null;

				String viewFilter = null;
				if (ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMetadataTableExactFilter, false))
				{
					viewFilter = tableRestriction.w == 1 ? view : null;
				}

				if (options.y)
				{
					ValueList<EvdeFen.Sql.SchemaInfo> schemas = ListSchemaScopes(catalogFilter, schemaFilter);
					using (ColumnEnumerator<EvdeFen.Sql.SchemaInfo> schemaEnumerator = schemas.b())
					{
						while (schemaEnumerator.MoveNext())
						{
							EvdeFen.Sql.SchemaInfo schemaInfo = schemaEnumerator.get_Current();
							views.m(access.GetViews(schemaInfo.GetCatalogName(), schemaInfo.GetSchemaName(), viewFilter));
						}
					}
				}
				else
				{
					views.m(access.GetViews(catalogFilter, schemaFilter, viewFilter));
				}

				if (IsPatternRestriction(catalogRestriction))
				{
					restrictions.Add(catalogRestriction);
				}
				if (IsPatternRestriction(schemaRestriction))
				{
					restrictions.Add(schemaRestriction);
				}
				if (viewFilter == null)
				{
					restrictions.Add(tableRestriction);
				}
			}

			if (!options.I)
			{
				restrictions.Add(new Restriction(1001, null, "TableName"));
			}
			views.s(restrictions);
			if (options.x)
			{
				views.G();
			}
			return views.ToArray();
		}

		/// <summary>
		/// Gathers column metadata and applies restrictions. The resulting list must not be empty
		/// when a table is named, or a ConnectionException is raised.
		/// </summary>
		internal ColumnInfo[] ListColumnInfos(string catalog, string schema, string table, ColumnQueryOptions options)
		{
			IDataAccess access;
			// Tables whose names start with "sys_" are served by MetadataDataAccess, which
			// receives the raw arguments; only the 1001 and 1002 restrictions may be applied to
			// its results.
			if (table != null && table.ToLower().StartsWith("sys_"))
			{
				access = new MetadataDataAccess(this);
			}
			else
			{
				access = GetMetadataAccess();
			}
			Restriction catalogRestriction = Restriction.G(catalog, "CatalogName");
			Restriction schemaRestriction = Restriction.G(schema, "SchemaName");
			Restriction tableRestriction = Restriction.G(table, "TableName");

			ColumnResolver columns = new ColumnResolver();
			ValueList<Restriction> restrictions = new ValueList<Restriction>();
			if (access is MetadataDataAccess)
			{
				columns.m(access.GetColumns(catalog, schema, table));
			}
			else if (IndexOfIgnoreCase((string[])GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Columns") > -1)
			{
				columns.m(access.GetColumns(null, null, null));

				if (catalogRestriction.w != 0)
				{
					restrictions.Add(catalogRestriction);
				}
				if (schemaRestriction.w != 0)
				{
					restrictions.Add(schemaRestriction);
				}
				if (tableRestriction.w != 0)
				{
					restrictions.Add(tableRestriction);
				}
			}
			else
			{
				string catalogFilter = catalogRestriction.w == 1 ? catalog : null;
				string schemaFilter = schemaRestriction.w == 1 ? schema : null;
				string tableFilter = tableRestriction.w == 1 ? table : null;

				if (tableFilter != null || !options.e || !GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true))
				{
					columns.m(access.GetColumns(catalogFilter, schemaFilter, tableFilter));
				}
				else
				{
					ListingOptions listingOptions = new ListingOptions();
					listingOptions.y = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
					listingOptions.I = options.X;
					listingOptions.x = false;
					EvdeFen.Sql.TableInfo[] tables = ListTableInfos(catalogFilter, schemaFilter, tableFilter, listingOptions);
					EvdeFen.Sql.TableInfo[] views = ListViewInfos(catalogFilter, schemaFilter, tableFilter, listingOptions);
					int tableCount = tables == null ? 0 : tables.Length;
					int viewCount = views == null ? 0 : views.Length;
					for (int index = 0, total = tableCount + viewCount; index < total; index++)
					{
						EvdeFen.Sql.TableInfo tableInfo = (index < tableCount) ? tables[index] : views[index - tableCount];
						columns.m(access.GetColumns(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName()));
					}
				}

				if (IsPatternRestriction(catalogRestriction))
				{
					restrictions.Add(catalogRestriction);
				}
				if (IsPatternRestriction(schemaRestriction))
				{
					restrictions.Add(schemaRestriction);
				}
				if (IsPatternRestriction(tableRestriction))
				{
					restrictions.Add(tableRestriction);
				}
			}

			if (!options.X)
			{
				restrictions.Add(new Restriction(1001, null, "TableName"));
			}
			if (!options.v)
			{
				restrictions.Add(new Restriction(1002, null, "TableName"));
			}

			columns.s(restrictions);

			// With B set, the extension columns whose table name is empty are appended after the
			// last column, copying its catalog, schema and table and numbering their ordinals
			// upward from its ordinal.
			if (options.B && columns.e() > 0)
			{
				ColumnResolver extensionColumns = GetApiCallColumns();
				if (extensionColumns != null)
				{
					EvdeFen.Sql.ColumnInfo lastColumn = columns.e(columns.e() - 1);
					int ordinal = lastColumn.GetOrdinal();
					for (int index = 0; index < extensionColumns.e(); index++)
					{
						EvdeFen.Sql.ColumnInfo extensionColumn = extensionColumns.e(index);
						if (StringHelper.IsNullOrEmpty(extensionColumn.GetTableName()) || (!StringHelper.IsNullOrEmpty(table) && StringHelper.EqualsIgnoreCase(table, extensionColumn.GetColumnName())))
						{
							columns.Y(ColumnInfo.CreateFrom(extensionColumn, ordinal++, lastColumn.GetCatalogName(), lastColumn.GetSchemaName(), lastColumn.GetTableName(), lastColumn.GetTableAlias(), extensionColumn.GetColumnName(), extensionColumn.GetColumnAlias(), extensionColumn.GetDataType(), extensionColumn.GetBinaryDataType(), extensionColumn.GetColumnSize(), extensionColumn.GetPrecision(), extensionColumn.GetScale(), extensionColumn.GetIsDbGenerated(), extensionColumn.GetIsOwnedByDB(), extensionColumn.GetIsHidden(), extensionColumn.GetIsNullable(), extensionColumn.GetIsReadonly(), extensionColumn.GetIsKey(), extensionColumn.GetIsAutoIncrement(), extensionColumn.GetDescription(), extensionColumn.GetReference()));
						}
					}
				}
			}

			// The check comes after restrictions are applied, so a table that exists but whose
			// columns are all filtered out is also reported as unretrievable.
			if (table != null && columns.e() == 0)
			{
				throw ErrorFactory2.Create("ConnectionException", "Unable to retrieve columns for table [{0}].", table == null ? "<NULL>" : table);
			}

			return columns.W();
		}

		/// <summary>
		/// Prefers foreign keys from a relational access layer. When it returns null, keyType 2
		/// builds the list by matching this table's key columns against every table's references;
		/// any other keyType parses this table's own column references.
		/// </summary>
		internal EvdeFen.Sql.ForeignKeyInfo[] ListForeignKeys(string catalog, string schema, string table, int keyType)
		{
			IDataAccess access = GetMetadataAccess();

			EvdeFen.Sql.ForeignKeyInfo[] foreignKeys = null;
			if (access is EvdeFen.Sql.IRelationalDataAccess)
			{
				foreignKeys = ((EvdeFen.Sql.IRelationalDataAccess)access).GetForeignKeys(catalog, schema, table, keyType);
			}

			if (foreignKeys != null)
			{
				return foreignKeys;
			}
			else if (2 == keyType)
			{
				// This path queries the columns of every table in the catalog and schema, so its
				// cost grows with the number of tables.
				EvdeFen.Sql.ColumnInfo[] keyColumns = GetKeyColumns(catalog, schema, table);
				EvdeFen.Sql.TableInfo[] tables = GetTables(catalog, schema, null);
				ForeignKeyList allKeys = new ForeignKeyList();
				foreach (EvdeFen.Sql.TableInfo tableInfo in tables)
				{
					allKeys.m(GetReferencedForeignKeys(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName()));
				}
				ForeignKeyInfo[] candidates = allKeys.m();
				ForeignKeyList exportedKeys = new ForeignKeyList();
				foreach (EvdeFen.Sql.ColumnInfo keyColumn in keyColumns)
				{
					foreach (EvdeFen.Sql.ForeignKeyInfo candidate in candidates)
					{
						if (StringHelper.EqualsIgnoreCase(keyColumn.GetColumnName(), candidate.GetPkColumnName()) && StringHelper.EqualsIgnoreCase(keyColumn.GetTableName(), candidate.GetPkTableName()))
						{
							exportedKeys.Y(candidate);
						}
					}
				}
				return exportedKeys.m();
			}
			else
			{
				return GetReferencedForeignKeys(catalog, schema, table);
			}
		}

		/// <summary>
		/// Lists procedures; e chooses one call per schema scope over a single call. The procedure
		/// name is never passed down, so the procedure restriction is always applied after
		/// fetching.
		/// </summary>
		internal EvdeFen.Sql.SpInfo[] ListProcedureInfos(string catalog, string schema, string procedure, ProcedureOptions options)
		{
			IDataAccess access = GetMetadataAccess();

			Restriction catalogRestriction = Restriction.G(catalog, "CatalogName");
			Restriction schemaRestriction = Restriction.G(schema, "SchemaName");
			Restriction procedureRestriction = Restriction.G(procedure, "ProcedureName");

			StoredProcedureList procedures = new StoredProcedureList();
			ValueList<Restriction> restrictions = new ValueList<Restriction>();
			if (IndexOfIgnoreCase((string[])GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Procedures") > -1)
			{
				procedures.m(access.GetProcedures(null, null, null));
				if (catalogRestriction.w != 0)
				{
					restrictions.Add(catalogRestriction);
				}
				if (schemaRestriction.w != 0)
				{
					restrictions.Add(schemaRestriction);
				}
				if (procedureRestriction.w != 0)
				{
					restrictions.Add(procedureRestriction);
				}
			}
			else
			{
				string catalogFilter = catalogRestriction.w == 1 ? catalog : null;
				string schemaFilter = schemaRestriction.w == 1 ? schema : null;
				// procedureFilter stays null, so the access layer always returns every procedure
				// in each scope.
				string procedureFilter = null;

				if (options.e)
				{
					ValueList<EvdeFen.Sql.SchemaInfo> schemas = ListSchemaScopes(catalogFilter, schemaFilter);
					using (ColumnEnumerator<EvdeFen.Sql.SchemaInfo> schemaEnumerator = schemas.b())
					{
						while (schemaEnumerator.MoveNext())
						{
							EvdeFen.Sql.SchemaInfo schemaInfo = schemaEnumerator.get_Current();
							procedures.m(access.GetProcedures(schemaInfo.GetCatalogName(), schemaInfo.GetSchemaName(), procedureFilter));
						}
					}
				}
				else
				{
					procedures.m(access.GetProcedures(catalogFilter, schemaFilter, procedureFilter));
				}

				if (IsPatternRestriction(catalogRestriction))
				{
					restrictions.Add(catalogRestriction);
				}
				if (IsPatternRestriction(schemaRestriction))
				{
					restrictions.Add(schemaRestriction);
				}
				restrictions.Add(procedureRestriction);
			}

			if (!options.X)
			{
				restrictions.Add(new Restriction(1001, null, "ProcedureName"));
			}
			procedures.s(restrictions);
			if (options.v)
			{
				((ObjectListBase<EvdeFen.Sql.SpInfo>)procedures).G();
			}
			return procedures.GetAllProcedures();
		}

		/// <summary>
		/// Lists procedure parameters. With Y set and no exact procedure filter, procedures are
		/// listed first, with ExpandCatalogSchemas, h as their X flag and no sorting, and each
		/// procedure's parameters are fetched separately.
		/// </summary>
		internal EvdeFen.Sql.SpParameterInfo[] ListProcedureParameterInfos(string catalog, string schema, string procedure, ProcedureParameterOptions options)
		{
			IDataAccess access = GetMetadataAccess();

			Restriction catalogRestriction = Restriction.G(catalog, "CatalogName");
			Restriction schemaRestriction = Restriction.G(schema, "SchemaName");
			Restriction procedureRestriction = Restriction.G(procedure, "ProcedureName");

			StoredProcedureParameterList parameters = new StoredProcedureParameterList();
			ValueList<Restriction> restrictions = new ValueList<Restriction>();
			if (IndexOfIgnoreCase((string[])GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "SPParameters") > -1)
			{
				parameters.m(access.GetProcedureParameters(null, null, null));
				if (catalogRestriction.w != 0)
				{
					restrictions.Add(catalogRestriction);
				}
				if (schemaRestriction.w != 0)
				{
					restrictions.Add(schemaRestriction);
				}
				if (procedureRestriction.w != 0)
				{
					restrictions.Add(procedureRestriction);
				}
			}
			else
			{
				String catalogFilter = catalogRestriction.w == 1 ? catalog : null;
				String schemaFilter = schemaRestriction.w == 1 ? schema : null;
				String procedureFilter = procedureRestriction.w == 1 ? procedure : null;

				if (procedureFilter == null && options.Y)
				{
					ProcedureOptions procedureOptions = new ProcedureOptions();
					procedureOptions.e = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
					procedureOptions.X = options.h;
					procedureOptions.v = false;
					EvdeFen.Sql.SpInfo[] procedures = ListProcedureInfos(catalogFilter, schemaFilter, procedureFilter, procedureOptions);
					if (procedures != null)
					{
						foreach (EvdeFen.Sql.SpInfo procedureInfo in procedures)
						{
							parameters.m(access.GetProcedureParameters(procedureInfo.GetCatalogName(), procedureInfo.GetSchemaName(), procedureInfo.GetProcedureName()));
						}
					}
				}
				else
				{
					parameters.m(access.GetProcedureParameters(catalogFilter, schemaFilter, procedureFilter));
				}

				if (IsPatternRestriction(catalogRestriction))
				{
					restrictions.Add(catalogRestriction);
				}
				if (IsPatternRestriction(schemaRestriction))
				{
					restrictions.Add(schemaRestriction);
				}
				if (IsPatternRestriction(procedureRestriction))
				{
					restrictions.Add(procedureRestriction);
				}
			}

			// With w false, the Direction restriction is built from "!6" and added only if it
			// counts as a pattern.
			if (!options.w)
			{
				Restriction directionRestriction = Restriction.G("!6", "Direction");
				if (IsPatternRestriction(directionRestriction))
				{
					restrictions.Add(directionRestriction);
				}
			}

			parameters.s(restrictions);
			return parameters.GetParameters();
		}

		/// <summary>
		/// Builds the index list. When the provider does not support indexes, one primary-key entry
		/// per key column is created first, named after the upper-cased table: table "Orders" with
		/// key Id gives "ORDERS_PRIMARYKEY".
		/// </summary>
		internal IndexInfo[] ListIndexInfos(string catalog, string schema, string table, IndexOptions options)
		{
			Restriction catalogRestriction = Restriction.G(catalog, "CatalogName");
			Restriction schemaRestriction = Restriction.G(schema, "SchemaName");
			Restriction tableRestriction = Restriction.G(table, "TableName");

			string catalogFilter = catalogRestriction.w == 1 ? catalog : null;
			string schemaFilter = schemaRestriction.w == 1 ? schema : null;
			string tableFilter = tableRestriction.w == 1 ? table : null;

			IndexCollection indexes = new IndexCollection();
			ValueList<Restriction> restrictions = new ValueList<Restriction>();

			bool providerSupportsIndexes = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportIndexInProvider, false);

			// Synthetic entries are added before the access-layer indexes, so when both describe
			// the same column, the synthetic one is kept.
			if (!providerSupportsIndexes)
			{
				ColumnQueryOptions columnOptions = new ColumnQueryOptions();
				columnOptions.e = true;
				columnOptions.X = options.M;
				columnOptions.v = true;
				EvdeFen.Sql.ColumnInfo[] columns = ListColumnInfos(catalogFilter, schemaFilter, tableFilter, columnOptions);
				for (int index = 0, count = columns.Length; index < count; index++)
				{
					EvdeFen.Sql.ColumnInfo column = columns[index];
					if (column.GetIsKey())
					{
						indexes.Y(new EvdeFen.Sql.IndexInfo(column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableName().ToUpper() + "_PRIMARYKEY", column.GetColumnName(), true, true, (short)3, "A", column.GetOrdinal(), null));
					}
				}
			}

			try
			{
				IDataAccess access = GetMetadataAccess();

				if (tableFilter == null && options.s)
				{
					ListingOptions listingOptions = new ListingOptions();
					listingOptions.y = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
					listingOptions.I = false;
					listingOptions.x = false;
					EvdeFen.Sql.TableInfo[] tables = ListTableInfos(catalogFilter, schemaFilter, tableFilter, listingOptions);
					EvdeFen.Sql.TableInfo[] views = ListViewInfos(catalogFilter, schemaFilter, tableFilter, listingOptions);
					int tableCount = (tables == null) ? 0 : (tables.Length);
					int viewCount = (views == null) ? 0 : views.Length;
					for (int index = 0, total = tableCount + viewCount; index < total; index++)
					{
						EvdeFen.Sql.TableInfo tableInfo = index < tableCount ? tables[index] : views[index - tableCount];
						EvdeFen.Sql.IndexInfo[] tableIndexes = access.GetIndexes(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName());
						foreach (EvdeFen.Sql.IndexInfo indexInfo in tableIndexes)
						{
							// An index is added only when no entry yet exists for its catalog,
							// schema, table and column, so only one index per column is kept.
							if (indexes.r(indexInfo.GetCatalogName(), indexInfo.GetSchemaName(), indexInfo.GetTableName(), indexInfo.GetColumnName()) < 0)
							{
								indexes.Y(indexInfo);
							}
						}
					}
				}
				else
				{
					EvdeFen.Sql.IndexInfo[] tableIndexes = access.GetIndexes(catalogFilter, schemaFilter, tableFilter);
					foreach (EvdeFen.Sql.IndexInfo indexInfo in tableIndexes)
					{
						if (indexes.r(indexInfo.GetCatalogName(), indexInfo.GetSchemaName(), indexInfo.GetTableName(), indexInfo.GetColumnName()) < 0)
						{
							indexes.Y(indexInfo);
						}
					}
				}
			}
			catch (MetadataNotSupportedException)
			{
			}

			// A provider that supports indexes but returns none falls back to the same key-column
			// entries. A MetadataNotSupportedException above is ignored and leads to this fallback
			// as well.
			if (providerSupportsIndexes && indexes.e() == 0)
			{
				ColumnQueryOptions columnOptions = new ColumnQueryOptions();
				columnOptions.e = true;
				columnOptions.X = options.M;
				columnOptions.v = true;
				EvdeFen.Sql.ColumnInfo[] columns = ListColumnInfos(catalogFilter, schemaFilter, tableFilter, columnOptions);
				for (int index = 0, count = columns.Length; index < count; index++)
				{
					EvdeFen.Sql.ColumnInfo column = columns[index];
					if (column.GetIsKey())
					{
						indexes.Y(new EvdeFen.Sql.IndexInfo(column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableName().ToUpper() + "_PRIMARYKEY", column.GetColumnName(), true, true, (short)3, "A", column.GetOrdinal(), null));
					}
				}
			}

			if (IsPatternRestriction(catalogRestriction))
			{
				restrictions.Add(catalogRestriction);
			}
			if (IsPatternRestriction(schemaRestriction))
			{
				restrictions.Add(schemaRestriction);
			}
			if (IsPatternRestriction(tableRestriction))
			{
				restrictions.Add(tableRestriction);
			}

			indexes.s(restrictions);
			if (options.f)
			{
				indexes.G();
			}
			EvdeFen.Sql.IndexInfo[] result = indexes.c();
			return result;
		}

		/// <summary>
		/// Works out which catalog and schema pairs a per-scope listing must query. In
		/// multi-catalog or multi-schema mode a missing catalog or schema is first taken from the
		/// connection properties.
		/// </summary>
		private ValueList<EvdeFen.Sql.SchemaInfo> ListSchemaScopes(string catalog, string schema)
		{
			EvdeFen.Sql.CatalogInfo[] catalogs = null;
			ValueList<EvdeFen.Sql.SchemaInfo> scopes = new ValueList<EvdeFen.Sql.SchemaInfo>();

			bool multipleCatalogs = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
			bool multipleSchemas = GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);

			// An empty branch means nothing changes: the catalog argument is kept in
			// single-catalog mode or when the caller gave one.
			if (!multipleCatalogs || catalog != null)
			{}
			else if (!StringHelper.IsNullOrEmpty(GetConnectionProperty(this.GetDbOptionString(EvdeFen.Sql.DbOptions.CatalogProperty))))
			{
				catalog = GetConnectionProperty(this.GetDbOptionString(EvdeFen.Sql.DbOptions.CatalogProperty));
			}
			else if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("catalog")))
			{
				catalog = GetConnectionProperty("catalog");
			}

			if (!multipleSchemas || schema != null)
			{}
			else if (!StringHelper.IsNullOrEmpty(GetConnectionProperty(this.GetDbOptionString(EvdeFen.Sql.DbOptions.SchemaProperty))))
			{
				schema = GetConnectionProperty(this.GetDbOptionString(EvdeFen.Sql.DbOptions.SchemaProperty));
			}
			else if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("schema")))
			{
				schema = GetConnectionProperty("schema");
			}

			try
			{
				// In full multi mode each catalog is expanded through ListSchemas when no schema
				// is known; otherwise the known schema is paired with every catalog. In single
				// mode the result is the one given pair, which may hold nulls.
				if (multipleCatalogs && multipleSchemas)
				{
					EvdeFen.Sql.CatalogInfo[] selectedCatalogs;
					if (catalog != null)
					{
						selectedCatalogs = new EvdeFen.Sql.CatalogInfo[] { new EvdeFen.Sql.CatalogInfo(catalog, null) };
					}
					else
					{
						selectedCatalogs = ListCatalogs();
					}
					catalogs = selectedCatalogs;

					if (catalogs != null && catalogs.Length > 0)
					{
						if (schema == null)
						{
							foreach (EvdeFen.Sql.CatalogInfo catalogInfo in catalogs)
							{
								EvdeFen.Sql.SchemaInfo[] schemas = ListSchemas(catalogInfo.GetCatalogName());
								if (schemas != null)
								{
									foreach (EvdeFen.Sql.SchemaInfo schemaInfo in schemas)
									{
										scopes.Add(schemaInfo);
									}
								}
							}
						}
						else
						{
							foreach (CatalogInfo catalogInfo in catalogs)
							{
								scopes.Add(new SchemaInfo(catalogInfo.GetCatalogName(), schema, null));
							}
						}
					}
				}
				else if (multipleCatalogs || multipleSchemas)
				{
					// With only multiple catalogs and no catalog given, there is one scope per
					// listed catalog, each paired with the schema as given.
					if (multipleCatalogs)
					{
						if (catalog == null)
						{
							catalogs = ListCatalogs();

							for (int index = 0; catalogs != null && index < catalogs.Length; index++)
							{
								scopes.Add(new SchemaInfo(catalogs[index].GetCatalogName(), schema, null));
							}
						}
						else
						{
							scopes.Add(new SchemaInfo(catalog, schema, null));
						}
					}
					else
					{
						if (schema == null)
						{
							EvdeFen.Sql.SchemaInfo[] schemas = ListSchemas(null);
							if (schemas != null)
							{
								foreach (EvdeFen.Sql.SchemaInfo schemaInfo in schemas)
								{
									scopes.Add(schemaInfo);
								}
							}
						}
						else
						{
							scopes.Add(new SchemaInfo(catalog, schema, null));
						}
					}
				}
				else
				{
					scopes.Add(new SchemaInfo(catalog, schema, null));
				}
			}
			catch (Exception ex)
			{
				throw new CompileException("ConnectionException", ErrorFormatter.GetMessage(ex), ex);
			}
			return scopes;
		}

		/// <summary>
		/// Builds the metadata chain once: base access, then an optional view layer, then
		/// LoggingDataAccess, then an optional MetadataRefresher, then an optional SchemaCache2, so
		/// calls pass through the outer layers before being logged.
		/// </summary>
		private IDataAccess GetMetadataAccess()
		{
			if (metadataAccess == null)
			{
				IDataAccess access = GetDataAccess();
				// RealDB is read through the static ConnectionProperties.GetConnectionProperty,
				// not this connection's dictionary. UserDefinedViews comes from settings as last
				// loaded.
				if (!StringHelper.EqualsIgnoreCase(ConnectionProperties.GetConnectionProperty("RealDB"), "TRUE") && !StringHelper.IsNullOrEmpty(settings.UserDefinedViews))
				{
					access = new ViewAwareDataAccess(this, access);
					((ViewAwareDataAccess)access).AddSource(new DefinedView(this, settings.UserDefinedViews));
				}
				// Logging is always in the chain, so every metadata request reaching the raw
				// access layer is timed and logged.
				access = new LoggingDataAccess(access, this);

				if (!StringHelper.EqualsIgnoreCase(ConnectionProperties.GetConnectionProperty("RealDB"), "TRUE"))
				{
					if (this.GetBoolProperty("cachemetadata", false))
					{
						access = new MetadataRefresher(this, access);
					}

					CacheFlags cacheFlags = SchemaCache2.G(this);
					// SchemaCache2 is added when any of its flags is set, and ResetState later
					// calls its i method through the metadataAccess reference.
					if (cacheFlags.IsLoaded || cacheFlags.IsEnabled || cacheFlags.IsHidden || cacheFlags.IsLocked || cacheFlags.IsReadOnly || cacheFlags.IsPending || cacheFlags.IsValid || cacheFlags.IsDirty)
					{
						access = new SchemaCache2(this, access);
					}
				}
				metadataAccess = access;
			}

			return metadataAccess;
		}

		private ColumnInfo[] GetKeyColumns(string catalog, string schema, string table)
		{
			ColumnResolver columns = this.ListColumnsWithOption(catalog, schema, table, true);

			ColumnResolver keyColumns = new ColumnResolver();
			EvdeFen.Sql.ColumnInfo[] allColumns = columns.W();
			for (int index = 0; index < allColumns.Length; index++)
			{
				EvdeFen.Sql.ColumnInfo column = allColumns[index];
				if (column.GetIsKey())
				{
					keyColumns.Y(column);
				}
			}

			EvdeFen.Sql.ColumnInfo[] result = keyColumns.W();
			return result;
		}

		/// <summary>
		/// Collects foreign keys from every column of the table that has a non-empty reference,
		/// using ListColumnsWithOption with hidden columns included.
		/// </summary>
		private EvdeFen.Sql.ForeignKeyInfo[] GetReferencedForeignKeys(string catalog, string schema, string table)
		{
			ColumnResolver columns = this.ListColumnsWithOption(catalog, schema, table, true);

			ForeignKeyList foreignKeys = new ForeignKeyList();
			EvdeFen.Sql.ColumnInfo[] allColumns = columns.W();
			for (int index = 0; index < allColumns.Length; index++)
			{
				EvdeFen.Sql.ColumnInfo column = allColumns[index];
				if (!StringHelper.IsNullOrEmpty(column.GetReference()))
				{
					foreignKeys.m(ParseReferenceForeignKeys(column));
				}
			}
			return foreignKeys.m();
		}

		/// <summary>
		/// Parses a column's reference as a parenthesized expression list; a parse failure raises a
		/// ParseReference CompileException.
		/// </summary>
		private EvdeFen.Sql.ForeignKeyInfo[] ParseReferenceForeignKeys(EvdeFen.Sql.ColumnInfo column)
		{
			string reference = column.GetReference();

			ForeignKeyList foreignKeys = new ForeignKeyList();
			if (!StringHelper.IsNullOrEmpty(reference))
			{
				// The parentheses make the tokenizer read even a single reference as a list, and a
				// single expression is wrapped into a one-item list below.
				reference = "(" + reference + ")";
				SqlExpression expression;
				try
				{
					EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(reference);
					EvdeFen.Sql.SqlStatement statement = new EvdeFen.Sql.SqlSelectStatement(null);
					expression = ValueExpressionHelper.u(tokenizer, statement);
				}
				catch (Exception ex)
				{
					throw new CompileException("ParseReference", ErrorFactory2.Format("Reference value is invalid."), ex);
				}

				SqlExpressionList expressionList = null;
				if (expression is EvdeFen.Sql.SqlExpressionList)
				{
					expressionList = (EvdeFen.Sql.SqlExpressionList)expression;
				}
				else
				{
					expressionList = new EvdeFen.Sql.SqlExpressionList(new EvdeFen.Sql.SqlExpression[] { expression });
				}

				EvdeFen.Sql.SqlExpression[] expressions = expressionList.GetExprList();
				for (int index = 0; index < expressions.Length; index++)
				{
					EvdeFen.Sql.SqlExpression item = expressions[index];

					string foreignKeyName = "";
					string pkCatalog = "";
					string pkSchema = "";
					string pkTable = "";
					string pkColumn = "";
					// A criteria item takes the key name from a column on its left and the
					// referenced table and column from a column on its right. A plain column item
					// supplies only the referenced side. Either referenced column must name a
					// table, or ParseReference is raised.
					if (item is EvdeFen.Sql.SqlCriteria)
					{
						EvdeFen.Sql.SqlExpression left = ((EvdeFen.Sql.SqlCriteria)item).GetLeft();
						if (left is EvdeFen.Sql.SqlGeneralColumn)
						{
							foreignKeyName = ((EvdeFen.Sql.SqlGeneralColumn)left).GetColumnName();
						}

						EvdeFen.Sql.SqlExpression right = ((EvdeFen.Sql.SqlCriteria)item).GetRight();
						if (right is EvdeFen.Sql.SqlGeneralColumn)
						{
							EvdeFen.Sql.SqlGeneralColumn referencedColumn = (EvdeFen.Sql.SqlGeneralColumn)right;
							EvdeFen.Sql.SqlTable referencedTable = referencedColumn.GetTable();
							if (referencedTable == null)
							{
								throw new CompileException("ParseReference", ErrorFactory2.Format("Reference value is invalid."));
							}

							pkCatalog = referencedTable.GetCatalog();
							pkSchema = referencedTable.GetSchema();
							pkTable = referencedColumn.GetTableName();
							pkColumn = referencedColumn.GetColumnName();
						}
					}
					else if (item is EvdeFen.Sql.SqlGeneralColumn)
					{
						EvdeFen.Sql.SqlTable referencedTable = ((EvdeFen.Sql.SqlGeneralColumn)item).GetTable();
						if (referencedTable == null)
						{
							throw new CompileException("ParseReference", ErrorFactory2.Format("Reference value is invalid."));
						}

						pkCatalog = referencedTable.GetCatalog();
						pkSchema = referencedTable.GetSchema();
						pkTable = ((EvdeFen.Sql.SqlGeneralColumn)item).GetTableName();
						pkColumn = ((EvdeFen.Sql.SqlGeneralColumn)item).GetColumnName();
					}

					// Items of any other kind leave the four referenced parts empty, and the key
					// is still added with those empty values.
					string primaryKeyName = ColumnInfoFactory.m(pkCatalog, pkSchema, pkTable, pkColumn);
					if (StringHelper.IsNullOrEmpty(foreignKeyName))
					{
						foreignKeyName = ColumnInfoFactory.N(column, pkCatalog, pkSchema, pkTable, pkColumn);
					}

					foreignKeys.Y(new EvdeFen.Sql.ForeignKeyInfo(pkCatalog, pkSchema, pkTable, pkColumn, column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetColumnName(), primaryKeyName, foreignKeyName, (short)7));
				}
			}
			return foreignKeys.m();
		}

		/// <summary>
		/// Parses the cache options from the full, unmasked connection string. Any failure yields a
		/// default CacheConfig, so cache setup goes on with default values.
		/// </summary>
		public CacheConfig GetCacheOptions()
		{
			try
			{
				return CacheConfig.a(GetConnectionString(false), (StringDictionary<string, string>)null, (CacheConfig)null);
			}
			catch (Exception)
			{
				return new CacheConfig();
			}
		}

		/// <summary>
		/// Rebuilds each column for use in a join, keeping names, type, size and description.
		/// </summary>
		private static ColumnResolver ToJoinColumns(ColumnResolver columns)
		{
			ValueList<EvdeFen.Sql.ColumnInfo> joinColumns = new ValueList<EvdeFen.Sql.ColumnInfo>();
			if (columns != null)
			{
				for (int index = 0; index < columns.e(); index++)
				{
					EvdeFen.Sql.ColumnInfo column = columns.h(index);
					// Following the CreateFrom parameter order: the ordinal becomes the position,
					// the binary type 0, nullable true, generated, owned, hidden, read-only, key
					// and auto-increment false, and the reference null.
					EvdeFen.Sql.ColumnInfo joinColumn = EvdeFen.Sql.ColumnInfo.CreateFrom(column, index, column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableAlias(), column.GetColumnName(), column.GetColumnAlias(), column.GetDataType(), 0, column.GetColumnSize(), column.GetPrecision(), column.GetScale(), false, false, false, true, false, false, false, column.GetDescription(), null);
					joinColumns.Add(joinColumn);
				}
			}

			return new ColumnResolver((EvdeFen.Sql.ColumnInfo[])joinColumns.O());
		}

		/// <summary>
		/// Keys are lowercased. A null value removes an existing entry rather than storing null.
		/// </summary>
		private static void SetCacheProperty(NameValueStore properties, string name, string value)
		{
			String key = name.ToLower();
			if (value == null)
			{
				if (properties.ContainsKey(key))
				{
					properties.Remove(key);
				}
			}
			else
			{
				properties.s(key, value);
			}
		}

		/// <summary>
		/// Case-insensitive match against the four default names; "LOGFILE" counts as a default.
		/// </summary>
		private static bool IsDefaultCacheKeyProperty(string name)
		{
			EnsureCacheKeyPropertyNames();
			for (int index = 0; index < defaultCacheKeyProperties.Length; index++)
			{
				if (StringHelper.EqualsIgnoreCase(defaultCacheKeyProperties[index], name))
				{
					return true;
				}
			}
			return false;
		}

		private static void EnsureCacheKeyPropertyNames()
		{
			if (defaultCacheKeyProperties == null)
			{
				defaultCacheKeyProperties = new string[] { "Logfile", "Verbosity", "schemacacheduration", "other" };
			}
		}

		/// <summary>
		/// The first id is "1"; Interlocked.Increment gives each concurrent caller a different
		/// number.
		/// </summary>
		internal static string NextInstanceId()
		{
			return "" + Interlocked.Increment(ref instanceCounter);
		}

		/// <summary>
		/// Case-insensitive position of a value in an array, or -1 when the array is null or lacks
		/// the value.
		/// </summary>
		private static int IndexOfIgnoreCase(string[] values, string value)
		{
			if (values != null)
			{
				for (int index = 0; index < values.Length; index++)
				{
					if (StringHelper.EqualsIgnoreCase(values[index], value))
					{
						return index;
					}
				}
			}
			return -1;
		}

		/// <summary>
		/// Restrictions whose w is 2, 3, 4 or 6 count as patterns and are applied after fetching;
		/// 0, 1 and every other value do not.
		/// </summary>
		private static bool IsPatternRestriction(Restriction restriction)
		{
			return restriction.w == 4 || restriction.w == 2 || restriction.w == 3 || restriction.w == 6;
		}

		/// <summary>
		/// Decorator over the next data access: each metadata call is logged at level 2 before it
		/// starts and at level 1 with a result count and elapsed milliseconds, errors are logged at
		/// level 1 and rethrown, and results are rewritten to follow the connection settings.
		/// </summary>
		internal sealed class LoggingDataAccess : ProxyIDataAccess, ITableTypeLister, IDataAccess, IRelationalDataAccess
		{
			private bool useExtendedTables = false;
			private SharePointConnection2 owner;

			public LoggingDataAccess(IDataAccess next, SharePointConnection2 connection) : base(connection, next)
			{
				owner = connection;
			}

			/// <summary>
			/// A non-null catalog list is replaced by an empty array when ReturnCatalog is false.
			/// </summary>
			public override EvdeFen.Sql.CatalogInfo[] GetCatalogs()
			{
				owner.WriteLog(LogMessages.Format("Executing catalog query."), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.CatalogInfo[] catalogs;
				long finished;
				try
				{
					catalogs = GetNext().GetCatalogs();
					if (catalogs != null)
					{
						owner.settings.LoadFromConnection(owner);
						ConnectionSettings currentSettings = owner.settings;
						if (!currentSettings.ReturnCatalog)
						{
							catalogs = new EvdeFen.Sql.CatalogInfo[0];
						}
					}
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed catalog query,"),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(catalogs == null) ? 0 : catalogs.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed catalog query,"),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return catalogs;
			}

			public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog)
			{
				owner.WriteLog(LogMessages.Format("Executing schema query: [{0}].", new object[1]
				{
					(catalog == null) ? "<NULL>" : catalog
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.SchemaInfo[] schemas;
				long finished;
				try
				{
					schemas = GetNext().GetSchemas(catalog);
					if (schemas != null)
					{
						owner.settings.LoadFromConnection(owner);
						ConnectionSettings currentSettings = owner.settings;
						// A new array is built only when a return setting is off, and entries
						// whose names need no change are reused as they are.
						if (!(currentSettings.ReturnCatalog && currentSettings.ReturnSchema))
						{
							EvdeFen.Sql.SchemaInfo[] adjusted = new EvdeFen.Sql.SchemaInfo[schemas.Length];
							for (int index = 0; index < schemas.Length; index++)
							{
								EvdeFen.Sql.SchemaInfo schemaInfo = schemas[index];
								string catalogName = schemaInfo.GetCatalogName();
								string schemaName = schemaInfo.GetSchemaName();
								bool changed = false;
								if (!currentSettings.ReturnCatalog && catalogName != null)
								{
									catalogName = null;
									changed = true;
								}
								if (!currentSettings.ReturnSchema && schemaName != null)
								{
									schemaName = null;
									changed = true;
								}
								if (changed)
								{
									adjusted[index] = EvdeFen.Sql.SchemaInfo.CreateFrom(schemaInfo, catalogName, schemaName);
								}
								else
								{
									adjusted[index] = schemaInfo;
								}
							}
							schemas = adjusted;
						}
					}
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed schema query: [{0}],", new object[1]
						{
							(catalog == null) ? "<NULL>" : catalog
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(schemas == null) ? 0 : schemas.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed schema query: [{0}],", new object[1]
						{
							(catalog == null) ? "<NULL>" : catalog
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return schemas;
			}

			/// <summary>
			/// GetTables and ListTablesLogged both go through ListTableInfosCore, so the Tables
			/// filter, ReturnViewsAsTables and name rewriting apply to both; only ListTablesLogged
			/// forwards table types.
			/// </summary>
			public override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table)
			{
				owner.WriteLog(LogMessages.Format("Executing table schema query: [{0}].", new object[1]
				{
					(table == null) ? "<NULL>" : table
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.TableInfo[] tables;
				long finished;
				try
				{
					tables = ListTableInfosCore(catalog, schema, table, null, TableListKind.A);
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed table schema query: Table: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(tables == null) ? 0 : tables.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed table schema query: Table: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return tables;
			}

			public TableInfo[] ListTablesLogged(string catalog, string schema, string table, string[] tableTypes)
			{
				owner.WriteLog(LogMessages.Format("Executing table schema query: [{0}].", new object[1]
				{
					(table == null) ? "<NULL>" : table
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.TableInfo[] tables;
				long finished;
				try
				{
					tables = ListTableInfosCore(catalog, schema, table, tableTypes, TableListKind.A);
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed table schema query: Table: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(tables == null) ? 0 : tables.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed table schema query: Table: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return tables;
			}

			/// <summary>
			/// Views are listed through ListTableInfosCore with the view kind and a single "VIEW"
			/// type, so the Views filter and the renaming rules apply.
			/// </summary>
			public override EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema, string view)
			{
				owner.WriteLog(LogMessages.Format("Executing view schema query: [{0}].", new object[1]
				{
					(view == null) ? "<NULL>" : view
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.TableInfo[] views;
				long finished;
				try
				{
					string catalogName = catalog;
					string schemaName = schema;
					string viewName = view;
					string[] viewTypes = new string[1];
					viewTypes[0] = "VIEW";
					views = ListTableInfosCore(catalogName, schemaName, viewName, viewTypes, TableListKind.V);
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed view schema query: [{0}],", new object[1]
						{
							(view == null) ? "<NULL>" : view
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(views == null) ? 0 : views.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed view schema query: [{0}],", new object[1]
						{
							(view == null) ? "<NULL>" : view
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return views;
			}

			/// <summary>
			/// Columns are rewritten in place, and only when uppercasing is on, a return setting is
			/// off, or "Columns" is in QueryFullMetadata.
			/// </summary>
			public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table)
			{
				owner.WriteLog(LogMessages.Format("Executing column schema query: [{0}].", new object[1]
				{
					(table == null) ? "<NULL>" : table
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.ColumnInfo[] columns;
				long finished;
				try
				{
					columns = GetNext().GetColumns(catalog, schema, table);
					owner.settings.LoadFromConnection(owner);
					bool upperCase = owner.settings.UpperCaseIdentifiers;
					bool returnCatalog = owner.settings.ReturnCatalog;
					bool returnSchema = owner.settings.ReturnSchema;
					bool fullMetadata = SharePointConnection2.IndexOfIgnoreCase((string[])owner.GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Columns") > -1;
					// The condition equals upperCase or not returnCatalog or not returnSchema or
					// fullMetadata.
					if (!(!upperCase && returnCatalog != false && returnSchema != false && !fullMetadata))
					{
						int ordinalCounter = 0;
						for (int index = 0; index < columns.Length; index++)
						{
							EvdeFen.Sql.ColumnInfo column = columns[index];
							string catalogName = column.GetCatalogName();
							string schemaName = column.GetSchemaName();
							string tableName = column.GetTableName();
							string columnName = column.GetColumnName();
							int ordinal = column.GetOrdinal();
							bool changed = false;
							if (!returnCatalog && catalogName != null)
							{
								catalogName = null;
								changed = true;
							}
							if (!returnSchema && schemaName != null)
							{
								schemaName = null;
								changed = true;
							}
							if (upperCase)
							{
								catalogName = StringHelper.ToUpperCase(catalogName);
								schemaName = StringHelper.ToUpperCase(schemaName);
								tableName = StringHelper.ToUpperCase(tableName);
								columnName = StringHelper.ToUpperCase(columnName);
								changed = true;
							}
							// In full-metadata mode ordinals restart at 0 whenever catalog, schema
							// or table differs from the previous entry: ordinals 3, 7 for table A
							// and 1 for table B become 0, 1 and 0.
							if (fullMetadata)
							{
								if (index > 0)
								{
									EvdeFen.Sql.ColumnInfo previous = columns[index - 1];
									if (!(StringHelper.EqualsIgnoreCase(tableName, previous.GetTableName()) && StringHelper.EqualsIgnoreCase(schemaName, previous.GetSchemaName()) && StringHelper.EqualsIgnoreCase(catalogName, previous.GetCatalogName())))
									{
										ordinalCounter = 0;
									}
								}
								if (ordinal != ordinalCounter)
								{
									ordinal = ordinalCounter;
									changed = true;
								}
								ordinalCounter++;
							}
							if (changed)
							{
								columns[index] = ColumnInfo.CreateFrom(column, ordinal, catalogName, schemaName, tableName, tableName, columnName, columnName, column.GetDataType(), column.GetBinaryDataType(), column.GetColumnSize(), column.GetPrecision(), column.GetScale(), column.GetIsDbGenerated(), column.GetIsOwnedByDB(), column.GetIsHidden(), column.GetIsNullable(), column.GetIsReadonly(), column.GetIsKey(), column.GetIsAutoIncrement(), column.GetDescription(), column.GetReference());
							}
						}
					}
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed column schema query: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(columns == null) ? 0 : columns.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed column schema query: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return columns;
			}

			/// <summary>
			/// Procedures, parameters and indexes follow the same rule: entries are rebuilt only
			/// when uppercasing is on or a return setting is off, and unchanged entries are kept.
			/// </summary>
			public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure)
			{
				owner.WriteLog(LogMessages.Format("Executing procedure schema query: [{0}],", new object[1]
				{
					(procedure == null) ? "<NULL>" : procedure
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.SpInfo[] procedures;
				long finished;
				try
				{
					procedures = GetNext().GetProcedures(catalog, schema, procedure);
					if (procedures != null)
					{
						owner.settings.LoadFromConnection(owner);
						bool upperCase = owner.settings.UpperCaseIdentifiers;
						bool returnCatalog = owner.settings.ReturnCatalog;
						bool returnSchema = owner.settings.ReturnSchema;
						if (upperCase || !returnCatalog || !returnSchema)
						{
							for (int index = 0; index < procedures.Length; index++)
							{
								EvdeFen.Sql.SpInfo procedureInfo = procedures[index];
								string catalogName = procedureInfo.GetCatalogName();
								string schemaName = procedureInfo.GetSchemaName();
								string procedureName = procedureInfo.GetProcedureName();
								bool changed = false;
								if (!returnCatalog && catalogName != null)
								{
									catalogName = null;
									changed = true;
								}
								if (!returnSchema && schemaName != null)
								{
									schemaName = null;
									changed = true;
								}
								if (upperCase)
								{
									catalogName = StringHelper.ToUpperCase(catalogName);
									schemaName = StringHelper.ToUpperCase(schemaName);
									procedureName = StringHelper.ToUpperCase(procedureName);
									changed = true;
								}
								if (changed)
								{
									procedures[index] = SpInfo.CreateFrom(procedureInfo, catalogName, schemaName, procedureName, procedureInfo.GetProcedureType(), procedureInfo.GetIsHidden(), procedureInfo.GetDescription());
								}
							}
						}
					}
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed procedure schema query: [{0}],", new object[1]
						{
							(procedure == null) ? "<NULL>" : procedure
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(procedures == null) ? 0 : procedures.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed procedure schema query: [{0}],", new object[1]
						{
							(procedure == null) ? "<NULL>" : procedure
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return procedures;
			}

			/// <summary>
			/// Rebuilt parameters keep their ordinal, id, types and flags; only the names change.
			/// </summary>
			public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
			{
				owner.WriteLog(LogMessages.Format("Executing procedure parameters schema query: [{0}],", new object[1]
				{
					(procedure == null) ? "<NULL>" : procedure
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.SpParameterInfo[] parameters;
				long finished;
				try
				{
					parameters = GetNext().GetProcedureParameters(catalog, schema, procedure);
					if (parameters != null)
					{
						owner.settings.LoadFromConnection(owner);
						bool upperCase = owner.settings.UpperCaseIdentifiers;
						bool returnCatalog = owner.settings.ReturnCatalog;
						bool returnSchema = owner.settings.ReturnSchema;
						if (upperCase || !returnCatalog || !returnSchema)
						{
							for (int index = 0; index < parameters.Length; index++)
							{
								EvdeFen.Sql.SpParameterInfo parameter = parameters[index];
								string catalogName = parameter.GetCatalogName();
								string schemaName = parameter.GetSchemaName();
								string procedureName = parameter.GetProcedureName();
								string parameterName = parameter.GetParameterName();
								bool changed = false;
								if (!returnCatalog && catalogName != null)
								{
									catalogName = null;
									changed = true;
								}
								if (!returnSchema && schemaName != null)
								{
									schemaName = null;
									changed = true;
								}
								if (upperCase)
								{
									catalogName = StringHelper.ToUpperCase(catalogName);
									schemaName = StringHelper.ToUpperCase(schemaName);
									procedureName = StringHelper.ToUpperCase(procedureName);
									parameterName = StringHelper.ToUpperCase(parameterName);
									changed = true;
								}
								if (changed)
								{
									parameters[index] = SpParameterInfo.CreateFrom(parameter, parameter.GetOrdinal(), parameter.GetId(), catalogName, schemaName, procedureName, parameterName, parameter.GetParamType(), parameter.GetDataType(), parameter.GetColumnSize(), parameter.GetPrecision(), parameter.GetScale(), parameter.GetIsNullable(), parameter.GetIsRequired(), parameter.GetDataTypeName(), parameter.GetDescription());
								}
							}
						}
					}
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed procedure parameters schema query: [{0}].", new object[1]
						{
							(procedure == null) ? "<NULL>" : procedure
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(parameters == null) ? 0 : parameters.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed procedure parameters schema query: [{0}].", new object[1]
						{
							(procedure == null) ? "<NULL>" : procedure
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}

				return parameters;
			}

			/// <summary>
			/// Rebuilt index entries receive the possibly uppercased column name for both
			/// column-name arguments.
			/// </summary>
			public override IndexInfo[] GetIndexes(string catalog, string schema, string table)
			{
				owner.WriteLog(LogMessages.Format("Executing indexes schema query: [{0}].", new object[1]
				{
					(table == null) ? "<NULL>" : table
				}), 2);
				long started = ArrayHelper.CurrentTimeMillis();
				EvdeFen.Sql.IndexInfo[] indexes;
				long finished;
				try
				{
					indexes = GetNext().GetIndexes(catalog, schema, table);
					if (indexes != null)
					{
						owner.settings.LoadFromConnection(owner);
						bool upperCase = owner.settings.UpperCaseIdentifiers;
						bool returnCatalog = owner.settings.ReturnCatalog;
						bool returnSchema = owner.settings.ReturnSchema;
						if (upperCase || !returnCatalog || !returnSchema)
						{
							for (int index = 0; index < indexes.Length; index++)
							{
								EvdeFen.Sql.IndexInfo indexInfo = indexes[index];
								string catalogName = indexInfo.GetCatalogName();
								string schemaName = indexInfo.GetSchemaName();
								string tableName = indexInfo.GetTableName();
								string columnName = indexInfo.GetColumnName();
								bool changed = false;
								if (!returnCatalog && catalogName != null)
								{
									catalogName = null;
									changed = true;
								}
								if (!returnSchema && schemaName != null)
								{
									schemaName = null;
									changed = true;
								}
								if (upperCase)
								{
									catalogName = StringHelper.ToUpperCase(catalogName);
									schemaName = StringHelper.ToUpperCase(schemaName);
									tableName = StringHelper.ToUpperCase(tableName);
									columnName = StringHelper.ToUpperCase(columnName);
									changed = true;
								}
								if (changed)
								{
									indexes[index] = IndexInfo.CreateFrom(indexInfo, catalogName, schemaName, tableName, columnName, columnName, indexInfo.GetIsUnique(), indexInfo.GetIsprimary(), indexInfo.GetType(), indexInfo.GetSortOrder(), indexInfo.GetOrdinal());
								}
							}
						}
					}
					finished = ArrayHelper.CurrentTimeMillis();
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed indexes schema query: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Success: {0} results ({1} ms).", new object[2]
						{
							(indexes == null) ? 0 : indexes.Length,
							finished - started
						})
					}), 1);
				}
				catch (Exception ex)
				{
					owner.WriteLog(string.Concat(new string[3]
					{
						LogMessages.Format("Executed indexes schema query: [{0}],", new object[1]
						{
							(table == null) ? "<NULL>" : table
						}),
						" ",
						LogMessages.Format("Error: {0}", new object[1]
						{
							StringHelper.GetMessage(ex)
						})
					}), 1);
					throw;
				}
				return indexes;
			}

			/// <summary>
			/// These relational calls return null when the next layer is not relational, which
			/// makes ListForeignKeys use its column-reference fallback.
			/// </summary>
			public IResultSet GetRelationalCatalogs(string catalog)
			{
				if (_next is EvdeFen.Sql.IRelationalDataAccess)
				{
					return ((EvdeFen.Sql.IRelationalDataAccess)_next).GetRelationalCatalogs(catalog);
				}
				return null;
			}

			public IResultSet GetRelationalUsers(string catalog)
			{
				if (_next is EvdeFen.Sql.IRelationalDataAccess)
				{
					return ((EvdeFen.Sql.IRelationalDataAccess)_next).GetRelationalUsers(catalog);
				}
				return null;
			}

			public EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType)
			{
				if (_next is EvdeFen.Sql.IRelationalDataAccess)
				{
					return ((EvdeFen.Sql.IRelationalDataAccess)_next).GetForeignKeys(catalog, schema, table, keyType);
				}
				return null;
			}

			/// <summary>
			/// Merges provider results with entries from the Tables or Views property, then applies
			/// renaming and the views-as-tables rule. With no filter set, only the provider is
			/// queried.
			/// </summary>
			private EvdeFen.Sql.TableInfo[] ListTableInfosCore(string catalog, string schema, string table, string[] tableTypes, TableListKind kind)
			{
				bool queryProvider = true;
				bool isTables = kind == TableListKind.A;

				owner.settings.LoadFromConnection(owner);
				SharePointConnection2.ConnectionSettings currentSettings = owner.settings;
				TableInfoList configured = new TableInfoList();
				// The filter is a comma-separated list. It replaces the provider query unless it
				// contains "*": "Orders" alone returns only configured entries, while "*,Orders"
				// queries the provider and adds Orders if it is not already there.
				string filter = isTables ? currentSettings.TablesFilter : currentSettings.ViewsFilter;
				if (!StringHelper.IsNullOrEmpty(filter))
				{
					bool multipleCatalogs = owner.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
					bool multipleSchemas = owner.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);

					string defaultCatalog = owner.GetCatalogName();
					string defaultSchema = owner.GetSchemaName();
					// In single-catalog or single-schema mode, entries are matched against the
					// connection's own catalog and schema, not the arguments.
					string catalogToMatch = multipleCatalogs ? catalog : defaultCatalog;
					string schemaToMatch = multipleSchemas ? schema : defaultSchema;

					queryProvider = false;
					string[] entries = StringHelper.i(filter, true, ',', true, true);
					for (int index = 0; index < entries.Length; index++)
					{
						string entry = entries[index];
						if (entry.Equals("*"))
						{
							queryProvider = true;
						}
						else
						{
							EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(entry);
							string[] parts = ValueExpressionHelper.h(tokenizer);
							// A null part matches any value and is then filled from the connection
							// default; the table part is uppercased when UpperCaseIdentifiers is
							// set.
							if ((parts[0] == null || StringHelper.EqualsIgnoreCase(parts[0], catalogToMatch)) && (parts[1] == null || StringHelper.EqualsIgnoreCase(parts[1], schemaToMatch)))
							{
								parts[0] = (parts[0] == null) ? defaultCatalog : parts[0];
								parts[1] = (parts[1] == null) ? defaultSchema : parts[1];
								parts[2] = currentSettings.UpperCaseIdentifiers ? StringHelper.ToUpperCase(parts[2]) : parts[2];
								configured.Y(new EvdeFen.Sql.TableInfo(parts[0], parts[1], parts[2], isTables ? "TABLE" : "VIEW", (EvdeFen.Sql.SchemaProperty[])null, (string)null, false, (string)null));
							}
						}
					}
				}

				TableInfoList result = new TableInfoList();
				if (queryProvider)
				{
					EvdeFen.Sql.IDataAccess next = GetNext();
					if (isTables)
					{
						if (next is ITableTypeLister && useExtendedTables)
						{
							result.m(((ITableTypeLister)next).ListTablesLogged(catalog, schema, table, tableTypes));
						}
						else
						{
							result.m(next.GetTables(catalog, schema, table));
						}
					}
					else
					{
						result.m(GetNext().GetViews(catalog, schema, table));
					}
				}

				// Configured entries go after provider results and are added only when no entry
				// with the same catalog, schema and table name exists.
				using (ColumnEnumerator<EvdeFen.Sql.TableInfo> configuredEnumerator = configured.h().b())
				{
					while (configuredEnumerator.MoveNext())
					{
						EvdeFen.Sql.TableInfo tableInfo = configuredEnumerator.get_Current();
						if (result.IndexOf(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName()) < 0)
						{
							result.Y(tableInfo);
						}
					}
				}

				// Entries are replaced by index in the same list, so the result keeps its order
				// while catalogs, schemas and names are blanked or uppercased.
				if (currentSettings.UpperCaseIdentifiers || !currentSettings.ReturnCatalog || !currentSettings.ReturnSchema || currentSettings.ReturnViewsAsTables)
				{
					int index = 0;
					int count = result.e();
					while (index < count)
					{
						EvdeFen.Sql.TableInfo tableInfo = ((ObjectListBase<EvdeFen.Sql.TableInfo>)result).h(index);
						string catalogName = tableInfo.GetCatalogName();
						string schemaName = tableInfo.GetSchemaName();
						string tableName = tableInfo.GetTableName();
						string tableType = tableInfo.GetTableType();
						bool changed = false;
						if (!currentSettings.ReturnCatalog && catalogName != null)
						{
							catalogName = null;
							changed = true;
						}
						if (!currentSettings.ReturnSchema && schemaName != null)
						{
							schemaName = null;
							changed = true;
						}
						if (currentSettings.UpperCaseIdentifiers)
						{
							catalogName = StringHelper.ToUpperCase(catalogName);
							schemaName = StringHelper.ToUpperCase(schemaName);
							tableName = StringHelper.ToUpperCase(tableName);
							changed = true;
						}
						// With ReturnViewsAsTables, entries in a view listing that are not typed
						// TABLE are re-typed as TABLE.
						if (currentSettings.ReturnViewsAsTables && kind == TableListKind.V && !StringHelper.EqualsIgnoreCase(tableType, "TABLE"))
						{
							tableType = "TABLE";
							changed = true;
						}
						if (changed)
						{
							EvdeFen.Sql.TableInfo adjusted = EvdeFen.Sql.TableInfo.CreateFrom(tableInfo, catalogName, schemaName, tableName, tableType, tableInfo.GetProperties(), tableInfo.GetRemark(), tableInfo.GetIsHidden());
							result.Y(index, adjusted);
						}
						index++;
					}
				}

				// A table listing then also appends the view listing through a recursive call with
				// the view kind, so views appear among tables.
				if (currentSettings.ReturnViewsAsTables && kind == TableListKind.A)
				{
					result.m(ListTableInfosCore(catalog, schema, table, tableTypes, TableListKind.V));
				}
				return result.ToArray();
			}
		}

		/// <summary>
		/// Lazily parsed snapshot of connection properties. Reset only clears the loaded flag, so
		/// fields keep their previous values until the next LoadFromConnection.
		/// </summary>
		protected internal sealed class ConnectionSettings
		{
			public int? DefaultColumnSize;
			public int? DefaultDecimalPrecision;
			public int? DefaultDecimalScale;
			public int? DefaultTimestampScale;
			public int? BooleanColumnSize;
			public string LogFile;
			public int? Verbosity;
			public int? MaxPrecision;
			public int? MaxKeyColumnSize;
			public bool? Offline;

			public bool? QueryPassthrough;
			public bool? DisableTelemetry;
			public bool ReturnCatalog;
			public bool ReturnSchema;
			public bool ReturnViewsAsTables;
			public string TablesFilter;
			public string ViewsFilter;
			public bool UpperCaseIdentifiers;
			public bool ConvertDateTimeToGmt;
			public string UserDefinedViews;

			private bool loaded;

			public ConnectionSettings()
			{
				loaded = false;
			}

			/// <summary>
			/// Reads every field at once on the first call after a reset; later calls return
			/// immediately until Reset is called again.
			/// </summary>
			public void LoadFromConnection(SharePointConnection2 connection)
			{
				if (!loaded)
				{
					DefaultColumnSize = this.ReadInt(connection, "defaultcolumnsize");
					DefaultDecimalPrecision = this.ReadInt(connection, "defaultdecimalprecision");
					DefaultDecimalScale = this.ReadInt(connection, "defaultdecimalscale");
					DefaultTimestampScale = this.ReadInt(connection, "defaulttimestampscale");
					BooleanColumnSize = this.ReadInt(connection, "booleancolumnsize");
					LogFile = ResolveLogFile(connection);
					Verbosity = this.ReadInt(connection, "Verbosity");
					MaxPrecision = this.ReadInt(connection, "maxprecision");
					MaxKeyColumnSize = this.ReadInt(connection, "MaxKeyColumnSize");
					Offline = ReadBool(connection, "offline");
					// The property name for query passthrough can be replaced through the
					// QueryPassthroughAlternativeName option.
					QueryPassthrough = ReadBool(connection, ConfigAccess.v.GetConfigAsString(EvdeFen.Sql.DbOptions.QueryPassthroughAlternativeName, "QueryPassthrough"));
					DisableTelemetry = ReadBool(connection, "DisableTelemetry");
					// When the property is unset, the DisableTelemetry environment variable is
					// used instead.
					if (!DisableTelemetry.HasValue)
					{
						DisableTelemetry = ReadEnvironmentBool("DisableTelemetry");
					}
					this.ReturnCatalog = connection.GetBoolProperty("ReturnCatalog", true);
					this.ReturnSchema = connection.GetBoolProperty("ReturnSchema", true);
					this.ReturnViewsAsTables = connection.GetBoolProperty("ReturnViewsAsTables", false);
					TablesFilter = connection.GetConnectionProperty("Tables");
					ViewsFilter = connection.GetConnectionProperty("Views");
					this.UpperCaseIdentifiers = connection.GetBoolProperty("UpperCaseIdentifiers", false);
					ConvertDateTimeToGmt = connection.GetBoolProperty("convertdatetimetogmt", false);
					UserDefinedViews = connection.GetConnectionProperty("UserDefinedViews");
					loaded = true;
				}
			}

			public void Reset()
			{
				loaded = false;
			}

			private string ResolveLogFile(SharePointConnection2 connection)
			{
				string logFile = connection.GetConnectionProperty("Logfile");
				if (logFile != null && logFile.Length > 0)
				{
					// StringHelper.Gx decides whether the path is left as given; the "://" check
					// excludes URL-style targets.
					if (!StringHelper.Gx(logFile) && logFile.IndexOf("://") < 0)
					{
						try
						{
							logFile = StringHelper.N(connection.GetWorkingDirectory(), logFile);
						}
						catch (Exception) {
						}
					}
				}
				return logFile;
			}

			/// <summary>
			/// Empty or missing values, and values whose conversion throws, become null, so the
			/// nullable fields tell unset apart from explicit values.
			/// </summary>
			private int? ReadInt(SharePointConnection2 connection, string name)
			{
				string value = connection.GetConnectionProperty(name);
				if (!StringHelper.IsNullOrEmpty(value))
				{
					try
					{
						return new int?(StringHelper.ToInt(value, 0));
					}
					catch (Exception)
					{
					}
				}
				return null;
			}

			private bool? ReadBool(SharePointConnection2 connection, string name)
			{
				String value = connection.GetConnectionProperty(name);
				if (!StringHelper.IsNullOrEmpty(value))
				{
					try
					{
						return new bool?(StringHelper.ToBool(value, false));
					}
					catch (Exception)
					{
					}
				}
				return null;
			}

			/// <summary>
			/// Same rule as ReadBool, reading a process environment variable instead of a
			/// connection property.
			/// </summary>
			private bool? ReadEnvironmentBool(string name)
			{
				String value = Environment.GetEnvironmentVariable(name);
				if (!StringHelper.IsNullOrEmpty(value))
				{
					try
					{
						return new bool?(StringHelper.ToBool(value, false));
					}
					catch (Exception)
					{
					}
				}
				return null;
			}
		}

		/// <summary>
		/// Holder for the optional extensions that InitializeExtensions creates; any slot may be
		/// null when its option is unset or its creation failed.
		/// </summary>
		internal sealed class ProviderExtensions
		{
			public EvdeFen.Sql.IProviderOptionsExtension ProviderOptionsExtension;
			public EvdeFen.Sql.IDataTypeExtension DataTypeExtension;
			public EvdeFen.Sql.IFunctionResolver FunctionResolverExtension;
			public IBulkInfoColumns BulkInfoColumns;
			public ITableCapabilities CapabilitySettings;
		}

		/// <summary>
		/// Wraps the flags from LoadProviderCapabilities, stored in Enum.GetValues order.
		/// </summary>
		internal sealed class ProviderCapabilities
		{
			private bool[] flags;

			public ProviderCapabilities(bool[] enabled)
			{
				flags = enabled;
			}

			/// <summary>
			/// Uses the capability's integer value as the array index.
			/// </summary>
			public bool IsEnabled(ProviderCapability capability)
			{
				return flags[(int)capability];
			}
		}
	}
}
