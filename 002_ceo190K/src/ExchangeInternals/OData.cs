/*
 * Translates column types and values for the OData layer. ODataRequestBuilder gives the query
 * translator column names and comma lists. EdmTypes maps the engine's data type codes to EDM type
 * names and back, and picks a shared numeric type. ODataLiterals writes values as URL literals,
 * and writes an entity as an Atom entry or a JSON object for request bodies. The OData version
 * passed in decides the form: below 4, literals carry type prefixes and suffixes, and from 4 on
 * they mostly do not.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// The request builder of the OData layer: the column helpers its query translator calls.
	/// </summary>
	internal partial class ODataRequestBuilder {
		/// <summary>The name the service gives a column (its internal column name, else its name).</summary>
		public static string m(ColumnInfo column) {
			// A null column yields an empty name; a non-empty internal column name takes
			// precedence over the column name.
			string name = "";
			if (column != null) {
				name = column.GetExtraInfo("other:internalcolumnname");
				if (AL.IsNullOrEmpty(name)) {
					name = column.GetColumnName();
				}
			}
			return name;
		}

		/// <summary>Whether a column belongs to the entity itself (it names no parent entity set).</summary>
		public static bool x(ColumnInfo column) {
			// True when other:parententityset is empty, which tells the entity's own columns apart
			// from columns taken from a parent entity set.
			return AL.IsNullOrEmpty(column.GetExtraInfo("other:parententityset"));
		}

		/// <summary>Adds an item to a comma list once (seen keeps the items added; null adds always).</summary>
		public static void V(string item, TextBuilder builder, SimpleList<string> seen) {
			// With a seen list, an item already added is skipped: adding b again to a builder
			// holding a,b leaves a,b. With null, every call appends.
			if (seen != null && seen.Contains(item)) {
				return;
			}
			if (seen != null) {
				seen.Add(item);
			}
			// The comma goes in only once the builder holds text, so the list never starts with a
			// comma.
			if (builder.Length() > 0) {
				builder.Append(",");
			}
			builder.Append(item);
		}

		/// <summary>The EDM type of a data type.</summary>
		public static string j(int dataType) {
			return EdmTypes.FromDataType(dataType);
		}
	}

	/// <summary>The EDM types of the engine's data types.</summary>
	internal static class EdmTypes {
		/// <summary>The EDM type of a SQL type name.</summary>
		public static string FromTypeName(string typeName) {
			return FromDataType(DataTypeNames.DataType(typeName));
		}

		/// <summary>The EDM type of a data type.</summary>
		public static string FromDataType(int dataType) {
			switch (dataType) {
				// Types not listed fall to Edm.String. DATE and TIMESTAMP both map to
				// Edm.DateTime, so a round trip through ToDataType turns DATE into TIMESTAMP.
				case ColumnInfo.DATA_TYPE_DOUBLE: return "Edm.Double";
				case ColumnInfo.DATA_TYPE_DECIMAL: return "Edm.Decimal";
				case ColumnInfo.DATA_TYPE_BOOLEAN: return "Edm.Boolean";
				case ColumnInfo.DATA_TYPE_TIME: return "Edm.Time";
				case ColumnInfo.DATA_TYPE_DATE:
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return "Edm.DateTime";
				case ColumnInfo.DATA_TYPE_INTEGER: return "Edm.Int32";
				case ColumnInfo.DATA_TYPE_BIGINT: return "Edm.Int64";
				case ColumnInfo.DATA_TYPE_BINARY: return "Edm.Binary";
				default: return "Edm.String";
			}
		}

		/// <summary>The data type of an EDM type (enums and other named types are strings).</summary>
		public static int ToDataType(string edmType) {
			// Null is treated as empty and lands in the default. Narrower types fold into wider
			// engine types, such as Edm.Single to DOUBLE and Edm.Byte to INTEGER, and unlisted
			// names such as Edm.Guid become VARCHAR.
			switch (edmType ?? "") {
				case "Edm.Double": case "Edm.Single": return ColumnInfo.DATA_TYPE_DOUBLE;
				case "Edm.Decimal": return ColumnInfo.DATA_TYPE_DECIMAL;
				case "Edm.Boolean": return ColumnInfo.DATA_TYPE_BOOLEAN;
				case "Edm.Time": case "Edm.TimeOfDay": return ColumnInfo.DATA_TYPE_TIME;
				case "Edm.Date": return ColumnInfo.DATA_TYPE_DATE;
				case "Edm.DateTime": case "Edm.DateTimeOffset": return ColumnInfo.DATA_TYPE_TIMESTAMP;
				case "Edm.Int32": case "Edm.Int16": case "Edm.Byte": case "Edm.SByte": return ColumnInfo.DATA_TYPE_INTEGER;
				case "Edm.Int64": return ColumnInfo.DATA_TYPE_BIGINT;
				case "Edm.Binary": return ColumnInfo.DATA_TYPE_BINARY;
				default: return ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}

		/// <summary>The type two numeric sides share: the widest of them, else the first.</summary>
		public static string CommonType(string first, string second) {
			// The list runs widest first and the first match wins: Edm.Int32 with Edm.Decimal
			// gives Edm.Decimal. Names compare ignoring case, and when neither side is listed,
			// first is returned as given.
			string[] widest = { "Edm.Double", "Edm.Decimal", "Edm.Int64", "Edm.Int32", "Edm.Int16", "Edm.SByte", "Edm.Byte" };
			foreach (string type in widest) {
				if (AL.EqualsIgnoreCase(first, type) || AL.EqualsIgnoreCase(second, type)) {
					return type;
				}
			}
			return first;
		}
	}

	/// <summary>Writes values as OData URL literals, by EDM type and protocol version.</summary>
	internal static class ODataLiterals {
		public static string H(string type, string value, double odataVersion, string paramPrefix, bool useUTC, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, bool encodeValue) {
			return T(type, value, odataVersion, paramPrefix, useUTC, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat, encodeValue, false);
		}

		/// <summary>
		/// One literal: null, an enum member (prefix'value'), and by type from version 4 on dates and
		/// offsets as they are, binary'..', duration'..', true/false, quoted strings; before 4
		/// datetime'..', datetimeoffset'..', time'..', guid'..', the l, m, d and f suffixes of numbers.
		/// </summary>
		public static string T(string type, string value, double odataVersion, string paramPrefix, bool useUTC, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, bool encodeValue, bool isKey) {
			// The type is lower-cased so the checks below ignore case. When edm. appears after the
			// start of the name, StringHelpers.Substring is given its index, so a wrapped name can
			// still meet the checks.
			type = (type ?? "").ToLower();
			if (type.IndexOf("edm.") > 0) type = StringHelpers.Substring(type, type.IndexOf("edm."));

			// The order of checks matters: a null value is the literal null whatever the type, and
			// a parameter prefix applies before any type check, so prefix NS.Color with value Red
			// gives NS.Color'Red'.
			if (value == null) {
				value = "null";
			} else if (!AL.IsNullOrEmpty(paramPrefix)) {
				value = paramPrefix + "'" + value + "'";
			} else if (odataVersion >= 4) {
				if (type.Equals("edm.date")) {
					if (!AL.IsNullOrEmpty(value)) value = Date(value, useUTC).ToString(Net(dateFormat), CultureInfo.InvariantCulture);
				} else if (type.Equals("edm.datetimeoffset")) {
					if (!AL.IsNullOrEmpty(value)) value = Date(value, useUTC).ToString(Net(dateTimeOffsetFormat), CultureInfo.InvariantCulture);
				} else if (type.Equals("edm.timeofday")) {
					// Times of day ignore useUTC and are never shifted to universal time.
					if (!AL.IsNullOrEmpty(value)) value = Date(value, false).ToString("HH:mm:ss", CultureInfo.InvariantCulture);
				} else if (type.Equals("edm.binary")) {
					value = "binary'" + value + "'";
				} else if (type.Equals("edm.duration")) {
					value = "duration'" + value + "'";
				} else if (type.EndsWith("edm.boolean")) {
					value = AL.ParseBool(value, false) ? "true" : "false";
				} else if (type.Equals("edm.string")) {
					// Single quotes are doubled before the optional URL escaping, so O'Neil
					// becomes 'O''Neil'.
					value = value.Replace("'", "''");
					value = "'" + (encodeValue ? AL.EscapeUrl(value) : value) + "'";
				}
			} else {
				// Before version 4 each type carries its marker: 5 as Edm.Int64 becomes 5l, 2.5 as
				// Edm.Decimal becomes 2.5m, and a date becomes datetime'...' in
				// customDateTimeFormat when set, else in dateTimeFormat.
				if (type.Equals("edm.datetime")) {
					if (!AL.IsNullOrEmpty(value)) value = "datetime'" + Date(value, useUTC).ToString(Net(AL.IsNullOrEmpty(customDateTimeFormat) ? dateTimeFormat : customDateTimeFormat), CultureInfo.InvariantCulture) + "'";
				} else if (type.Equals("edm.datetimeoffset")) {
					if (!AL.IsNullOrEmpty(value)) value = "datetimeoffset'" + Date(value, useUTC).ToString(Net(dateTimeOffsetFormat), CultureInfo.InvariantCulture) + "'";
				} else if (type.Equals("edm.time")) {
					if (!AL.IsNullOrEmpty(value)) value = "time'" + Date(value, false).ToString("HH:mm:ss", CultureInfo.InvariantCulture) + "'";
				} else if (type.Equals("edm.guid")) {
					value = "guid'" + value + "'";
				} else if (type.Equals("edm.int64")) {
					value = value + "l";
				} else if (type.Equals("edm.decimal")) {
					value = value + "m";
				} else if (type.Equals("edm.double")) {
					value = value + "d";
				} else if (type.Equals("edm.single") || type.Equals("edm.float")) {
					value = value + "f";
				} else if (type.Equals("edm.binary")) {
					value = "binary'" + (encodeValue ? AL.EscapeUrl(value) : value) + "'";
				} else if (type.EndsWith("edm.boolean")) {
					value = AL.ParseBool(value, false) ? "true" : "false";
				} else if (type.StartsWith("edm.geography")) {
					value = "geography'" + (encodeValue ? AL.EscapeUrl(value) : value) + "'";
				} else if (type.Equals("edm.string")) {
					value = value.Replace("'", "''");
					value = "'" + (encodeValue ? AL.EscapeUrl(value) : value) + "'";
				}
			}
			// Empty date values, and types that no branch matches, come back as given.
			return value;
		}

		/// <summary>An EDM type name as the service spells it.</summary>
		public static string G(string type) {
			return type ?? "";
		}

		/// <summary>
		/// An entity as an Atom entry: its id, edit link, category (namespace.type) and its properties
		/// (the value each column is to write), leaving out the key on an update.
		/// </summary>
		public static string Y(string entry, string editLink, string indent, string schemaNamespace, string entityType, TypedHashtable<string, ODataColumn> properties, double odataVersion, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateFormat, string requestType) {
			// The version picks the namespaces: below 4 the data services one, from 4 the OASIS
			// one, with /data added for the d prefix.
			string ns = odataVersion < 4 ? "http://schemas.microsoft.com/ado/2007/08/dataservices" : "http://docs.oasis-open.org/odata/ns";
			TextBuilder props = new TextBuilder();
			foreach (ODataColumn property in Ordered(properties, requestType)) {
				props.Append(Xml(property, indent + "      ", odataVersion, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat));
			}
			// The id, category and edit link lines appear only when their input is non-empty. The
			// edit link text is inserted as given, while the category term is XML-escaped.
			return indent + "<entry xmlns:d=\"" + ns + (odataVersion >= 4 ? "/data" : "") + "\" xmlns:m=\"" + ns + "/metadata\"  xmlns=\"http://www.w3.org/2005/Atom\">\r\n"
				+ (AL.IsNullOrEmpty(entry) ? "" : indent + "  <id>" + entry + "</id>\r\n")
				+ (AL.IsNullOrEmpty(entityType) ? "" : indent + "  <category scheme=\"" + ns + "/scheme\" term=\"" + System.Security.SecurityElement.Escape(schemaNamespace + "." + entityType) + "\" />\r\n")
				+ (AL.IsNullOrEmpty(editLink) ? "" : editLink + "\r\n")
				+ indent + "  <content type=\"application/xml\">\r\n" + indent + "    <m:properties>\r\n" + props + indent + "    </m:properties>\r\n" + indent + "  </content>\r\n" + indent + "</entry>";
		}

		/// <summary>
		/// An entity as a JSON object: its type annotation (unless excluded), its id, and its properties,
		/// leaving out the key on an update; metadata text, when given, closes the object.
		/// </summary>
		public static string Y(string entry, string metadata, string indent, string schemaNamespace, string entityType, TypedHashtable<string, ODataColumn> properties, double odataVersion, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, bool excludeType, string customDateFormat, string requestType) {
			TextBuilder props = new TextBuilder();
			// The type annotation needs version 3 or higher: version 4 writes @odata.type with a
			// leading #, and version 3 writes odata.type without it.
			if (!excludeType && !AL.IsNullOrEmpty(entityType) && odataVersion >= 3) {
				props.Append(indent + (odataVersion >= 4 ? "  \"@odata.type\": " + Quote("#" + schemaNamespace + "." + entityType) : "  \"odata.type\": " + Quote(schemaNamespace + "." + entityType)));
			}
			if (!AL.IsNullOrEmpty(entry)) {
				// A comma goes before a member only when props already holds text, so the first
				// member has none.
				props.Append((props.Length() > 0 ? "," : "") + "\r\n" + indent + "  \"@odata.id\": " + Quote(entry));
			}
			foreach (ODataColumn property in Ordered(properties, requestType)) {
				props.Append((props.Length() > 0 ? "," : "") + "\r\n").Append(Json(property, indent + "  ", odataVersion, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat));
			}
			// The metadata gets a comma before it only when some member precedes it; with no
			// members and metadata x, the result is an opening brace, x and the closing brace,
			// each on its own line.
			return "{\r\n" + props + (!AL.IsNullOrEmpty(metadata) && props.Length() > 0 ? ",\r\n" : "") + (metadata ?? "") + "\r\n" + indent + "}";
		}

		private static List<ODataColumn> Ordered(TypedHashtable<string, ODataColumn> properties, string requestType) {
			List<ODataColumn> list = new List<ODataColumn>();
			// Keys are read in the table's own order; on an update, compared ignoring case, key
			// columns are left out.
			foreach (object key in properties.Keys) {
				ODataColumn property = properties.Get((string)key);
				if (!(AL.EqualsIgnoreCase(requestType, "update") && property.IsKey)) {
					list.Add(property);
				}
			}
			return list;
		}

		private static string Quote(string value) {
			// Backslashes are doubled first, so the backslashes added for quotes and control
			// characters are not doubled again; a"b comes out as "a\"b".
			return "\"" + (value ?? "").Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("\r", "\\r").Replace("\n", "\\n").Replace("\t", "\\t") + "\"";
		}

		private static bool Numeric(string type) {
			// These compare exact EDM names, case included, unlike T, which lower-cases first.
			return type == "Edm.Byte" || type == "Edm.SByte" || type == "Edm.Int16" || type == "Edm.Int32" || type == "Edm.Int64" || type == "Edm.Single" || type == "Edm.Double" || type == "Edm.Decimal";
		}

		private static bool Dated(string type) {
			return type == "Edm.Date" || type == "Edm.DateTime" || type == "Edm.DateTimeOffset" || type == "Edm.Time" || type == "Edm.TimeOfDay";
		}

		private static string DateText(string value, string type, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateFormat) {
			// Edm.Date uses dateFormat, Edm.DateTimeOffset uses dateTimeOffsetFormat, Edm.DateTime
			// uses the custom format when set, else dateTimeFormat, and the time types use
			// HH:mm:ss. Values are never shifted to universal time here.
			string pattern = type == "Edm.Date" ? dateFormat : type == "Edm.DateTimeOffset" ? dateTimeOffsetFormat : type == "Edm.DateTime" ? (AL.IsNullOrEmpty(customDateFormat) ? dateTimeFormat : customDateFormat) : "HH:mm:ss";
			return Date(value, false).ToString(Net(pattern), CultureInfo.InvariantCulture);
		}

		private static string Json(ODataColumn property, string indent, double version, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateFormat) {
			string name = indent + Quote(property.f) + ": ";
			// A column with child columns is written as a nested object, each child one level
			// deeper, and its own value is not written.
			if (property.T != null && property.T.Count > 0) {
				TextBuilder children = new TextBuilder();
				foreach (object key in property.T.Keys) {
					children.Append(children.Length() > 0 ? ",\r\n" : "").Append(Json(property.T.Get((string)key), indent + "  ", version, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat));
				}
				return name + "{\r\n" + children + "\r\n" + indent + "}";
			}
			string type = property.h ?? "";
			string value = property.k;
			// Collection values are written unquoted, as they stand, or as null when empty.
			if (property.dgj || type.StartsWith("#Collection(") || type.StartsWith("Collection(")) {
				return name + (AL.IsNullOrEmpty(value) ? "null" : value);
			}
			if (AL.IsNullOrEmpty(value)) {
				return name + "null";
			}
			if (type == "Edm.Boolean") {
				return name + value.ToLower();
			}
			if (Dated(type)) {
				return name + Quote(DateText(value, type, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat));
			}
			// Numbers are written bare from version 4 on; before that only Edm.Int16 and Edm.Int32
			// are, so a version 3 Edm.Int64 of 5 is written "5". NaN, INF and -INF are always
			// quoted.
			if (Numeric(type) && value != "NaN" && value != "INF" && value != "-INF" && (version >= 4 || type == "Edm.Int16" || type == "Edm.Int32")) {
				return name + value;
			}
			return name + Quote(value);
		}

		private static string Xml(ODataColumn property, string indent, double version, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateFormat) {
			string type = property.h ?? "";
			// A complex value nests its child elements, and from version 4 its type attribute gets
			// a leading #.
			if (property.T != null && property.T.Count > 0) {
				TextBuilder children = new TextBuilder();
				foreach (object key in property.T.Keys) {
					children.Append(Xml(property.T.Get((string)key), indent + "  ", version, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat));
				}
				return indent + "<d:" + property.f + " m:type=\"" + (version >= 4 ? "#" : "") + type + "\">\r\n" + children + indent + "</d:" + property.f + ">\r\n";
			}
			string value = property.k;
			// An empty value becomes an element marked m:null rather than an empty string.
			if (AL.IsNullOrEmpty(value)) {
				return indent + "<d:" + property.f + " m:null=\"true\"/>\r\n";
			}
			if (type == "Edm.Boolean") {
				value = value.ToLower();
			} else if (Dated(type)) {
				value = DateText(value, type, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateFormat);
			}
			// Type names not starting with Edm, such as a namespace-qualified enum, get a leading
			// #; the value is XML-escaped.
			return indent + "<d:" + property.f + " m:type=\"" + (type.StartsWith("Edm") ? "" : "#") + type + "\">" + System.Security.SecurityElement.Escape(value) + "</d:" + property.f + ">\r\n";
		}

		private static DateTime Date(string value, bool useUTC) {
			// Parsed with the invariant culture; text that DateTime.Parse cannot read throws a
			// FormatException to the caller. With useUTC the parsed time is converted to universal
			// time.
			DateTime date = DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces);
			return useUTC ? date.ToUniversalTime() : date;
		}

		/// <summary>A date pattern of the settings (Java style) as .NET reads it.</summary>
		private static string Net(string pattern) {
			// An empty pattern falls back to yyyy-MM-dd'T'HH:mm:ss, and the Java offset form XXX
			// becomes .NET's zzz, which writes offsets such as +02:00.
			return AL.IsNullOrEmpty(pattern) ? "yyyy-MM-dd'T'HH:mm:ss" : pattern.Replace("XXX", "zzz");
		}
	}
}
