/*
 * Turns column metadata and raw string values into OData payloads and URL literals. BuildEntryXml
 * and BuildJsonEntry write whole entries and recurse through BuildXmlProperty and
 * BuildJsonProperty into nested navigation targets. They leave the per-value type dispatch to
 * BuildXmlValue and FormatLiteralValue, which route dates through FormatDateValue.
 * FormatLiteralCore renders a value as a typed URL literal whose syntax depends on whether
 * odataVersion is at least 4, and ParseLiteral strips that syntax off again. The static dateParser
 * is the only shared state.
 */
using System;
using System.Globalization;

namespace ODataProvider
{
	internal class ODataFormatter
	{
		private static DateTimeParser dateParser = new DateTimeParser();

		public static string NormalizeEdmType(string typeInfo)
		{
			// Matching is case-sensitive, and each listed name is assigned the same text it
			// matched, so the returned text equals the input for listed and unlisted names alike;
			// a null typeInfo throws on the first Equals call.
			if (typeInfo.Equals("Edm.Binary"))
				typeInfo = "Edm.Binary";
			else if (typeInfo.Equals("Edm.Boolean"))
				typeInfo = "Edm.Boolean";
			else if (typeInfo.Equals("Edm.Byte"))
				typeInfo = "Edm.Byte";
			else if (typeInfo.Equals("Edm.Date"))
				typeInfo = "Edm.Date";
			else if (typeInfo.Equals("Edm.DateTime"))
				typeInfo = "Edm.DateTime";
			else if (typeInfo.Equals("Edm.DateTimeOffset"))
				typeInfo = "Edm.DateTimeOffset";
			else if (typeInfo.Equals("Edm.Decimal"))
				typeInfo = "Edm.Decimal";
			else if (typeInfo.Equals("Edm.Double"))
				typeInfo = "Edm.Double";
			else if (typeInfo.Equals("Edm.Int16"))
				typeInfo = "Edm.Int16";
			else if (typeInfo.Equals("Edm.Int32"))
				typeInfo = "Edm.Int32";
			else if (typeInfo.Equals("Edm.Int64"))
				typeInfo = "Edm.Int64";
			else if (typeInfo.Equals("Edm.SByte"))
				typeInfo = "Edm.SByte";
			else if (typeInfo.Equals("Edm.Single"))
				typeInfo = "Edm.Single";
			else if (typeInfo.Equals("Edm.String"))
				typeInfo = "Edm.String";
			else if (typeInfo.Equals("Edm.Time"))
				typeInfo = "Edm.Time";
			else if (typeInfo.Equals("Edm.TimeOfDay"))
				typeInfo = "Edm.TimeOfDay";

			return typeInfo;
		}

		/// <summary>
		/// Gets the value of the specified object for the specified type.
		/// </summary>
		/// <param name="value">The object to get from.</param>
		/// <param name="type">The type to use.</param>
		/// <param name="dateFormat">The format to use for formatting Edm.Date types.</param>
		/// <param name="dateTimeFormat">The format to use for formatting Edm.DateTime types.</param>
		/// <param name="dateTimeOffsetFormat">The format to use for formatting Edm.DateTimeOffset types.</param>
		/// <param name="customDateFormat">The custom date format to use.</param>
		/// <returns>The value object.</returns>
		public static string FormatDateValue(string value, string type, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateFormat)
		{
			// The type test is case-sensitive. Edm.DateTime with a non-empty customDateFormat uses
			// the invariant-culture overload instead, and any type other than the three named here
			// is formatted with an empty format string.
			if (type.Equals("Edm.DateTime"))
			{
				if (StringHelper.IsNullOrEmpty(customDateFormat))
					value = dateParser.s(value).F().Z(dateTimeFormat);
				else
					value = dateParser.s(value).k(dateTimeFormat, false, System.Globalization.CultureInfo.InvariantCulture, customDateFormat);
			}
			else if (type.Equals("Edm.DateTimeOffset"))
				value = dateParser.s(value).Z(dateTimeOffsetFormat);
			else if (type.Equals("Edm.Date"))
				value = dateParser.s(value).F().Z(dateFormat);
			else
				value = dateParser.s(value).Z("");

			return value;
		}

