/*
 * Defines builder property attributes: CandidateValueAttribute carries a comma-separated list of
 * allowed values, and MyBrowsableAttribute carries a single integer.
 */
using System;

namespace System.Data.CData.GoogleSheets {
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class CandidateValueAttribute : System.Attribute {
		string _value;
		
		public string Value {
			get { return _value; }
		}
		/// <summary>
		/// The connection-string builder converter splits this text on commas for its drop-down.
		/// </summary>
		public CandidateValueAttribute(string value) {
			_value = value;
		}
	}

	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class MyBrowsableAttribute : System.Attribute {
		private int namedInt;
		
		public MyBrowsableAttribute () {
		}
		 
		public int NamedInt {
			get {
				return namedInt;
			}
			set {
				namedInt = value;
			}
		}
	}
}
