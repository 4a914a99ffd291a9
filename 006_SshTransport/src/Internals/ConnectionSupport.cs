using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// Connection settings by normalized name (see SecurityHelpers.Normalize).
	/// </summary>
	internal sealed class ConnectionProperties
	{
		private readonly Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		public void Set(string name, object value) { values[SecurityHelpers.Normalize(name)] = value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture); }
		public bool ContainsKey(string name) { return values.ContainsKey(SecurityHelpers.Normalize(name)); }
		public string Get(string name) { string v; return values.TryGetValue(SecurityHelpers.Normalize(name), out v) ? v : null; }
		public ICollection<string> Names { get { return values.Keys; } }

		public ConnectionProperties Clone()
		{
			ConnectionProperties copy = new ConnectionProperties();
			foreach (KeyValuePair<string, string> pair in values) copy.values[pair.Key] = pair.Value;
			return copy;
		}
	}

	/// <summary>
	/// Receives the provider's log lines and hands them to the connection's Log event.
	/// </summary>
	internal sealed class LogSink
	{
		private readonly Action<int, string> writer;

		public LogSink(Action<int, string> writer) { this.writer = writer; }

		public void Write(int level, string message)
		{
			writer(level, message);
		}
	}

	/// <summary>
	/// Names of the schema collections GetSchema serves.
	/// </summary>
	internal static class SchemaCollections
	{
		public const string MetaDataCollections = "MetaDataCollections";
		public const string Databases = "Databases";
		public const string Tables = "Tables";
		public const string Views = "Views";
		public const string Columns = "Columns";
		public const string Procedures = "Procedures";
	}

	/// <summary>
	/// Turns any failure of the layers below into the provider's DbException.
	/// </summary>
	internal static class ExceptionTranslator
	{
		public static Exception Translate(Exception ex)
		{
			if (ex is System.Data.Common.DbException || ex is ArgumentException) return ex;
			return new System.Data.CData.MySQL.MySQLException(ex.Message, ex);
		}
	}

	/// <summary>
	/// A "name" or "name=value" configuration expression given to MySQLConnection.Config.
	/// </summary>
	internal sealed class ConfigParser
	{
		public readonly string Name;
		public readonly string Value;

		public ConfigParser(string expression)
		{
			int eq = expression == null ? -1 : expression.IndexOf('=');
			Name = (eq < 0 ? expression : expression.Substring(0, eq)) ?? "";
			Name = Name.Trim();
			Value = eq < 0 ? null : expression.Substring(eq + 1);
		}
	}

	/// <summary>
	/// Functions registered with MySQLConnection.RegisterFunction, offered to every connection.
	/// </summary>
	internal static class FunctionRegistry
	{
		private static readonly List<IFunction> functions = new List<IFunction>();

		public static void Register(IFunction function) { lock (functions) functions.Add(function); }
		public static IFunction[] GetAll() { lock (functions) return functions.ToArray(); }
	}

	/// <summary>
	/// A connection string that was opened, with the builder made from it.
	/// </summary>
	internal sealed class ConnectionInfo
	{
		public object Properties;
	}

	/// <summary>
	/// Connection strings already known to the provider, with their parsed settings.
	/// </summary>
	internal sealed class ConnectionManager
	{
		private static readonly ConnectionManager instance = new ConnectionManager();
		private readonly Dictionary<string, ConnectionInfo> providers = new Dictionary<string, ConnectionInfo>();

		public static ConnectionManager GetInstance() { return instance; }

		public ConnectionInfo GetProvider(string connectionString)
		{
			ConnectionInfo info;
			lock (providers) return (connectionString != null && providers.TryGetValue(connectionString, out info)) ? info : null;
		}

		public void Register(string connectionString, ConnectionInfo info)
		{
			lock (providers) providers[connectionString ?? ""] = info;
		}

		public void ClearPool(string connectionString)
		{
			lock (providers) providers.Remove(connectionString ?? "");
		}

		public void ClearAll()
		{
			lock (providers) providers.Clear();
		}
	}

}