		public static string BuildEntryXml(string entry, string entryEditLink, string slash, string resourceNamespace, string resourceType, StringDictionary<string, ColumnMetadata> properties, double odataVersion, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateFormat, string requestType)
		{
			CamlStringBuilder props = new CamlStringBuilder();
			KeyEnumerator itr = properties.b();
			while (itr.Dn())
			{
				ColumnMetadata odataProperty = properties.e((string)itr.DS());

				// Key columns are left out only when requestType is exactly "update"; for any
				// other request type, or a null one, every property is written.
				if (!StringHelper.IsNullOrEmpty(requestType) && requestType.Equals("update") && odataProperty.IsKey == true)
					continue; //For updates, do not send the ID in the request for consistency with ADO.NET Data Services Framework

				props.vQ(BuildXmlProperty(odataProperty, "      ", dateFormat, dateTimeFormat, dateTimeOffsetFormat, odataVersion, customDateFormat));
			}

			string _namespace = "http://docs.oasis-open.org/odata/ns";

			// Versions below 4 switch to the older dataservices namespace. From version 4 up the d
			// prefix gets "/data" appended, while the m prefix always ends in "/metadata".
			if (odataVersion < 4)
				_namespace = "http://schemas.microsoft.com/ado/2007/08/dataservices";

			// Every line is prefixed with slash except entryEditLink, which is inserted as given,
			// and the closing tag has no trailing line break. The id element appears only for a
			// non-empty entry, and the category element only for a non-empty resourceType, with
			// the XML-escaped term "namespace.type", such as "NS.Customer".
			string entryBody =
				(slash + "<entry xmlns:d=\"" + _namespace + (odataVersion >= 4 ? "/data" : "") + "\" xmlns:m=\"" + _namespace + "/metadata\"  xmlns=\"http://www.w3.org/2005/Atom\">\r\n" +
					(!StringHelper.IsNullOrEmpty(entry) ? slash + "  <id>" + entry + "</id>\r\n" : "") +
					(StringHelper.IsNullOrEmpty(resourceType) ? "" : slash + "  <category scheme=\"" + _namespace + "/scheme\" term=\"" + StringHelper.EscapeXml(resourceNamespace + "." + resourceType) + "\" />\r\n") +
					(!StringHelper.IsNullOrEmpty(entryEditLink) ? entryEditLink + "\r\n" : "") +
					slash + "  <content type=\"application/xml\">\r\n" +
					slash + "    <m:properties>\r\n" +
					props.ToString() +
					slash + "    </m:properties>\r\n" +
					slash + "  </content>\r\n" +
					slash + "</entry>");

			return entryBody;
		}

		/// <summary>
		/// Chooses one of three shapes. Navigation targets become a wrapper element whose children
		/// are rendered recursively two spaces deeper, with "#" before the type from version 4 up.
		/// A collection writes Caption verbatim as an already built fragment. Anything else becomes
		/// a single typed value from BuildXmlValue.
		/// </summary>
		private static string BuildXmlProperty(ColumnMetadata odataProperty, string spaces, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, double odataVersion, string customDateTimeFormat)
		{
			CamlStringBuilder ret = new CamlStringBuilder();
			if (odataProperty.NavigationTargets != null && odataProperty.NavigationTargets.q() > 0)
			{
				ret.vQ(spaces + "<d:" + odataProperty.InternalColumnName + " m:type=\"" + (odataVersion >= 4 ? "#" : "") + odataProperty.InternalDataType + "\">\r\n");

				KeyEnumerator itr = odataProperty.NavigationTargets.b();
				for (int i = 0; itr.Dn(); i++)
				{
					ColumnMetadata prop = odataProperty.NavigationTargets.e((string)itr.DS());
					string p = BuildXmlProperty(prop, spaces + "  ", dateFormat, dateTimeFormat, dateTimeOffsetFormat, odataVersion, customDateTimeFormat);
					// Children that render to an empty string are skipped, so a wrapper with no
					// rendered children is still written with its open and close tags.
					if (!StringHelper.IsNullOrEmpty(p))
						ret.vQ(p);
				}
				ret.vQ(spaces + "</d:" + odataProperty.InternalColumnName + ">\r\n");
			}
			else if ((odataProperty.IsCollection == true) || odataProperty.InternalDataType.StartsWith("#Collection("))
			{
				ret.vQ(spaces + odataProperty.Caption + "\r\n");
			}
			else
			{
				ret.vQ(BuildXmlValue(odataProperty, spaces, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat));
			}

			return ret.ToString();
		}

