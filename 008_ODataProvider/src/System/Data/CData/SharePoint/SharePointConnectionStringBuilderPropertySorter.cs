/*
 * Expandable converter that lists an object's properties in a fixed, grouped order unless the
 * hosting property grid is set to alphabetical sorting.
 */
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using System.ComponentModel;

namespace System.Data.CData.SharePoint {
  public class SharePointConnectionStringBuilderPropertySorter : ExpandableObjectConverter {
    public override bool
    GetPropertiesSupported(ITypeDescriptorContext context) {
      return true;
    }

    public override PropertyDescriptorCollection
    GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes) {
      PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);
      // The editor service is cast to Control to reach its parent grid; when the service is absent
      // or is not a Control placed directly in a PropertyGrid, the fixed order below applies.
      Control ctrl = context.GetService(typeof(IWindowsFormsEditorService)) as Control;
      if (ctrl != null && ctrl.Parent is PropertyGrid &&
          ((PropertyGrid) ctrl.Parent).PropertySort == PropertySort.Alphabetical) {
        return pdc;
      }
      // PropertyDescriptorCollection.Sort puts the listed names first in this order and appends
      // every other property alphabetically, so a property missing from the list still appears,
      // only at the end.
      return
        pdc.Sort(new string[] {
          "URL","User","Password","SharePointEdition","AuthScheme","UseSSO","SSLClientCert","SSLClientCertType","SSLClientCertPassword","SSLClientCertSubject","AutoCache","CacheConnection","CacheLocation","CacheMetadata","CacheProvider","CacheTolerance","Offline","FirewallType","FirewallServer","FirewallUser","FirewallPassword","FirewallPort","KerberosKDC","KerberosRealm","KerberosSPN","Logfile","MaxLogFileCount","MaxLogFileSize","Verbosity","CalculatedDataType","ConnectionLifeTime","ContinueOnError","CreateIDColumns","FolderOption","MaxRows","Other","PageSize","PoolIdleTimeout","PoolMaxSize","PoolMinSize","PoolWaitTime","PseudoColumns","Readonly","RTK","ShowHiddenColumns","ShowPredefinedColumns","ShowVersionViews","SSLServerCert","SSODomain","STSURL","SupportEnhancedSQL","Timeout","UseConnectionPooling","UseDisplayNames","UseSimpleNames","CallbackURL","InitiateOAuth","OAuthAccessToken","OAuthClientId","OAuthClientSecret","OAuthSettingsLocation","OAuthVerifier","ProxyAutoDetect","ProxyServer","ProxyAuthScheme","ProxyUser","ProxyPassword","ProxyPort","ProxySSLType","ProxyExceptions","Location","Schema","Tables","Views"});
    }
  }
}
