using System;
using System.ComponentModel;

namespace System.Data.CData.Twitter
{
	public class TwitterConnectionStringBuilderConverter : TypeConverter
	{

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
		{
			//always return true as a valid string can always be created from a ConnectionStringBuilder
			return true;
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
		{
			//always return true as a ConnectionStringBuilder can be created from any string
			return true;
		}

		public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destType)
		{
			//Return the value as string.
			return value as string;
		}

		public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
		{
			//This converter will only ever work as a string <--> string
			return value as string;
		}

		/// <summary>
		/// Determine if standard values are supported by this TwitterConnectionStringBuilderConverter
		/// </summary>
		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			// Search the attribute on the property first and get candidate values
			CandidateValueAttribute attr = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
			if (attr != null)
			{
				string v = attr.Value;
				return new TypeConverter.StandardValuesCollection(v.Split(new char[] { ',' }));
			}

			return base.GetStandardValues(context);
		}
	}
}