		/// <summary>
		/// Gets the entry formatted as an OData JSON object.
		/// </summary>
		/// <param name="entry">The entry id value. An '@odata.id' attribute is added.</param>
		/// <param name="odataMetadata">Text appended after the properties, if any.</param>
		/// <param name="slash">White-spaces or slash.</param>
		/// <param name="resourceNamespace">The resource namespace.</param>
		/// <param name="resourceType">The resource type.</param>
		/// <param name="properties">The nodes to serialize.</param>
		/// <param name="odataVersion">The OData version.</param>
		/// <param name="dateFormat">The format to use for formatting Edm.Date types.</param>
		/// <param name="dateTimeFormat">The format to use for formatting Edm.DateTime types.</param>
		/// <param name="dateTimeOffsetFormat">The format to use for formatting Edm.DateTimeOffset types.</param>
		/// <param name="omitProps">Whether to leave out the type annotation.</param>
		/// <param name="customDateFormat">The custom date format to use.</param>
		/// <param name="requestType">The type of request (select, insert, update, delete).</param>
		public static string BuildJsonEntry(string entry, string odataMetadata, string slash, string resourceNamespace, string resourceType, StringDictionary<string, ColumnMetadata> properties, double odataVersion, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, bool omitProps, string customDateFormat, string requestType)
		{
			CamlStringBuilder props = new CamlStringBuilder();
			string v = "";

			if (!omitProps)
			{
				// The type annotation depends on the version. From 4 up it is "@odata.type" with
				// "#" before "namespace.type", from 3 up to below 4 it is "odata.type" without
				// "#", and below 3 there is none. omitProps or an empty resourceType also drops
				// it. Example: version 4, namespace "NS" and type "Customer" give "@odata.type":
				// "#NS.Customer".
				if ((odataVersion >= 4) && !StringHelper.IsNullOrEmpty(resourceType))
					v = slash + "  \"@odata.type\": " + StringHelper.QuoteJson("#" + resourceNamespace + "." + resourceType);
				else
				{
					if ((odataVersion >= 3) && !StringHelper.IsNullOrEmpty(resourceType))
						v = slash + "  \"odata.type\": " + StringHelper.QuoteJson(resourceNamespace + "." + resourceType);
				}
			}

			props.vQ(v);

			if (!StringHelper.IsNullOrEmpty(entry))
			{
				props.vQ((props.X() > 0 ? "," : "") + "\r\n" + slash + "  \"@odata.id\": " + StringHelper.QuoteJson(entry));
			}

			KeyEnumerator itr = properties.b();
			while (itr.Dn())
			{
				ColumnMetadata odataProperty = properties.e((string)itr.DS());

				if (!StringHelper.IsNullOrEmpty(requestType) && requestType.Equals("update") && odataProperty.IsKey == true)
					continue; //For updates, do not send the ID in the request for consistency with ADO.NET Data Services Framework

				props.vQ((props.X() > 0 ? "," : "") + "\r\n");
				props.vQ(BuildJsonProperty(odataProperty, slash + "  ", dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat, odataVersion));
			}

			// The opening brace has no slash prefix while the closing one does; a non-empty
			// odataMetadata follows the properties verbatim.
			string entryBody = "{\r\n" + props.ToString() + ((!StringHelper.IsNullOrEmpty(odataMetadata) && props.X() > 0) ? ",\r\n" : "") + (StringHelper.IsNullOrEmpty(odataMetadata) ? "" : odataMetadata) + "\r\n" + slash + "}";

			return entryBody;
		}

