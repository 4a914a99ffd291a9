using System;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// The comma-separated values a string setting may take, offered by
	/// MySQLConnectionStringBuilderConverter.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class CandidateValueAttribute : Attribute
	{
		private string _value;
		public string Value { get { return _value; } }
		public CandidateValueAttribute(string value)
		{
			_value = value;
		}
	}

	/// <summary>
	/// Marks a setting shown in the designer; NamedInt is the number given with it.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class MyBrowsableAttribute : Attribute
	{
		private int namedInt;
		public int NamedInt
		{
			get { return namedInt; }
			set { namedInt = value; }
		}
	}
}
