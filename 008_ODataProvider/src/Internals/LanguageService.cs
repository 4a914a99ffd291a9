using System;

namespace ODataProvider
{
	/// <summary>
	/// The language service of the script runtime (args.GetService("language.service")): the script's
	/// variables by name. Without a script interpreter the one variable the operations read is
	/// "_connection", the settings of the connection the operation runs on; other names are the
	/// items set in the context under that name, or null.
	/// </summary>
	internal sealed class ScriptLanguageService
	{
		private readonly CommandArguments args;

		public ScriptLanguageService(CommandArguments args) { this.args = args; }

		/// <summary>The script variable of the name, or null.</summary>
		public BuilderState Qv(string name)
		{
			if (string.Equals(name, "_connection", StringComparison.OrdinalIgnoreCase))
			{
				EvdeFen.Sql.IDataConnection connection = args.GetContextProperty("connection") as EvdeFen.Sql.IDataConnection;
				if (connection == null) return null;
				BuilderState item = new BuilderState();
				foreach (string property in connection.ListConnectionPropertyNames())
				{
					string value = connection.GetConnectionProperty(property);
					if (value != null) item.PutValue(property, value);
				}
				return item;
			}
			return args.GetContextProperty(name) as BuilderState;
		}
	}

	internal static partial class StringHelper
	{
		/// <summary>Takes the connection's OAuth settings (OAuth*) the operation's settings don't give.</summary>
		public static void ew(BuilderState settings, BuilderState connection)
		{
			foreach (string name in connection.GetNames())
			{
				if (name.StartsWith("OAuth", StringComparison.OrdinalIgnoreCase) && IsNullOrEmpty(settings.GetValue(name))) settings.PutValue(name, connection.GetValue(name));
			}
		}
	}
}