		private static string BuildJsonProperty(ColumnMetadata odataProperty, string spaces, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, double odataVersion)
		{
			CamlStringBuilder ret = new CamlStringBuilder();
			// Navigation targets become a JSON object under the column name, with each child
			// rendered recursively two spaces deeper and separated by commas. Collection
			// properties write Caption raw after the name, so Caption must already be valid JSON
			// for that position.
			if (odataProperty.NavigationTargets != null && odataProperty.NavigationTargets.q() > 0)
			{
				ret.vQ(spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": {\r\n");

				KeyEnumerator itr = odataProperty.NavigationTargets.b();
				for (int i = 0; itr.Dn(); i++)
				{
					ColumnMetadata prop = odataProperty.NavigationTargets.e((string)itr.DS());
					string p = BuildJsonProperty(prop, spaces + "  ", dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat, odataVersion);
					if (!StringHelper.IsNullOrEmpty(p))
						ret.vQ((i > 0 ? ",\r\n" : "") + p);
				}

				ret.vQ("\r\n" + spaces + "}");
			}
			else if ((odataProperty.IsCollection == true) || odataProperty.InternalDataType.StartsWith("#Collection("))
			{
				ret.vQ(spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": ");
				ret.vQ(odataProperty.Caption);
			}
			else
			{
				string p = FormatLiteralValue(odataProperty, spaces, dateFormat, dateTimeFormat, dateTimeOffsetFormat, true, customDateTimeFormat, odataVersion);
				ret.vQ(p);
			}

			return ret.ToString();
		}

		public static string FormatJsonValue(ColumnMetadata odataProperty, string spaces, double odataVersion)
		{
			// Uses fixed ISO-style patterns and no custom format, with indent on so the column
			// name precedes the value.
			return FormatLiteralValue(odataProperty, spaces, "yyyy-MM-dd", "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.fffzzz", true, null, odataVersion);
		}

