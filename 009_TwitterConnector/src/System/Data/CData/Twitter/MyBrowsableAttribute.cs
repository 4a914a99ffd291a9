using System.Runtime;

namespace System.Data.CData.Twitter {
	/// <summary>
	/// Marker attribute for properties carrying one integer named value.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class MyBrowsableAttribute : Attribute {
    public MyBrowsableAttribute() {
		}
    private int namedInt;
    public int NamedInt {
      get { return namedInt; }
      set { namedInt = value; }
    }
	}
}
