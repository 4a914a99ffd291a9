/*
 * Hands the property grid the connection string builder's properties in a fixed order. The grid is
 * found through the editor service that the context supplies. When that service is a control whose
 * parent is a PropertyGrid sorting alphabetically, the descriptors from TypeDescriptor are
 * returned unsorted.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// Shows the builder's properties grouped by category (Authentication, SSH, SSL, Firewall,
	/// Logging, Schema, the rest), unless the grid sorts alphabetically.
	/// </summary>
	public class MySQLConnectionStringBuilderPropertySorter : ExpandableObjectConverter
	{
		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);

			// A null context, or a service that is not a Control, leaves grid null, so the named
			// order below is applied.
			var grid = context == null ? null : context.GetService(typeof(IWindowsFormsEditorService)) as Control;
			if (grid != null && grid.Parent is PropertyGrid && ((PropertyGrid)(grid.Parent)).PropertySort == PropertySort.Alphabetical)
				return pdc;

			// Sort puts the listed names first in array order, with each group alphabetical within
			// itself, and then adds any unlisted property in the collection's default order.
			return pdc.Sort(new string[] {
					"Database",
					"Password",
					"Port",
					"Server",
					"User",
					"UseSSL",
					"SSHClientCert",
					"SSHClientCertPassword",
					"SSHClientCertSubject",
					"SSHClientCertType",
					"SSHPassword",
					"SSHPort",
					"SSHServer",
					"SSHServerFingerPrint",
					"SSHUser",
					"UseSSH",
					"SSLClientCert",
					"SSLClientCertPassword",
					"SSLClientCertSubject",
					"SSLClientCertType",
					"FirewallPassword",
					"FirewallPort",
					"FirewallServer",
					"FirewallType",
					"FirewallUser",
					"Logfile",
					"MaxLogFileCount",
					"MaxLogFileSize",
					"Verbosity",
					"Location",
					"Tables",
					"Views",
					"Characterset",
					"ConnectionLifeTime",
					"IntegratedSecurity",
					"MaxRows",
					"Other",
					"PoolIdleTimeout",
					"PoolMaxSize",
					"PoolMinSize",
					"PoolWaitTime",
					"QueryPassthrough",
					"Readonly",
					"ReturnCatalog",
					"RTK",
					"SSLServerCert",
					"Timeout",
					"UseConnectionPooling",
					"ZeroDatesToNull"
				});
		}
	}
}
