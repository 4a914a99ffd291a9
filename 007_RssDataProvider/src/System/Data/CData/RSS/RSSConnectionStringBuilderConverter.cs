// The design-time helpers of RSSConnectionStringBuilder (its attributes name them), modelled on
// the other parts' builders.
namespace System.Data.CData.RSS
{
    using System.ComponentModel;
    using System.Drawing.Design;
    using System.Globalization;
    using System.Windows.Forms;
    using System.Windows.Forms.Design;

    /// <summary>Passes strings through and offers the CandidateValue list as a drop-down.</summary>
    public class RSSConnectionStringBuilderConverter : TypeConverter
    {
        /// <summary>
        /// Every type is accepted both ways, but the conversions below only pass strings through,
        /// so any non-string value converts to null.
        /// </summary>
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destType) => true;

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType) => true;

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType) => value as string;

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) => value as string;

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context) => true;

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            // The CandidateValue attribute is read off the property being edited, so the context
            // and its PropertyDescriptor must be non-null here.
            var attr = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
            // Example: a value "x,y" offers x and y. The split does not trim, so "x, y" would
            // offer " y" with its leading space. Without the attribute the base converter's values
            // are returned.
            return attr != null ? new StandardValuesCollection(attr.Value.Split(',')) : base.GetStandardValues(context);
        }
    }

    /// <summary>Orders the builder's properties in a property grid, unless it sorts them alphabetically.</summary>
    public class RSSConnectionStringBuilderPropertySorter : ExpandableObjectConverter
    {
        public override bool GetPropertiesSupported(ITypeDescriptorContext context) => true;

        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {
            PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);
            // The editor service is asked for as a Control so that its parent PropertyGrid can be
            // reached. When the context is null or the service is not a Control, the fixed order
            // below is used.
            Control ctl = context == null ? null : context.GetService(typeof(IWindowsFormsEditorService)) as Control;
            if (ctl != null && ctl.Parent is PropertyGrid && ((PropertyGrid)ctl.Parent).PropertySort == PropertySort.Alphabetical)
            {
                return pdc;
            }
            // Sort with names puts the listed properties first, in this order, grouped as
            // connection, cache, firewall, logging, schema, other settings, pooling, proxy and
            // SSL; any property not listed comes after them.
            return pdc.Sort(new[]
            {
                "URI", "Format", "AuthScheme", "User", "Password", "AuthToken",
                "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "CacheTolerance", "Offline",
                "FirewallPassword", "FirewallPort", "FirewallServer", "FirewallType", "FirewallUser",
                "Logfile", "MaxLogFileCount", "MaxLogFileSize", "Verbosity",
                "GenerateSchemaFiles", "Location", "Tables", "Views",
                "MaxRows", "Other", "PseudoColumns", "RTK", "SupportEnhancedSQL", "Timeout",
                "ConnectionLifeTime", "PoolIdleTimeout", "PoolMaxSize", "PoolMinSize", "PoolWaitTime", "UseConnectionPooling",
                "ProxyAuthScheme", "ProxyAutoDetect", "ProxyExceptions", "ProxyPassword", "ProxyPort", "ProxyServer", "ProxySSLType", "ProxyUser",
                "SSLServerCert",
            });
        }
    }

    /// <summary>Lets the user pick a file path for a string property.</summary>
    public class FileSelector : UITypeEditor
    {
        /// <summary>
        /// Modal makes the grid offer a button that opens the dialog in EditValue.
        /// </summary>
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) => UITypeEditorEditStyle.Modal;

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            // With CheckFileExists off, a path to a file that does not exist yet can be chosen.
            using (var dialog = new OpenFileDialog { CheckFileExists = false })
            {
                // Cancelling the dialog keeps the old value.
                return dialog.ShowDialog() == DialogResult.OK ? dialog.FileName : value;
            }
        }
    }

    /// <summary>Lets the user pick a folder path for a string property.</summary>
    public class FolderSelector : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) => UITypeEditorEditStyle.Modal;

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            using (var dialog = new FolderBrowserDialog())
            {
                // Cancelling the dialog keeps the old value.
                return dialog.ShowDialog() == DialogResult.OK ? dialog.SelectedPath : value;
            }
        }
    }

    /// <summary>The values a property offers (comma-delimited).</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
    public sealed class CandidateValueAttribute : Attribute
    {
        /// <summary>
        /// The list is kept as one string; RSSConnectionStringBuilderConverter.GetStandardValues
        /// splits it on commas.
        /// </summary>
        public CandidateValueAttribute(string value) { Value = value; }

        public string Value { get; }
    }
}
