/*
 * Lets a property grid offer a string setting as a drop-down: both conversions pass a string
 * through and turn any other value into null, and the standard values come from the property's
 * CandidateValue attribute.
 */
using System;
using System.ComponentModel;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// String setting converter: offers the values of the property's CandidateValue attribute.
	/// </summary>
	public class MySQLConnectionStringBuilderConverter : TypeConverter
	{
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
		{
			return true;
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
		{
			return true;
		}

		public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destType)
		{
			return value as string;
		}

		public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
		{
			return value as string;
		}

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			CandidateValueAttribute attr = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
			if (attr != null)
			{
				// A CandidateValue of "a,b,c" yields the entries a, b and c; spaces next to commas
				// are kept, since Split trims nothing.
				return new TypeConverter.StandardValuesCollection(attr.Value.Split(new char[] { ',' }));
			}

			// Without the attribute, the base converter's list is returned.
			return base.GetStandardValues(context);
		}
	}
}
