using System;
using System.Data.Common;

namespace ODataProvider
{
	/// <summary>
	/// The options a connection hands on to its cache database (SharePointConnection2.CreateCacheDataAccess),
	/// read from the connection string under the names the cache takes them by: StoreGMTDateTime (B),
	/// CommandTimeout (w), TableNameMaxSize (l), ReplaceInvalidDatesWithNull (I), BytesPerCharacter (blp),
	/// StoresLowerCaseIdentifiers (p, Q when given) and StoresUpperCaseIdentifiers (blw, X when given).
	/// </summary>
	internal class CacheConfig
	{
		public bool B;
		public int w;
		public int l;
		public bool I;
		public int blp;
		public bool Q;
		public bool p;
		public bool X;
		public bool blw;

		/// <summary>
		/// The options of the connection string; a value in the overrides comes before the
		/// connection string's, and an option neither gives keeps its value in the base options.
		/// </summary>
		public static CacheConfig a(string connectionString, StringDictionary<string, string> overrides, CacheConfig baseConfig)
		{
			DbConnectionStringBuilder settings = new DbConnectionStringBuilder();
			settings.ConnectionString = connectionString ?? "";
			Func<string, string> value = delegate(string name)
			{
				if (overrides != null)
				{
					foreach (string key in overrides.Keys)
					{
						if (string.Equals(key, name, StringComparison.OrdinalIgnoreCase)) return overrides[key];
					}
				}
				object given;
				return settings.TryGetValue(name, out given) && given != null ? given.ToString() : null;
			};

			CacheConfig config = new CacheConfig();
			if (baseConfig != null)
			{
				config.B = baseConfig.B; config.w = baseConfig.w; config.l = baseConfig.l; config.I = baseConfig.I; config.blp = baseConfig.blp;
				config.Q = baseConfig.Q; config.p = baseConfig.p; config.X = baseConfig.X; config.blw = baseConfig.blw;
			}
			string text;
			if ((text = value("StoreGMTDateTime")) != null) config.B = bool.Parse(text);
			if ((text = value("CommandTimeout")) != null) config.w = int.Parse(text);
			if ((text = value("TableNameMaxSize")) != null) config.l = int.Parse(text);
			if ((text = value("ReplaceInvalidDatesWithNull")) != null) config.I = bool.Parse(text);
			if ((text = value("BytesPerCharacter")) != null) config.blp = int.Parse(text);
			if ((text = value("StoresLowerCaseIdentifiers")) != null) { config.p = bool.Parse(text); config.Q = true; }
			if ((text = value("StoresUpperCaseIdentifiers")) != null) { config.blw = bool.Parse(text); config.X = true; }
			return config;
		}
	}
}
