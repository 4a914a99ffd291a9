using System;
using System.Data.Common;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>The base of the public command: the reader it gave last, and the statement's parser and parameters.</summary>
	public abstract class CommandBase : DbCommand
	{
		internal DbDataReader providerdataReader;

		internal abstract SqlParser GetSqlParser(string commandText);

		internal abstract QueryParameterCollection DeriveParameters();
	}
}

namespace SharePointProvider
{
	/// <summary>The base of the provider's factory.</summary>
	public abstract class DbProviderFactoryBase : DbProviderFactory
	{
	}
}
