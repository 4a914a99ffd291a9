using System.Runtime;

namespace System.Data.CData.Twitter {
	/// <summary>
	/// Holds the comma-separated candidate values read by the connection settings converter.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class CandidateValueAttribute : Attribute {
    private string _value;
    public string Value { get { return _value; } }
    public CandidateValueAttribute(string value) {
			_value = value;
		}
	}
}
