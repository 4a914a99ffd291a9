/*
 * Holds one name and one value string in public mutable fields.
 */
namespace ODataProvider
{
	internal class NameValue
	{
		public NameValue(string field, string to)
		{
			this.Name = field;
			this.Value = to;
		}
		
		public string Name;
		public string Value;
	}
}
