/*
 * Translates between the integer type codes declared here, OData EDM type names and short
 * lowercase type names, and merges two EDM names into one. MapSqlTypeToEdm passes a database type
 * name through ColumnInfoFactory.a and then maps the returned code to an EDM name.
 * MapEdmNameToTypeCode goes the other way for EDM names read from metadata. Codes or names with no
 * branch fall back to string types, so the mappings lose detail: Edm.Int16 comes back as
 * Int32Type, and DateType is written as Edm.DateTime.
 */
using System;
namespace ODataProvider
{
	/// <summary> Provides Odata Meta Data translations</summary>
	internal class EdmTypeMapper
	{
		/// <summary>
		/// These are the codes the mappers compare against. Any code without a branch, including
		/// StringType, ends at the string default.
		/// </summary>
		private const int BinaryType = 1;
		private const int BooleanType = 3;
		private const int DateType = 5;
		private const int DateTimeType = 6;
		private const int DecimalType = 7;
		private const int DoubleType = 8;
		private const int Int32Type = 11;
		private const int Int64Type = 12;
		private const int StringType = 16;
		private const int TimeType = 17;

		/// <summary> Returns Edm4.0 dataType </summary>
		/// <param name="dbTypeName">
		/// </param>
		/// <returns>
		/// </returns>
		public static string MapSqlTypeToEdm(string dbTypeName)
        {
	        return EdmTypeMapper.MapTypeCodeToEdm(ColumnInfoFactory.a(dbTypeName));
		}

		/// <summary> Returns EDM4.0 dataType </summary>
		/// <param name="type">
		/// </param>
		/// <returns>
		/// </returns>
		public static string MapTypeCodeToEdm(int type)
		{
            // This default covers StringType and any unmatched code, for example 0 or 99.
            string v = "Edm.String";
            
            if (type == DoubleType)
			{
                v = "Edm.Double";
			}
            else if (type == DecimalType)
			{
                v = "Edm.Decimal";
			}
            else if (type == BooleanType)
			{
                v = "Edm.Boolean";
			}
            else if (type == TimeType)
            {
                v = "Edm.Time";
            }
            else if (type == DateType || type == DateTimeType)
			{
                // Date and DateTime share one EDM name. So
                // MapEdmNameToTypeCode(MapTypeCodeToEdm(DateType)) yields DateTimeType, not
                // DateType.
                v = "Edm.DateTime";
			}
            else if (type == Int32Type)
			{
                v = "Edm.Int32";
			}
            else if (type == Int64Type)
			{
                v = "Edm.Int64";
			}
            else if (type == BinaryType)
			{
                v = "Edm.Binary";
            }
            return v;
        }

        /// <summary>
        /// Maps a type code to a data type name, so that other connectors can
        /// map the OData 4.0 EDM types, including dates and date-times.
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public static string MapTypeCodeToClrName(int type)
        {
            // This default covers StringType and every unmatched code.
            string v = "string";

            if (type == DoubleType)
            {
                v = "double";
            }
            else if (type == DecimalType)
            {
                v = "decimal";
            }
            else if (type == BooleanType)
            {
                v = "boolean";
            }
            else if (type == TimeType)
            {
                v = "time";
            }
            else if (type == DateType)
            {
                // Unlike MapTypeCodeToEdm, this method keeps date and datetime distinct.
                v = "date";
            }
            else if (type == DateTimeType)
            {
                v = "datetime";
            }
            else if (type == Int32Type)
            {
                v = "integer";
            }
            else if (type == Int64Type)
            {
                v = "long";
            }
            else if (type == BinaryType)
            {
                v = "binary";
            }
            return v;
        }

        /// <summary>
        /// Matching is by suffix, and a null edmType throws on the first EndsWith call. "Edm.Date"
        /// is tested before the DateTime names but cannot match "Edm.DateTime", since that text
        /// does not end in "Edm.Date". Anything unmatched returns StringType, including
        /// "Collection(Edm.Int32)", whose last character is ')'.
        /// </summary>
        public static int MapEdmNameToTypeCode(string edmType)
        {
	        if( edmType.EndsWith("Edm.Boolean") )
	        {
		        return BooleanType;
	        }
	        else if( edmType.EndsWith("Edm.Date") )
	        {
		        return DateType;
	        }
	        else if( edmType.EndsWith("Edm.DateTime") || edmType.EndsWith("Edm.DateTimeOffset"))
	        {
		        return DateTimeType;
	        }
	        else if( edmType.Equals("Edm.Time") || edmType.EndsWith("Edm.TimeOfDay"))
	        {
		        return TimeType;
	        }
	        else if( edmType.EndsWith("Edm.Double") || edmType.EndsWith("Edm.Single"))
	        {
		        return DoubleType;
	        }
	        else if( edmType.EndsWith("Edm.Decimal") )
	        {
		        return DecimalType;
	        }
	        else if( edmType.EndsWith("Edm.Byte") || edmType.EndsWith("Edm.SByte") || edmType.EndsWith("Edm.Int16") || edmType.EndsWith("Edm.Int32") )
	        {
		        return Int32Type;
	        }
	        else if( edmType.EndsWith("Edm.Int64"))
	        {
		        return Int64Type;
	        }
	        else if( edmType.EndsWith("Edm.Binary"))
	        {
		        return BinaryType;
	        }
            return StringType;
        }
        /// <summary>
        /// Returns the wider of two EDM names by a fixed priority: Double, Decimal, Int64, Int32,
        /// Int16, SByte, Byte. Names are compared case-insensitively. For example, ("Edm.Int32",
        /// "Edm.Decimal") gives "Edm.Decimal", and ("Edm.String", "Edm.Int32") gives "Edm.Int32".
        /// When neither name is in the list, first is returned unchanged, so ("Edm.String",
        /// "Edm.Guid") gives "Edm.String".
        /// </summary>
        public static string UnifyEdmTypes(string first, string second)
        {
            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.Double") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.Double"))
                return "Edm.Double";

            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.Decimal") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.Decimal"))
                return "Edm.Decimal";

            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.Int64") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.Int64"))
                return "Edm.Int64";

            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.Int32") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.Int32"))
                return "Edm.Int32";

            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.Int16") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.Int16"))
                return "Edm.Int16";
            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.SByte") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.SByte"))
                return "Edm.SByte";

            if (ODataProvider.StringHelper.EqualsIgnoreCase(first, "Edm.Byte") || ODataProvider.StringHelper.EqualsIgnoreCase(second, "Edm.Byte"))
                return "Edm.Byte";

            return first;

        }

	}
}
