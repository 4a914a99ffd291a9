/*
 * Type converter that treats property values as plain strings and offers a drop-down list taken
 * from the property's CandidateValueAttribute.
 */
namespace System.Data.CData.SharePoint
{
    using System.ComponentModel;
    using System.Globalization;

    public class SharePointConnectionStringBuilderConverter : TypeConverter {
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destType) { return true; }
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType) { return true; }
        /// <summary>
        /// Both conversions use "as", so any non-string value becomes null.
        /// </summary>
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType) { return (value as String); }
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) { return (value as String); }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context) { return true; }
        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            CandidateValueAttribute attribute = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
            if (null != attribute)
            {
                string str = attribute.Value;
                // Splits on commas without trimming, e.g. "NTLM,Basic" gives two entries, and "a,
                // b" gives "a" and " b".
                return new StandardValuesCollection(str.Split(','));
            }
            // With no CandidateValueAttribute, the base converter decides the standard values.
            return base.GetStandardValues(context);
        }
    }
}
