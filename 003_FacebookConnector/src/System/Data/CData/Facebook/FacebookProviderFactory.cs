using FacebookConnector;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Reflection;
using System.Security;
using System.Security.Permissions;

namespace System.Data.CData.Facebook
{
	/// <summary>
	/// Represents a set of methods for creating instance of the CData Facebook data provider's implementation of the data source classes.
	/// </summary>
	public class FacebookProviderFactory : ProviderFactoryBase, IServiceProvider
	{
		private static Type dbProviderServicesType;
		public static FacebookProviderFactory Instance;

		static FacebookProviderFactory()
		{
			Instance = new FacebookProviderFactory();
			// Resolved once through the given Entity Framework name. It stays null when that
			// assembly cannot be loaded.
			dbProviderServicesType = Type.GetType("System.Data.Common.DbProviderServices, System.Data.Entity, Version=3.5.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", false);
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data providers connection class.
		/// </summary>
		/// <returns>A new instance of FacebookConnection.</returns>
		public override DbConnection CreateConnection()
		{
			return new FacebookConnection();
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data provider's command class.
		/// </summary>
		/// <returns>A new instance of FacebookCommand.</returns>
		public override DbCommand CreateCommand()
		{
			return new FacebookCommand();
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data provider's connection string builder class.
		/// </summary>
		/// <returns>A new instance of FacebookConnectionStringBuilder.</returns>
		public override DbConnectionStringBuilder CreateConnectionStringBuilder()
		{
			return new FacebookConnectionStringBuilder();
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data provider's parameter class.
		/// </summary>
		/// <returns>A new instance of FacebookParameter.</returns>
		public override DbParameter CreateParameter()
		{
			return new FacebookParameter();
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data provider's data adapter class.
		/// </summary>
		/// <returns>A new instance of FacebookDataAdapter.</returns>
		public override DbDataAdapter CreateDataAdapter()
		{
			return new FacebookDataAdapter();
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data provider's command builder class.
		/// </summary>
		/// <returns>A new instance of FacebookCommandBuilder.</returns>
		public override DbCommandBuilder CreateCommandBuilder()
		{
			return new FacebookCommandBuilder();
		}

		/// <summary>
		/// Returns a new instance of the CData Facebook data provider's data source enumerator class.
		/// Note: the CData Facebook data provider does not support the specific use of this method.
		/// </summary>
		public override DbDataSourceEnumerator CreateDataSourceEnumerator()
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Returns an instance of the provider's class that implements the System.Security.CodeAccessPermission class.
		/// </summary>
		public override CodeAccessPermission CreatePermission(PermissionState state)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Returns information about the provider.
		/// </summary>
		public static Dictionary<string, string> GetInformation(string platform)
		{
			Dictionary<string, string> results = new Dictionary<string, string>();
			results.Add("Product", ProviderSettings.GetDefaultValue("Product"));
			results.Add("Version", ProviderSettings.GetDefaultValue("Version"));
			results.Add("Datasource", ProviderSettings.GetDefaultValue("Datasource"));
			results.Add("NodeId", ProviderSettings.GetDefaultValue("NodeId"));
			results.Add("HelpURL", ProviderSettings.GetDefaultValue("HelpURL"));
			results.Add("SKU", ProviderSettings.GetDefaultValue("SKU"));
			results.Add("License", ProviderSettings.GetDefaultValue("License"));
			results.Add("Location", ProviderSettings.GetDefaultValue("Location"));
			results.Add("Environment", ProviderSettings.GetDefaultValue("Environment"));
			results.Add("DataSyncVersion", ProviderSettings.GetDefaultValue("DataSyncVersion"));
			results.Add("DataSyncCategory", ProviderSettings.GetDefaultValue("DataSyncCategory"));
			results.Add("AppCfg", ProviderSettings.GetDefaultValue("AppCfg"));
			// The entry name comes from the option's ToString, not from a fixed string.
			results.Add(global::EvdeFen.Sql.DbOptions.PreferredCacheOptions.ToString(), ConnectorConfiguration.optionBuilder.GetConfigAsString(global::EvdeFen.Sql.DbOptions.PreferredCacheOptions));

			return results;
		}

		/// <summary>
		/// Return the provider's service class.
		/// </summary>
		/// <param name="serviceType">Is the type of service object to get.</param>
		/// <returns>An object, dependent on the platform.</returns>
		object IServiceProvider.GetService(Type serviceType)
		{
			// Only the DbProviderServices request is answered. Every other service type gets null.
			if (serviceType == dbProviderServicesType)
			{
				// The entities assembly is loaded only when a caller asks for the provider
				// services. A load failure surfaces as an exception from Assembly.Load.
				Assembly assembly = Assembly.Load("System.Data.CData.Facebook.Entities, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf");
				if (assembly != null)
				{
					Type type = assembly.GetType("System.Data.CData.Facebook.FacebookProviderServices");
					if (type != null)
					{
						FieldInfo field = type.GetField("Instance");
						if (field != null)
						{
							// A static field, so null is passed as the target object.
							return field.GetValue(null);
						}
					}
				}
			}
			return null;
		}
	}
}
