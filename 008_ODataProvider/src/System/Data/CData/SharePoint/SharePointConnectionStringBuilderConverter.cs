/*
 * Converter that passes values through as strings and offers standard values taken from a
 * property's CandidateValueAttribute. It reports every conversion as possible, while ConvertTo and
 * ConvertFrom return null for any value that is not already a string. Without the attribute,
 * standard values come from the base converter.
 */
using System.Globalization;
using System.ComponentModel;

namespace System.Data.CData.SharePoint {
  public class SharePointConnectionStringBuilderConverter : TypeConverter {
    public override bool CanConvertTo(ITypeDescriptorContext context, Type destType) {
      return true;
    }
    public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType) {
      return true;
    }
    public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType) {
      return value as string;
    }
    public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
      return value as string;
    }

    public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
      return true;
    }

    public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
      CandidateValueAttribute candidateValues = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];

      if (candidateValues != null) {
        string val = candidateValues.Value;
        // The text is split on commas with no trimming, so "A,B,C" gives three entries but "A, B"
        // gives "A" and " B".
        return new TypeConverter.StandardValuesCollection(val.Split(','));
      }
      else {
        return base.GetStandardValues(context);
      }
    }

  }
}
