using System;
using System.Collections;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>
	/// The script's "language.service" object (PageTokenResolver): iR gives a named set of values;
	/// "_connection" is the connection's own settings, where the page token is kept (_persist_*).
	/// </summary>
	internal sealed class ServiceProvider
	{
		private readonly ConnectionSession connection;

		public ServiceProvider(ConnectionSession connection)
		{
			this.connection = connection;
		}

		public IParameterBag iR(string name)
		{
			return new ConnectionBag(connection);
		}
	}

	/// <summary>The settings of a connection seen as a set of named values: what is set here is a connection property.</summary>
	internal sealed class ConnectionBag : IParameterBag
	{
		private readonly ConnectionSession connection;

		public ConnectionBag(ConnectionSession connection)
		{
			this.connection = connection;
		}

		public string GetValue(string name) { return connection.GetConnectionProperty(name); }
		public string hJ(string name, int index) { return index == 0 ? GetValue(name) : null; }
		public int GetValueCount(string name) { return GetValue(name) == null ? 0 : 1; }
		public string[] iZ() { return connection.ListConnectionPropertyNames().ToArray(); }
		public void Set(string name, string value) { connection.SetConnectionProperty(name, value); }
		public void mQ(string name, string value, int index) { Set(name, value); }
		public void wK(string name) { Set(name, null); }
		public bool wn() { return false; }
		public string Get(string name) { return GetValue(name); }

		public Hashtable wt()
		{
			Hashtable table = new Hashtable(StringComparer.OrdinalIgnoreCase);
			foreach (string name in iZ())
			{
				table[name] = GetValue(name);
			}
			return table;
		}

		public string[] GetNamesLike(string pattern)
		{
			System.Text.RegularExpressions.Regex like = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace("\\*", ".*") + "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
			return Array.FindAll(iZ(), n => like.IsMatch(n));
		}
	}

	/// <summary>An object kept in a connection's session cache that holds cached data of its own (ClearCaches drops it).</summary>
	internal interface IClearableCache
	{
		void ClearCaches();
	}

	/// <summary>Objects a connection keeps between requests by key (the account token resolvers by access token).</summary>
	internal sealed class SessionCache
	{
		private readonly Dictionary<string, object> items = new Dictionary<string, object>();

		public object Get(string key)
		{
			object value;
			lock (items)
			{
				return key != null && items.TryGetValue(key, out value) ? value : null;
			}
		}

		public void Put(string key, object value)
		{
			lock (items)
			{
				items[key] = value;
			}
		}
	}

	internal partial class ConnectionSession
	{
		private readonly SessionCache sessionCache = new SessionCache();

		public SessionCache GetSessionCache()
		{
			return sessionCache;
		}
	}

	internal static partial class Strings
	{
		/// <summary>The message of an exception.</summary>
		public static string GetMessage(Exception e)
		{
			return LT(e);
		}

		/// <summary>Text from the bytes of the embedded client key: hidden data, not decoded here.</summary>
		public static string GetString(byte[] value)
		{
			throw new NotSupportedException("The embedded client secret is hidden data and is not decoded by this build.");
		}
	}
}
