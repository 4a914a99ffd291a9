/*
 * Answers schema queries by passing them to a schema definition supplied at construction. When
 * none was supplied, listing gives an empty list and lookup gives null instead of throwing.
 */
using System.Data.Common;
using System.Data.SqlTypes;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Drawing.Design;
using System.Xml.Serialization;
using System.Management;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Security.Permissions;
using System.Security.Authentication;
using System.Net.Security;
using System.Transactions;
using System.Data.CData.SharePoint;

namespace ODataProvider
{
    internal class SharePointSchemaProvider : RowFilter
    {
		/// <summary>
		/// May be null; both methods check it before use, so callers need not.
		/// </summary>
		private ISchemaDefinition schemaDefinition;

		public SharePointSchemaProvider(ISchemaDefinition schemaDefinition)
		{
			this.schemaDefinition = schemaDefinition;
		}

		public ValueList<string> ListSchemaNames()
		{
			ValueList<string> schemaNames;
			if (schemaDefinition == null)
			{
				schemaNames = new ValueList<string>();
			}
			else
			{
				// The cast needs the returned object to be a ValueList<string> at run time; any
				// other type throws InvalidCastException.
				schemaNames = (ValueList<string>)schemaDefinition.ListSchemas();
			}
			return schemaNames;
		}

		public string GetSchemaDefinition(string schemaName)
		{
			string schema;
			if (schemaDefinition == null)
			{
				// Callers must handle null, which is returned for any name whenever no definition
				// was supplied.
				schema = null;
			}
			else
			{
				schema = schemaDefinition.GetSchema(schemaName);
			}
			return schema;
		}
	}
}