		/// <summary>
		/// Order matters here. A null or empty Caption becomes an explicit null before any type
		/// check, so later branches always see non-empty text. Collections come next, then the
		/// types written through StringHelper.sx, then booleans and dates. Any other type throws a
		/// localized error naming it.
		/// </summary>
		public static string FormatLiteralValue(ColumnMetadata odataProperty, string spaces, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, bool indent, string customDateTimeFormat, double odataVersion)
		{
			CamlStringBuilder ret = new CamlStringBuilder();

			if (odataProperty.Caption == null || odataProperty.Caption.Equals(""))
				ret.vQ(spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": null");
			else if ((odataProperty.InternalDataType.StartsWith("Collection(") || odataProperty.InternalDataType.StartsWith("#Collection(")))
			{
				string elementType = odataProperty.InternalDataType;
				// The element type is the text between the first "(" and the first ")":
				// "Collection(Edm.Int32)" gives "Edm.Int32".
				elementType = TextHelper.Substring(elementType, elementType.IndexOf('(') + 1, elementType.IndexOf(')'));

				// One scratch ColumnMetadata is reused for every element, each formatted with
				// indent false so no name prefix is written. The joined results are wrapped in
				// square brackets under the collection's own name.
				ColumnMetadata odataArrayProperty = new ColumnMetadata();
				odataArrayProperty.InternalDataType = elementType;

				string[] tmpArr = StringHelper.jC(odataProperty.Caption, true, ',');
				CamlStringBuilder tmpCombined = new CamlStringBuilder();
				foreach (string tmpStr in tmpArr)
				{
					odataArrayProperty.Caption = tmpStr;
					tmpCombined.vQ((tmpCombined.X() > 0 ? "," : "") + FormatLiteralValue(odataArrayProperty, spaces, dateFormat, dateTimeFormat, dateTimeOffsetFormat, false, customDateTimeFormat, odataVersion));
				}

				ret.vQ(indent ? (spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": ") : "");
				ret.vQ(tmpCombined.X() == 0 ? "null" : "[" + tmpCombined.ToString() + "]");
			}
			else if (!((StringHelper.IsNullOrEmpty(odataProperty.Caption) || odataProperty.InternalDataType.StartsWith("Edm.")) && (
				!odataProperty.InternalDataType.Equals("Edm.String") &&
				!odataProperty.InternalDataType.Equals("Edm.Binary") &&
				!odataProperty.InternalDataType.Equals("Edm.Duration") &&
				!odataProperty.InternalDataType.Equals("") &&
				!odataProperty.InternalDataType.Equals("Edm.Decimal") &&
				!odataProperty.InternalDataType.Equals("Edm.Double") &&
				!odataProperty.InternalDataType.Equals("Edm.Single") &&
				!odataProperty.InternalDataType.Equals("Edm.Guid") &&
				!odataProperty.InternalDataType.Equals("Edm.Int16") &&
				!odataProperty.InternalDataType.Equals("Edm.Int32")  &&
				!odataProperty.InternalDataType.Equals("Edm.Int64")  &&
				!odataProperty.InternalDataType.Equals("Edm.SByte")  &&
				!odataProperty.InternalDataType.Equals("Edm.Byte")  
			)))
			{
				// isnotstringmember is true for non-numeric types from version 4 up, for the
				// captions NaN, INF and -INF at any version, and at version 3 or below for every
				// type except Edm.Int16 and Edm.Int32; it is passed to StringHelper.sx with
				// Caption. Example: Edm.Int64 "5" gives false at version 4 but true at version 3,
				// and a version such as 3.5 matches neither version clause.
				bool isnotstringmember = (odataVersion >= 4 && (!odataProperty.InternalDataType.Equals("Edm.Byte") && !odataProperty.InternalDataType.Equals("Edm.SByte") && !odataProperty.InternalDataType.Equals("Edm.Int16") && !odataProperty.InternalDataType.Equals("Edm.Int32") && !odataProperty.InternalDataType.Equals("Edm.Int64") && !odataProperty.InternalDataType.Equals("Edm.Single") && !odataProperty.InternalDataType.Equals("Edm.Double") && !odataProperty.InternalDataType.Equals("Edm.Decimal"))) || (odataProperty.Caption.Equals("NaN") || odataProperty.Caption.Equals("INF") || odataProperty.Caption.Equals("-INF")) || (odataVersion <= 3 && (!odataProperty.InternalDataType.Equals("Edm.Int16") && !odataProperty.InternalDataType.Equals("Edm.Int32")));
				if (!isnotstringmember && StringHelper.IsNullOrEmpty(odataProperty.Caption))
					odataProperty.Caption = "null";

				ret.vQ((indent ? (spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": ") : "") + StringHelper.sx(odataProperty.Caption, isnotstringmember));
			}
			else if (odataProperty.InternalDataType.Equals("Edm.Boolean"))
				ret.vQ((indent ? (spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": ") : "") + StringHelper.sx(odataProperty.Caption.ToLower(), true));
			else if (odataProperty.InternalDataType.Equals("Edm.Date") || odataProperty.InternalDataType.Equals("Edm.DateTime") || odataProperty.InternalDataType.Equals("Edm.DateTimeOffset") || odataProperty.InternalDataType.Equals("Edm.Time") || odataProperty.InternalDataType.Equals("Edm.TimeOfDay"))
				ret.vQ((indent ? (spaces + StringHelper.QuoteJson(odataProperty.InternalColumnName) + ": ") : "") + StringHelper.QuoteJson(FormatDateValue(odataProperty.Caption, odataProperty.InternalDataType, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat)));
			else
				throw LocalizedMessages.CreateError("ADO Core", "The type {0} is not a recognized type. Available types are listed on http://docs.oasis-open.org/odata/odata/v4.0/errata02/os/complete/part3-csdl/odata-v4.0-errata02-os-part3-csdl-complete.html#_Toc406397943", new object[] { odataProperty.InternalDataType });

			return ret.ToString();
		}

		public static string FormatXmlValue(ColumnMetadata odataProperty, string spaces)
		{
			// Uses the same fixed patterns as FormatJsonValue, for XML output.
			return BuildXmlValue(odataProperty, spaces, "yyyy-MM-dd", "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.fffzzz", null);
		}

