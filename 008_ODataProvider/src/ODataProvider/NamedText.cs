/*
 * Holds a label and a detail string, both starting empty.
 */
using System;
namespace ODataProvider
{
	internal class NamedText
	{
		public System.String Label = "";
		public System.String Detail = "";
	}
}
