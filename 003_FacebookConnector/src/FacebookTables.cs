/*
 * Holds a shared, static two-level string map and a per-instance string-to-string map, with
 * instance creation restricted to the class itself.
 */
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Drawing.Design;
using System.Runtime.CompilerServices;
using System.Xml.Schema;
using System.Xml.Serialization;
namespace FacebookConnector
{
	// Token: 0x0200003F RID: 63
	internal partial class FacebookTables
	{
		// Token: 0x04003EE1 RID: 16097
		private static ConnectionDictionary<string, ConnectionDictionary<string, string>> tables;

		// Token: 0x04003EE2 RID: 16098
		private ConnectionDictionary<string, string> entries = new ConnectionDictionary<string, string>();

		/// <summary>
		/// Being private, only code within FacebookTables, including its other partial parts, can
		/// create instances.
		/// </summary>
		private FacebookTables()
		{
		}
	}
}
