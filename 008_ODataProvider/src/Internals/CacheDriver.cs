namespace ODataProvider
{
	/// <summary>
	/// The cache database a connection caches to, as its settings name it: the provider (CacheProvider)
	/// and the connection string (CacheConnection), read when the connection opens (q) and dropped
	/// when it closes (b).
	/// </summary>
	internal class CacheDriver
	{
		private readonly ConnectionBase connection;
		private string providerName;
		private string connectionString;

		public CacheDriver(ConnectionBase connection)
		{
			this.connection = connection;
		}

		/// <summary>Reads the cache settings of the connection.</summary>
		public void q()
		{
			this.providerName = this.connection.GetConnectionProperty("CacheProvider");
			this.connectionString = this.connection.GetConnectionProperty("CacheConnection");
		}

		/// <summary>Drops the settings read.</summary>
		public void b()
		{
			this.providerName = null;
			this.connectionString = null;
		}

		/// <summary>The name of the provider of the cache database, or null.</summary>
		public string W() { return this.providerName; }

		/// <summary>The connection string of the cache database, or null.</summary>
		public string m() { return this.connectionString; }

		/// <summary>The folder the provider keeps its schema files in when no Location is set.</summary>
		public string r() { return ConnectionProperties.GetConnectionProperty("DefaultLocation"); }
	}
}
