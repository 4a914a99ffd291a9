/*
 * Supplies design-time support for a connection string builder edited in a property grid. A
 * pass-through string converter offers a drop-down of choices, read from a CandidateValueAttribute
 * on the property being edited. An expandable converter puts the builder's properties in a fixed
 * order unless the grid is set to alphabetical sorting. Two modal editors let the user pick a file
 * or folder path, and MyBrowsableAttribute holds a single settable integer.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing.Design;

namespace System.Data.CData.Facebook {
  #region FacebookConnectionStringBuilderConverter Class

  /// <summary>
  /// Every conversion is reported as possible and simply casts with "as String", so any non-string
  /// value converts to null instead of throwing.
  /// </summary>
  public class FacebookConnectionStringBuilderConverter: TypeConverter {
    #region TypeConverter Overrides

    public override bool CanConvertTo(ITypeDescriptorContext context, Type destType) {
      return true;
    }

    public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType) {
      return true;
    }

    public override object ConvertTo(ITypeDescriptorContext context, Globalization.CultureInfo culture, object value, Type destType) {
      return value as String;
    }

    public override object ConvertFrom(ITypeDescriptorContext context, Globalization.CultureInfo culture, object value) {
      return value as String;
    }

    public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
      return true;
    }

    /// <summary>
    /// Reads the attribute from the property being edited, so context and its PropertyDescriptor
    /// must be non-null. The attribute value is split on commas without trimming, so "a, b" gives
    /// "a" and " b". Without the attribute, the base implementation is used, which yields no
    /// standard values.
    /// </summary>
    public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
      CandidateValueAttribute attr = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
      if (attr != null) {
        string values = attr.Value;
        return new StandardValuesCollection(values.Split(','));
      }

      return base.GetStandardValues(context);
    }
    #endregion
  }
  #endregion

  #region FacebookConnectionStringBuilderPropertySorter Class

  public class FacebookConnectionStringBuilderPropertySorter: ExpandableObjectConverter {
    #region TypeConverter Overrides

    public override bool GetPropertiesSupported(ITypeDescriptorContext context) {
      return true;
    }

    /// <summary>
    /// The editor service is looked up only to find the hosting grid. When it is not a Control, or
    /// its parent is not a PropertyGrid, the fixed order below is used.
    /// </summary>
    public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes) {
      PropertyDescriptorCollection props = TypeDescriptor.GetProperties(value, attributes);
      Control cntrl = context.GetService(typeof(IWindowsFormsEditorService)) as Control;
      if (cntrl != null && cntrl.Parent is PropertyGrid) {
        // In alphabetical mode the descriptors are returned as TypeDescriptor produced them, so
        // the grid's own sorting applies.
        if (((PropertyGrid)cntrl.Parent).PropertySort == PropertySort.Alphabetical) {
          return props;
        }
      }
      // Listed names come first in this order, and properties missing from the list follow, sorted
      // by name. A name with no matching property is ignored, so the list can be edited without
      // breaking the grid.
      return props.Sort(new string[]
      {
        "Version",
        "AuthenticateAsPage",
        "CallbackURL",
        "InitiateOAuth",
        "OAuthAccessToken",
        "OAuthClientId",
        "OAuthClientSecret",
        "OAuthSettingsLocation",
        "OAuthVerifier",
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
        "AggregateFormat",
        "Target",
        "ConnectionLifeTime",
        "MaxRows",
        "Other",
        "Pagesize",
        "PoolIdleTimeout",
        "PoolMaxSize",
        "PoolMinSize",
        "PoolWaitTime",
        "PseudoColumns",
        "Readonly",
        "RTK",
        "SSLServerCert",
        "SupportEnhancedSQL",
        "Timeout",
        "UseConnectionPooling",
        "UploadLinkedMedia",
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
        "Views",
      });
    }
    #endregion
  }
  #endregion

#region FileSelector Class

  public class FileSelector : UITypeEditor {
    #region UITypeEditor Overrides

    public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
      return UITypeEditorEditStyle.Modal;
    }

    /// <summary>
    /// Any result other than OK, such as Cancel, returns the incoming value, so the property keeps
    /// its current setting.
    /// </summary>
    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
      OpenFileDialog p = new OpenFileDialog();
      // Do not force existence of the file.
      p.CheckFileExists = false;
      DialogResult r = p.ShowDialog();
      if (r == DialogResult.OK) {
        return p.FileName;
      } else {
        return value;
      }
    }

    #endregion
  }
  #endregion

#region FolderSelector Class

  public class FolderSelector : UITypeEditor {
    #region UITypeEditor Overrides

    public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
      return UITypeEditorEditStyle.Modal;
    }

    /// <summary>
    /// Returns the chosen folder path on OK and the unchanged value otherwise. No starting folder
    /// is set from the current value.
    /// </summary>
    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
      FolderBrowserDialog p = new FolderBrowserDialog();
      DialogResult r = p.ShowDialog();
      if (r == DialogResult.OK) {
        return p.SelectedPath;
      } else {
        return value;
      }
    }

    #endregion
  }
  #endregion
  #region CandidateValueAttribute Class

  /// <summary>
  /// Allows one instance per property and is not inherited by overriding properties. Its Value is
  /// the comma-separated list that FacebookConnectionStringBuilderConverter splits into drop-down
  /// choices.
  /// </summary>
  [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
  public sealed class CandidateValueAttribute : Attribute {
    #region Fields

    private string _value;
    #endregion

    #region Properties

    public string Value {
      get {
        return _value;
      }
    }
    #endregion

    #region Constructors

    /// <summary>
    /// The string is stored as given. A null value makes GetStandardValues throw when it splits the
    /// string.
    /// </summary>
    public CandidateValueAttribute(string value)
        : base() {
      _value = value;
    }
    #endregion
  }
  #endregion

  #region MyBrowsableAttribute Class
  [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
  public sealed class MyBrowsableAttribute : Attribute {
    public MyBrowsableAttribute() : base() {
    }

    /// <summary>
    /// Defaults to 0 until set through NamedInt.
    /// </summary>
    private int namedInt;
    public int NamedInt {
      get { return namedInt; }
      set { namedInt = value; }
    }
  }
  #endregion
}