		public static string BuildXmlValue(ColumnMetadata odataProperty, string spaces, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat)
		{
			string ret = "";

			// Caption is read without a null check, so a null Caption throws here; an empty one
			// becomes a self-closing element with m:null="true".
			if (odataProperty.Caption.Equals(""))
				ret = spaces + "<d:" + odataProperty.InternalColumnName + " m:null=\"true\"/>\r\n";
			else if ((odataProperty.InternalDataType.StartsWith("Collection(") || odataProperty.InternalDataType.StartsWith("#Collection(")))
			{
				string elementType = odataProperty.InternalDataType;
				elementType = TextHelper.Substring(elementType, elementType.IndexOf('(') + 1, elementType.IndexOf(')'));

				ColumnMetadata odataArrayProperty = new ColumnMetadata();
				odataArrayProperty.InternalDataType = elementType;
				// Unlike the JSON path, each collection element keeps the column name and becomes
				// its own d: element, so a collection renders as a run of sibling elements.
				odataArrayProperty.InternalColumnName = odataProperty.InternalColumnName;

				string[] tmpArr = StringHelper.jC(odataProperty.Caption, true, ',');
				CamlStringBuilder tmpCombined = new CamlStringBuilder();
				foreach (string tmpStr in tmpArr)
				{
					odataArrayProperty.Caption = tmpStr;
					tmpCombined.vQ((tmpCombined.X() > 0 ? "," : "") + BuildXmlValue(odataArrayProperty, spaces, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat));
				}

				ret = tmpCombined.ToString();
			}
			else if (!((StringHelper.IsNullOrEmpty(odataProperty.Caption) || odataProperty.InternalDataType.StartsWith("Edm.")) && (
				!odataProperty.InternalDataType.Equals("Edm.String") &&
				!odataProperty.InternalDataType.Equals("") &&
				!odataProperty.InternalDataType.Equals("Edm.Binary") &&
				!odataProperty.InternalDataType.Equals("Edm.Duration") &&
				!odataProperty.InternalDataType.Equals("") &&
				!odataProperty.InternalDataType.Equals("Edm.Decimal") &&
				!odataProperty.InternalDataType.Equals("Edm.Double") &&
				!odataProperty.InternalDataType.Equals("Edm.Single") &&
				!odataProperty.InternalDataType.Equals("Edm.Guid") &&
				!odataProperty.InternalDataType.Equals("Edm.Int16") &&
				!odataProperty.InternalDataType.Equals("Edm.Int32")  &&
				!odataProperty.InternalDataType.Equals("Edm.Int64")  &&
				!odataProperty.InternalDataType.Equals("Edm.SByte")  &&
				!odataProperty.InternalDataType.Equals("Edm.Byte")
			)))
			{
				// m:type gets a "#" unless the type starts with "Edm", so "NS.Color" gives
				// m:type="#NS.Color" and an empty type gives just "#". The caption is XML-escaped.
				ret = spaces + "<d:" + odataProperty.InternalColumnName + " m:type=\"" + (odataProperty.InternalDataType.StartsWith("Edm") ? "" : "#") + odataProperty.InternalDataType + "\">" + StringHelper.EscapeXml(odataProperty.Caption) + "</d:" + odataProperty.InternalColumnName + ">\r\n";
			}
			else if (odataProperty.InternalDataType.Equals("Edm.Boolean"))
				ret = spaces + "<d:" + odataProperty.InternalColumnName + " m:type=\"Edm.Boolean\">" + StringHelper.EscapeXml(odataProperty.Caption.ToLower()) + "</d:" + odataProperty.InternalColumnName + ">\r\n";
			else if (odataProperty.InternalDataType.Equals("Edm.Date") || odataProperty.InternalDataType.Equals("Edm.DateTime") || odataProperty.InternalDataType.Equals("Edm.DateTimeOffset") || odataProperty.InternalDataType.Equals("Edm.Time") || odataProperty.InternalDataType.Equals("Edm.TimeOfDay"))
				ret = spaces + "<d:" + odataProperty.InternalColumnName + " m:type=\"" + odataProperty.InternalDataType + "\">" + StringHelper.EscapeXml(FormatDateValue(odataProperty.Caption, odataProperty.InternalDataType, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat)) + "</d:" + odataProperty.InternalColumnName + ">\r\n";
			else
				throw LocalizedMessages.CreateError("ADO Core", "The type {0} is not a recognized type. Available types are listed on http://docs.oasis-open.org/odata/odata/v4.0/errata02/os/complete/part3-csdl/odata-v4.0-errata02-os-part3-csdl-complete.html#_Toc406397943", new object[] { odataProperty.InternalDataType });

			return ret;
		}

		public static string FormatUrlLiteral(string type, string value, double odataVersion, string paramPrefix, bool useUTC)
		{
			// Fixes the date patterns, leaves out a custom format and turns URL encoding on;
			// FormatLiteralOptions in turn passes isKey false to FormatLiteralCore.
			return FormatLiteralOptions(type, value, odataVersion, paramPrefix, useUTC, "yyyy-MM-dd", "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.fffzzz", null, true);
		}

