/*
 * Gives the connection string builder design-time support in a property grid. One converter passes
 * text through and fills dropdowns from CandidateValueAttribute. Another orders the properties by
 * a fixed list unless the grid is sorted alphabetically. Two modal editors let the user pick a
 * file or a folder, and two attributes carry a delimited string or an integer for a property.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Globalization;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace System.Data.CData.Facebook
{
	/// <summary>
	/// Reports that it can convert to and from every type, but both conversions only cast to
	/// string.
	/// </summary>
	public class FacebookConnectionStringBuilderConverter : TypeConverter
	{
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
		{
			return true;
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
		{
			return true;
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
		{
			// Any value that is not a string becomes null, whatever destType asks for.
			var text = value as string;
			return text;
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			var text = value as string;
			return text;
		}

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			// Reads the attribute on the property being edited. A value of "A,B,C" becomes the
			// three choices A, B and C. Split does not trim, so "A, B" yields " B" with a leading
			// space.
			var attr = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
			StandardValuesCollection svc;
			if (attr != null)
			{
				string v = attr.Value;
				svc = new StandardValuesCollection(v.Split(','));
			}
			else
				svc = base.GetStandardValues(context);
			return svc;
		}
	}

	public class FacebookConnectionStringBuilderPropertySorter : ExpandableObjectConverter
	{

		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);
			// The editor service is cast to Control to find a hosting PropertyGrid. When that grid
			// is set to Alphabetical, the unsorted collection is returned so the grid applies its
			// own order.
			Control ctl = context.GetService(typeof(IWindowsFormsEditorService)) as Control;
			if (ctl != null && ctl.Parent is PropertyGrid)
				if (((PropertyGrid)ctl.Parent).PropertySort == PropertySort.Alphabetical)
					return pdc;
			// Otherwise the listed names come first, in this order. Any property not named here
			// follows them, sorted by name.
			return pdc.Sort(new[]
				{
				"Version",
   				"AuthenticateAsPage",
   				"SearchTerms",
   				"AggregateFormat",
   				"Target",
   				"CallbackURL",
   				"InitiateOAuth",
				"OAuthAccessToken",
   				"OAuthClientId",
   				"OAuthClientSecret",
   				"OAuthSettingsLocation",
   				"AutoCache",
   				"CacheConnection",
   				"CacheLocation",
   				"CacheMetadata",
   				"CacheProvider",
   				"Offline",
   				"QueryCache",
   				"FirewallPassword",
   				"FirewallPort",
   				"FirewallServer",
   				"FirewallType",
   				"FirewallUser",
   				"Logfile",
   				"MaxLogFileSize",
   				"Verbosity",
   				"Other",
   				"PseudoColumns",
   				"Readonly",
   				"RTK",
   				"SSLServerCert",
   				"Timeout",
   				"ProxyAuthScheme",
   				"ProxyAutoDetect",
   				"ProxyPassword",
   				"ProxyPort",
   				"ProxyServer",
   				"ProxySSLType",
   				"ProxyUser",
   				"Location",
   				"Tables",
				});
		}
	}
	public class FileSelector : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			var openFileDialog = new OpenFileDialog();
			// Lets the user type the name of a file that does not exist yet, since the dialog
			// skips its existence check.
			openFileDialog.CheckFileExists = false;
			var result = openFileDialog.ShowDialog();
			if (result == DialogResult.OK)
			{
				return openFileDialog.FileName;
			}
			// If the dialog is cancelled or closed, the current value is kept unchanged.
			return value;
		}
	}

	public class FolderSelector : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			var fbd = new FolderBrowserDialog();
			var result = fbd.ShowDialog();
			if (result == DialogResult.OK)
			{
				return fbd.SelectedPath;
			}
			// As with the file picker, anything other than OK leaves the current value in place.
			return value;
		}
	}

	#region CandidateValueAttribute
	/// <summary>Defines a list of default values.</summary>
	/// <remarks>
	/// <para>
	/// The CandidateValueAttribute allows the developer to define a list of values
	/// that users can select from in the UI builder dialog.
	/// </para>
	/// </remarks>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class CandidateValueAttribute : Attribute
	{
		#region Members	
		/// <summary>
		/// Holds the comma-delimited candidate list that GetStandardValues splits into dropdown
		/// items.
		/// </summary>
		private string _value;
		public string Value
		{
			get { return _value; }
		}
		#endregion

		#region Constructor

		/// <summary>Initializes a new instance of the CandidateValueAttribute class with a list of 
		/// candidate values.
		/// </summary>
		/// <param name="value">A comma-delimited string which contains the possible values for the type.</param>
		public CandidateValueAttribute(string value)
		{
			_value = value;
		}
		#endregion
	}
	#endregion

	#region MyBrowsableAttribute
	/// <summary>Holds an integer value attached to a property.</summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class MyBrowsableAttribute : Attribute
	{
		#region Members

		/// <summary>
		/// Can only be set through NamedInt, since the constructor takes no arguments; it starts at
		/// 0.
		/// </summary>
		private int namedInt;

		public int NamedInt
		{
			get
			{
				return namedInt;
			}
			set
			{
				namedInt = value;
			}
		}

		#endregion

		#region Constructors

		// Create a default MyBrowsableAttribute value.
		public MyBrowsableAttribute()
		{
		}
		#endregion
	}
	#endregion
}
