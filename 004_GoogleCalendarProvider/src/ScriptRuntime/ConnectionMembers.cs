// Stands in for the schema-script runtime that the part's source lacks: the members of the
// connection that DataAccessBase, RetryingExecutor and the CACHE statement read it by (its
// options, settings and location, the columns of a statement's tables, its named results and the
// writer of its last result, the cache database, the features it allows). They read the
// connection's settings and options for real.
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	internal abstract partial class NativeConnection2 : IProviderHost
	{
		private readonly StackedResults stackedResults = new StackedResults();

		public DbOption GetOptions() { return ProviderConfig.OptionsBuilder.Build(); }

		/// <summary>Where the schema scripts are (the Location setting).</summary>
		public string GetLocation() { return GetConnectionProperty("location") ?? ""; }

		public object GetOption(DbOptions option, object defaultValue) { return ProviderConfig.OptionsBuilder.GetConfigAsObject(option) ?? defaultValue; }
		public object GetOptionObject(DbOptions option) { return ProviderConfig.OptionsBuilder.GetConfigAsObject(option); }
		public bool GetBoolOption(DbOptions option, bool defaultValue) { return ProviderConfig.OptionsBuilder.GetConfigAsBoolean(option, defaultValue); }

		public int GetIntOption(DbOptions option, int defaultValue)
		{
			object value = GetOptionObject(option);
			return value == null ? defaultValue : ConnectionStringUtil.WM(Convert.ToString(value), defaultValue);
		}

		/// <summary>Whether the provider has the option (set, and not false).</summary>
		public bool HasOption(DbOptions option)
		{
			object value = GetOptionObject(option);
			return value is bool ? (bool)value : value != null;
		}

		public bool GetBoolProperty(string name, bool defaultValue) { return Rk(name, defaultValue); }

		/// <summary>The columns that stand for parameters of the tables: the provider has none.</summary>
		public ColumnInfoCollection GetParameterColumns() { return new ColumnInfoCollection(new ColumnInfo[0]); }

		/// <summary>The columns of the statement's table, under its name in lower case.</summary>
		public KeyedRows<string, ColumnInfoCollection> GetColumnMap(SqlStatement statement)
		{
			KeyedRows<string, ColumnInfoCollection> map = new KeyedRows<string, ColumnInfoCollection>();
			SqlTable table = statement == null ? null : statement.GetTable();
			if (table != null && table.GetName() != null)
				map.Put(table.GetName().ToLower(), new ColumnInfoCollection(GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName())));
			return map;
		}

		/// <summary>The first layer of the data-access chain that evaluates queries.</summary>
		public IQueryEvaluation GetQueryEvaluator()
		{
			for (IDataAccess layer = GetDataAccess(); layer != null; layer = layer.GetNext())
				if (layer is IQueryEvaluation) return (IQueryEvaluation)layer;
			return null;
		}

		public StackedResults GetStackedResults() { return stackedResults; }

		/// <summary>Whether the provider allows a feature (its supported features).</summary>
		public bool il(FeatureFlag feature) { return iy(feature.ToString()); }

		/// <summary>The cache database's data access.</summary>
		public IDataAccess hV(bool open) { return CacheDataAccess.Open(this); }

		/// <summary>Whether each query run is logged (Verbosity 2 or more).</summary>
		public bool Jp() { return GetIntProperty("verbosity", 1) >= 2; }

		/// <summary>The options and the function resolver a statement is rewritten with.</summary>
		public DbOption WF() { return WW(); }
		public IFunctionResolver WU() { return FunctionRegistry.Resolver; }

		/// <summary>How the provider writes a statement as text.</summary>
		public RebuildOptions JQ() { return RebuildOptions.Default; }

		/// <summary>The most rows a result gives (MaxRows); -1 for no limit.</summary>
		public int auj { get { return RowLimit; } }

		/// <summary>The writer of the connection's last result (made empty on first use).</summary>
		public CacheTableWriter GetCacheWriter()
		{
			CacheTableWriter writer = AA();
			if (writer == null)
			{
				writer = new CacheTableWriter(null, null, null, null);
				SetLastResult(writer);
			}
			return writer;
		}
	}
}