		public static string FormatLiteralOptions(string type, string value, double odataVersion, string paramPrefix, bool useUTC, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, bool encodeValue)
		{
			return FormatLiteralCore(type, value, odataVersion, paramPrefix, useUTC, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat, encodeValue, false);
		}

		public static string FormatLiteralCore(string type, string value, double odataVersion, string paramPrefix, bool useUTC, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, bool encodeValue, bool isKey)
		{
			// From here on type matching ignores case. An "edm." found after the first character
			// trims everything before it, so "#Edm.String" becomes "edm.string", while a type that
			// already starts with "edm." is left as it is.
			type = type.ToLower();
			if (type.IndexOf("edm.") > 0) type = TextHelper.Substring(type, type.IndexOf("edm."));
			// A value of at most ten characters with no colon, such as a bare yyyy-MM-dd date,
			// forces isKey on before parsing, whatever the caller passed.
			if ((type.Equals("edm.datetime") || type.Equals("edm.date") || type.Equals("edm.datetimeoffset")) && !StringHelper.IsNullOrEmpty(value) && value.Length <= 10 && value.IndexOf(':') == -1)
				isKey = true;

			// A null value becomes the literal null and skips all type handling. A non-empty
			// paramPrefix wraps the raw value as prefix'value' with no quote doubling or encoding,
			// so prefix "@p" with "abc" gives "@p'abc'".
			if (value == null)
				value = "null";
			else if (!StringHelper.IsNullOrEmpty(paramPrefix))
				value = paramPrefix + "'" + value + "'";
			else if (odataVersion >= 4)
			{
				// From version 4 up only the types named below are changed; numbers, Guid,
				// Edm.DateTime and any other type come back exactly as passed.
				if (type.Equals("edm.date"))
				{
					if (!StringHelper.IsNullOrEmpty(value))
						value = dateParser.xJ(value, isKey).F().xf(dateFormat, useUTC);
				}
				else if (type.Equals("edm.datetimeoffset"))
				{
					if (!StringHelper.IsNullOrEmpty(value))
						value = dateParser.xJ(value, isKey).xf(dateTimeOffsetFormat, useUTC);
				}
				else if (type.Equals("edm.timeofday"))
				{
					if (!StringHelper.IsNullOrEmpty(value))
						value = dateParser.s(value).Z("");
				}
				else if (type.Equals("edm.binary"))
					value = "binary'" + value + "'";
				else if (type.Equals("edm.duration"))
					value = "duration'" + value + "'";
				else if (type.EndsWith("edm.boolean"))
				{
					// Parsing falls back to false, so any text that StringHelper.ToBool does not
					// accept becomes "false".
					bool _result = StringHelper.ToBool(value, false);
					if (_result)
						value = "true";
					else
						value = "false";
				}
				else if (type.Equals("edm.string"))
				{
					// Quotes are doubled before any encoding, so O'Neil becomes 'O''Neil' when
					// encodeValue is off.
					value = value.Replace("'", "''");
					value = "'" + (encodeValue ? StringHelper.UrlEncode(value) : value) + "'";
				}


			}
			else
			{

				// Below version 4, types take a typed prefix such as guid'...' or a one-letter
				// suffix. Edm.Int64 "42" becomes "42l", Edm.Decimal takes "m", Edm.Double "d", and
				// Edm.Single or Edm.Float "f". Only binary, geography and string values are
				// URL-encoded when encodeValue is set.
				if (type.Equals("edm.datetime"))
				{
					if (!StringHelper.IsNullOrEmpty(value))
					{
						if (StringHelper.IsNullOrEmpty(customDateTimeFormat))
							value = "datetime'" + dateParser.xJ(value, isKey).F().xf(dateTimeFormat, useUTC) + "'";
						else
							value = "datetime'" + dateParser.xJ(value, isKey).k(dateTimeFormat, useUTC, System.Globalization.CultureInfo.InvariantCulture, customDateTimeFormat) + "'";
					}
				}
				else if (type.Equals("edm.datetimeoffset"))
				{
					if (!StringHelper.IsNullOrEmpty(value))
						value = "datetimeoffset'" + dateParser.xJ(value, isKey).xf(dateTimeOffsetFormat, useUTC) + "'";
				}
				else if (type.Equals("edm.time"))
				{
					if (!StringHelper.IsNullOrEmpty(value))
						value = "time'" + dateParser.s(value).Z("") + "'";
				}
				else if (type.Equals("edm.guid"))
					value = "guid'" + value + "'";
				else if (type.Equals("edm.int64"))
					value = value + "l";
				else if (type.Equals("edm.decimal"))
					value = value + "m";
				else if (type.Equals("edm.double"))
					value = value + "d";
				else if (type.Equals("edm.single") || type.Equals("edm.float"))
					value = value + "f";
				else if (type.Equals("edm.binary"))
					value = "binary'" + (encodeValue ? StringHelper.UrlEncode(value) : value) + "'";
				else if (type.EndsWith("edm.boolean"))
				{
					bool _result = StringHelper.ToBool(value, false);
					if (_result)
						value = "true";
					else
						value = "false";
				}
				else if (type.StartsWith("edm.geography"))
					value = "geography'" + (encodeValue ? StringHelper.UrlEncode(value) : value) + "'";
				else if (type.Equals("edm.string"))
				{
					value = value.Replace("'", "''");
					value = "'" + (encodeValue ? StringHelper.UrlEncode(value) : value) + "'";
				}
			}
			return value;
		}

