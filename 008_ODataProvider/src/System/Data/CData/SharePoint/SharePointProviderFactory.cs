/*
 * Provides one shared factory whose Create methods return new SharePoint connection, command,
 * parameter, adapter and builder objects. Through IServiceProvider, it returns the Entity
 * Framework provider services only when the caller asks for the DbProviderServices type captured
 * during static initialization, loading them by reflection.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Reflection;
using System.Security.Permissions;
using SharePointProvider;

namespace System.Data.CData.SharePoint
{
	public class SharePointProviderFactory : DbProviderFactoryBase, IServiceProvider
	{

		/// <summary>
		/// Resolved once with throwOnError false, so it stays null when System.Data.Entity is
		/// absent rather than failing type initialization.
		/// </summary>
		private static Type dbProviderServicesType;

		public static SharePointProviderFactory Instance;

		static SharePointProviderFactory()
		{
			Instance = new SharePointProviderFactory();
			dbProviderServicesType = Type.GetType("System.Data.Common.DbProviderServices, System.Data.Entity, Version=3.5.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", false);
		}

		public override DbConnection CreateConnection()
		{
			return new SharePointConnection();
		}

		public override DbCommand CreateCommand()
		{
			return new SharePointCommand();
		}

		public override DbConnectionStringBuilder CreateConnectionStringBuilder()
		{
			return new SharePointConnectionStringBuilder();
		}

		public override DbParameter CreateParameter()
		{
			return new SharePointParameter();
		}

		public override DbDataAdapter CreateDataAdapter()
		{
			return new SharePointDataAdapter();
		}

		public override DbCommandBuilder CreateCommandBuilder()
		{
			return new SharePointCommandBuilder();
		}

		/// <summary>
		/// Permissions and data source enumeration are unsupported, so callers get
		/// NotSupportedException.
		/// </summary>
		public override System.Security.CodeAccessPermission CreatePermission(PermissionState state)
		{
			throw new NotSupportedException();
		}

		public override DbDataSourceEnumerator CreateDataSourceEnumerator()
		{
			throw new NotSupportedException();
		}

		object IServiceProvider.GetService(Type serviceType)
		{
			// Compares Type references; any other requested service yields null.
			if (!((object)serviceType == (object)SharePointProviderFactory.dbProviderServicesType))
			{
				return null;
			}
			// The entities assembly loads only on this path, so the factory runs without it until
			// provider services are requested; a failed load throws here.
			Assembly assembly = Assembly.Load("System.Data.CData.SharePoint.Entities, Version=16.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf");
			Type type = assembly.GetType("System.Data.CData.SharePoint.SharePointProviderServices");
			if (type == null)
			{
				return null;
			}
			// Reads the static Instance field, hence the null target; a missing type or field
			// returns null.
			FieldInfo field = type.GetField("Instance");
			if (field != null)
			{
				return field.GetValue(null);
			}
			else
			{
				return null;
			}
		}
	}
}
