/*
 * Orders strings alphabetically while ignoring letter case, by calling string.Compare with
 * ignoreCase set to true.
 */
using System.Collections.Generic;
namespace ODataProvider
{
	internal class CaseInsensitiveComparer : IComparer<string>
	{
		public int Compare(string a, string b)
		{
			return string.Compare(a, b, true);
		}
	}
}