		/// <summary>
		/// Undoes FormatLiteralCore's wrapping, using the same lower-cased and trimmed type. A null
		/// value is treated as the text null, and every result passes through
		/// StringHelper.UrlDecode at the end.
		/// </summary>
		public static string ParseLiteral(string type, string value, double odataVersion, string paramPrefix)
		{
			type = type.ToLower();
			if (type.IndexOf("edm.") > 0) type = TextHelper.Substring(type, type.IndexOf("edm."));

			if (value == null)
				value = "null";

			// With a paramPrefix, the value must start with the prefix followed by a quote, and
			// the text from after that quote up to the last character is kept, so "@p'abc'" gives
			// "abc". Any other value falls through to the version rules.
			if (!StringHelper.IsNullOrEmpty(paramPrefix) && value.StartsWith(paramPrefix + "'"))
				value = TextHelper.Substring(value, value.IndexOf(paramPrefix) + paramPrefix.Length + 1, value.Length - 1);
			else if (odataVersion >= 4)
			{
				// From version 4 up only binary, duration and string literals are unwrapped, by
				// dropping everything up to the first quote along with the final character.
				if ((type.Equals("edm.binary") && value.IndexOf("binary'") == 0) ||
					(type.Equals("edm.duration") && value.IndexOf("duration'") == 0) ||
					(type.Equals("edm.string") && value.IndexOf("'") == 0))
				{
					value = TextHelper.Substring(value, value.IndexOf("'") + 1, value.Length - 1);
				}
			}
			else
			{
				if ((type.Equals("edm.datetime") && value.IndexOf("datetime'") == 0) ||
					(type.Equals("edm.datetimeoffset") && value.IndexOf("datetimeoffset'") == 0) ||
					(type.Equals("edm.time") && value.IndexOf("time'") == 0) ||
					(type.Equals("edm.guid") && value.IndexOf("guid'") == 0) ||
					(type.Equals("edm.binary") && value.IndexOf("binary'") == 0) ||
					(type.Equals("edm.geography") && value.IndexOf("geography'") == 0) ||
					(type.Equals("edm.string") && value.IndexOf("'") == 0)
				)
				{
					value = TextHelper.Substring(value, value.IndexOf("'") + 1, value.Length - 1);
				}
				else if ((type.Equals("edm.int64") && value.EndsWith("l")) ||
					(type.Equals("edm.decimal") && value.EndsWith("m")) ||
					(type.Equals("edm.double") && value.EndsWith("d")) ||
					(type.Equals("edm.single") && value.EndsWith("f")) ||
					(type.Equals("edm.float") && value.EndsWith("f"))
				)
				{
					value = TextHelper.Substring(value, 0, value.Length - 1);
				}
			}

			value = StringHelper.UrlDecode(value);

			return value;
		}
	}
}
