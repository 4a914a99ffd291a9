using System;

namespace ODataProvider
{
	/// <summary>
	/// One configuration setting passed to a component: "Name" reads it, "Name=value" writes it;
	/// "Name[i]" or "Name[i]=value" names an entry of an indexed setting.
	/// </summary>
	internal sealed class IParameterSource
	{
		private string name;
		private int index = -1;
		private string value;
		private bool isGet;

		public IParameterSource(string setting)
		{
			setting = setting ?? "";
			int equals = setting.IndexOf('=');
			this.isGet = equals < 0;
			this.name = (this.isGet ? setting : setting.Substring(0, equals)).Trim();
			this.value = this.isGet ? "" : setting.Substring(equals + 1);
			int open = this.name.IndexOf('[');
			if (open > 0 && this.name.EndsWith("]"))
			{
				int.TryParse(this.name.Substring(open + 1, this.name.Length - open - 2), out this.index);
				this.name = this.name.Substring(0, open);
			}
		}

		/// <summary>Whether the setting has the name (case ignored).</summary>
		public bool r(string name) { return string.Equals(this.name, name, StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether the setting has the name (case ignored).</summary>
		public bool Matches(string name) { return this.r(name); }

		/// <summary>Whether the setting is read rather than written.</summary>
		public bool m() { return this.isGet; }

		/// <summary>Whether the setting is read rather than written.</summary>
		public bool IsGet() { return this.isGet; }

		/// <summary>The value written.</summary>
		public string j() { return this.value; }

		/// <summary>The value written.</summary>
		public string b() { return this.value; }

		/// <summary>The value written.</summary>
		public string GetValue() { return this.value; }

		/// <summary>The value written as a boolean ("true", "1", "yes" or "on").</summary>
		public bool s()
		{
			string v = this.value.Trim().ToLowerInvariant();
			return v == "true" || v == "1" || v == "yes" || v == "on";
		}

		/// <summary>The value written as a boolean.</summary>
		public bool GetBool() { return this.s(); }

		/// <summary>The value written as an integer.</summary>
		public int c()
		{
			int result;
			if (!int.TryParse(this.value.Trim(), out result)) throw new DirectoryException(202, "Invalid value for " + this.name + ".");
			return result;
		}

		/// <summary>The value written as a long integer.</summary>
		public long G()
		{
			long result;
			if (!long.TryParse(this.value.Trim(), out result)) throw new DirectoryException(202, "Invalid value for " + this.name + ".");
			return result;
		}

		/// <summary>The index of an indexed setting, -1 when none is given.</summary>
		public int l() { return this.index; }
	}
}
