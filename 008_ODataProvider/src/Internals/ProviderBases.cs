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

namespace ODataProvider
{
	/// <summary>The licence object the connection's licence provider hands out: the saved key as bytes (none when null).</summary>
	internal sealed class ByteLicense : System.ComponentModel.License
	{
		private byte[] key;

		public ByteLicense(byte[] key) { this.key = key; }

		/// <summary>The saved key (without its closing zero), or "" when none.</summary>
		public override string LicenseKey
		{
			get { return this.key == null ? "" : System.Text.Encoding.Default.GetString(this.key).TrimEnd('\0'); }
		}

		public override void Dispose() { this.key = null; }
	}
}
