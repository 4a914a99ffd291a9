/*
 * Makes the connection-string builder expandable in a property grid and orders its properties by
 * connection area rather than alphabetically, unless the hosting grid is set to sort
 * alphabetically.
 */
using System;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace System.Data.CData.GoogleSheets {
	public class GoogleSheetsConnectionStringBuilderPropertySorter : ExpandableObjectConverter {
		public override bool GetPropertiesSupported(ITypeDescriptorContext context) {
			// allow expansion with the [+] sign next to the property name
			return true;
		}

		/// <summary>
		/// The properties come from TypeDescriptor filtered by the given attributes; only their
		/// order is changed here.
		/// </summary>
		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes) {
			PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);
			// The alphabetical order is kept only when the editor service is a Control whose
			// parent PropertyGrid sorts alphabetically; any other host, or a service that is not a
			// Control, gets the fixed order.
			System.Windows.Forms.Control c = context.GetService(typeof(IWindowsFormsEditorService)) as System.Windows.Forms.Control;
			if (c != null && c.Parent is PropertyGrid && ((PropertyGrid)c.Parent).PropertySort == PropertySort.Alphabetical) {
				return pdc;
			}
			// Properties named here come first in exactly this order, and any property not listed
			// follows them in the default alphabetical order of PropertyDescriptorCollection.Sort.
			return pdc.Sort(new string[]{"TeamDriveSupport","PrimaryKeyIdentifier","AutoAdjustRange","ConnectionLifeTime","DateTimeRenderOption","DeleteRowOrColumn","Header","InsertDataOption","MaxRows","Orientation","Other","PageSize","PercentageToDecimal","PoolIdleTimeout","PoolMaxSize","PoolMinSize","PoolWaitTime","PseudoColumns","Readonly","RowScanDepth","RTK","ShowEmptyRows","ShowTrashedFiles","SSLServerCert","SupportEnhancedSQL","Timeout","TypeDetectionScheme","UseConnectionPooling","UseSimpleNames","ValueInputOption","ValueRenderOption","InitiateOAuth","OAuthAccessToken","OAuthClientId","OAuthClientSecret","OAuthRefreshToken","OAuthSettingsLocation","OAuthVerifier","OAuthJWTCert","OAuthJWTCertType","OAuthJWTCertPassword","OAuthJWTCertSubject","OAuthJWTIssuer","OAuthJWTSubject","AutoCache","CacheConnection","CacheLocation","CacheMetadata","CacheProvider","CacheTolerance","Offline","APIKey","DefineTables","FolderId","FolderName","Spreadsheet","NullValueMode","FirewallType","FirewallServer","FirewallUser","FirewallPassword","FirewallPort","Logfile","MaxLogFileCount","MaxLogFileSize","Verbosity","ProxyAutoDetect","ProxyServer","ProxyAuthScheme","ProxyUser","ProxyPassword","ProxyPort","ProxySSLType","ProxyExceptions","Location","Tables","Views"});
		}
	}
}
