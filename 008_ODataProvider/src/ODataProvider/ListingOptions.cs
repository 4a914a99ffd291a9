namespace ODataProvider
{
	/// <summary>How tables or views are listed: y per catalog and schema scope, I with hidden ones, x extended.</summary>
	internal sealed class ListingOptions
	{
		public bool y;
		public bool I;
		public bool x;
	}

	/// <summary>How columns are listed: e per scope, X with hidden ones, v all columns, B keys first.</summary>
	internal sealed class ColumnQueryOptions
	{
		public bool e;
		public bool X;
		public bool v;
		public bool B;
	}

	/// <summary>How procedures are listed: e per scope, X with hidden ones, v sorted.</summary>
	internal sealed class ProcedureOptions
	{
		public bool e;
		public bool X;
		public bool v;
	}

	/// <summary>How procedure parameters are listed: Y per procedure, h with hidden procedures, w with the return value.</summary>
	internal sealed class ProcedureParameterOptions
	{
		public bool Y;
		public bool h;
		public bool w;
	}

	/// <summary>How indexes are listed: s per table, M with hidden columns, f primary keys only.</summary>
	internal sealed class IndexOptions
	{
		public bool s;
		public bool M;
		public bool f;
	}

	/// <summary>
	/// A restriction on a metadata list: its kind (w: 0 none, 1 exact name, 4 LIKE pattern, 1001
	/// hidden items out), the value and the property it applies to.
	/// </summary>
	internal sealed class Restriction
	{
		public int w;
		public string Value;
		public string Property;

		public Restriction(int kind, string value, string property)
		{
			this.w = kind;
			this.Value = value;
			this.Property = property;
		}

		/// <summary>The restriction a metadata call's argument makes: none when empty, a pattern when it holds % or _, else an exact name.</summary>
		public static Restriction G(string value, string property)
		{
			if (string.IsNullOrEmpty(value)) return new Restriction(0, null, property);
			return new Restriction(value.IndexOf('%') >= 0 || value.IndexOf('_') >= 0 ? 4 : 1, value, property);
		}
	}
}
