/*
 * Orders connection-string properties for display. The order is a fixed, grouped sequence unless
 * the hosting property grid is already sorted alphabetically.
 */
namespace System.Data.CData.SharePoint
{
    using System.ComponentModel;
    using System.Windows.Forms.Design;
    using System.Windows.Forms;

    public class SharePointConnectionStringBuilderPropertySorter : ExpandableObjectConverter {
        public override bool GetPropertiesSupported(ITypeDescriptorContext context) { return true; }
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes) {
            // Takes the value's own property descriptors, filtered by the requested attributes.
            PropertyDescriptorCollection origProps=TypeDescriptor.GetProperties(value, attributes);

            //If we're in a PropertyGrid, WindowsFormsHost, WebForms PropertyGrid, or anywhere else with an IWindowsFormsEditorService, 
            //sorting alphabetically is the default.
            Control ctlContext = context.GetService(typeof(IWindowsFormsEditorService)) as Control;
            // The editor service is found only inside a Windows Forms host. Without one, or when
            // the parent grid is not alphabetical, the fixed order below applies.
            if (null!=ctlContext && ctlContext.Parent is PropertyGrid && 
                ((PropertyGrid)ctlContext.Parent).PropertySort == PropertySort.Alphabetical) {
                    return origProps; //don't sort again!
            }

            // PropertyDescriptorCollection.Sort puts the listed names first, in this order, and
            // sorts any unlisted properties alphabetically after them.
            return origProps.Sort(new string[] {
                "URL", "User", "Password", "SharePointEdition", "AuthScheme", "AuthCookie", "UseSSO", "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "Offline", "QueryCache", "FirewallPassword", "FirewallPort", "FirewallServer", "FirewallType", "FirewallUser", "KerberosSPN", "Logfile", "MaxLogFileSize", "Verbosity", "CalculatedDataType", "ContinueOnError", "CreateIDColumns", "FolderOption", "Other", "PageSize", "PseudoColumns", "Readonly", "RTK", "ShowHiddenColumns", "ShowPredefinedColumns", "SSLServerCert", "SSODomain", "STSURL", "SupportEnhancedSQL", "Timeout", "UseDisplayNames", "UseSimpleNames", "ProxyAuthScheme", "ProxyAutoDetect", "ProxyPassword", "ProxyPort", "ProxyServer", "ProxySSLType", "ProxyUser", "Location", "Tables"
            });
        }
    }
}
