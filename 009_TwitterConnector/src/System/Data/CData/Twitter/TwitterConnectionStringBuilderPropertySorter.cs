/*
 * Supplies the property list a PropertyGrid shows for the connection string builder, expanded and
 * in a fixed order of connection settings. GetProperties reads the value's descriptors with the
 * given attribute filter. Unless the grid hosting the editor is set to alphabetical sort, it then
 * reorders them by the name list.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace System.Data.CData.Twitter
{
	/// <summary>
	/// As an ExpandableObjectConverter it lets the builder show as an expandable node whose
	/// children come from GetProperties.
	/// </summary>
	public class TwitterConnectionStringBuilderPropertySorter : ExpandableObjectConverter
	{

		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			//always return true as we want to sort	
			return true;
		}

		/// <summary>
		/// PropertyDescriptorCollection.Sort puts the listed names first in list order, then the
		/// rest in its default order; listed names the value lacks are skipped.
		/// </summary>
		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			//Create a collection object to hold property descriptors
			PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);

			// Dont order properties in the arrangement
			// if root is a PropertyGrid AND PropertySort property is explicitly set to PropertySort.Alphabetical
			var grid = context.GetService(typeof(IWindowsFormsEditorService)) as Control;
			// The editor service is cast to a Control and its parent is checked; when either is
			// missing, as outside a PropertyGrid, the fixed order is applied.
			if (grid != null && grid.Parent is PropertyGrid && ((PropertyGrid)(grid.Parent)).PropertySort == PropertySort.Alphabetical)
				return pdc;

			//Return rearranged property collection
#pragma warning disable 0618
			return pdc.Sort(new string[] {
					"OAuthClientId",
					"OAuthClientSecret",
					"OAuthAccessToken",
					"OAuthAccessTokenSecret",
					"AccountId",
					"CallbackURL",
					"UseAppOnlyAuthentication",
					"IsPremiumTwitter",
					"ConnectionLifeTime",
					"MaxRateLimitDelay",
					"MaxRows",
					"Other",
					"PoolIdleTimeout",
					"PoolMaxSize",
					"PoolMinSize",
					"PoolWaitTime",
					"PseudoColumns",
					"Readonly",
					"RTK",
					"SearchTerms",
					"SSLServerCert",
					"StreamPageSize",
					"StreamTimeout",
					"SupportEnhancedSQL",
					"Timeout",
					"UseConnectionPooling",
					"AutoCache",
					"CacheConnection",
					"CacheLocation",
					"CacheMetadata",
					"CacheProvider",
					"CacheTolerance",
					"Offline",
					"FirewallType",
					"FirewallServer",
					"FirewallUser",
					"FirewallPassword",
					"FirewallPort",
					"Logfile",
					"MaxLogFileCount",
					"MaxLogFileSize",
					"Verbosity",
					"InitiateOAuth",
					"OAuthSettingsLocation",
					"ProxyAutoDetect",
					"ProxyServer",
					"ProxyAuthScheme",
					"ProxyUser",
					"ProxyPassword",
					"ProxyPort",
					"ProxySSLType",
					"ProxyExceptions",
					"Location",
					"Tables",
					"Views"
				});
#pragma warning restore 0618
		}

	}
}
