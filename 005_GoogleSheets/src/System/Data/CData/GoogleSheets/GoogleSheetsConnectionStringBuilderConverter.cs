/*
 * Converts connection-string properties as plain strings and offers a drop-down of candidate
 * values taken from the property's CandidateValueAttribute.
 */
using System;
using System.Globalization;
using System.Security.Permissions;
using System.ComponentModel;

namespace System.Data.CData.GoogleSheets {
	public class GoogleSheetsConnectionStringBuilderConverter : TypeConverter {
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destType) {
			return true;
		}
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType) {
			return true;
		}

		/// <summary>
		/// Both directions use an as-cast, so any non-string value converts to null.
		/// </summary>
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType) {
			return value as string;
		}
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
			return value as string;
		}

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
			return true;
		}
		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
			// The attribute text is split on commas without trimming, so "A,B" offers A and B
			// while "A, B" offers " B"; without the attribute the base converter's values are
			// used.
			CandidateValueAttribute attr = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
			if (null != attr) {
				string[] values = attr.Value.Split(',');
				return new StandardValuesCollection(values);
			} else {
				return base.GetStandardValues(context);
			}
		}
	}
}
