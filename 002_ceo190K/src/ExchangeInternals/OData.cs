using System;
using System.Globalization;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// The request builder of the OData layer: the column helpers its query translator calls.
	/// </summary>
	internal class VtN {
		/// <summary>The name the service gives a column (its internal column name, else its name).</summary>
		public static string m(ColumnInfo column) {
			string name = "";
			if (column != null) {
				name = column.GetExtraInfo("other:internalcolumnname");
				if (AL.fM(name)) {
					name = column.GetColumnName();
				}
			}
			return name;
		}

		/// <summary>Whether a column belongs to the entity itself (it names no parent entity set).</summary>
		public static bool x(ColumnInfo column) {
			return AL.fM(column.GetExtraInfo("other:parententityset"));
		}

		/// <summary>Adds an item to a comma list once (seen keeps the items added; null adds always).</summary>
		public static void V(string item, ItP builder, INb<string> seen) {
			if (seen != null && seen.Contains(item)) {
				return;
			}
			if (seen != null) {
				seen.Add(item);
			}
			if (builder.T() > 0) {
				builder.lq(",");
			}
			builder.lq(item);
		}

		/// <summary>The EDM type of a data type.</summary>
		public static string j(int dataType) {
			return VjA.S(dataType);
		}
	}

	/// <summary>The EDM types of the engine's data types.</summary>
	internal static class VjA {
		/// <summary>The EDM type of a SQL type name.</summary>
		public static string p(string typeName) {
			return S(dm.A(typeName));
		}

		/// <summary>The EDM type of a data type.</summary>
		public static string S(int dataType) {
			switch (dataType) {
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

		/// <summary>The type two numeric sides share: the widest of them, else the first.</summary>
		public static string K(string first, string second) {
			string[] widest = { "Edm.Double", "Edm.Decimal", "Edm.Int64", "Edm.Int32", "Edm.Int16", "Edm.SByte", "Edm.Byte" };
			foreach (string type in widest) {
				if (AL.tS(first, type) || AL.tS(second, type)) {
					return type;
				}
			}
			return first;
		}
	}

	/// <summary>Writes values as OData URL literals, by EDM type and protocol version.</summary>
	internal static class gEd {
		public static string H(string type, string value, double odataVersion, string paramPrefix, bool useUTC, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, bool encodeValue) {
			return T(type, value, odataVersion, paramPrefix, useUTC, dateFormat, dateTimeFormat, dateTimeOffsetFormat, customDateTimeFormat, encodeValue, false);
		}

		/// <summary>
		/// One literal: null, an enum member (prefix'value'), and by type from version 4 on dates and
		/// offsets as they are, binary'..', duration'..', true/false, quoted strings; before 4
		/// datetime'..', datetimeoffset'..', time'..', guid'..', the l, m, d and f suffixes of numbers.
		/// </summary>
		public static string T(string type, string value, double odataVersion, string paramPrefix, bool useUTC, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, string customDateTimeFormat, bool encodeValue, bool isKey) {
			type = (type ?? "").ToLower();
			if (type.IndexOf("edm.") > 0) type = ItW.V(type, type.IndexOf("edm."));

			if (value == null) {
				value = "null";
			} else if (!AL.fM(paramPrefix)) {
				value = paramPrefix + "'" + value + "'";
			} else if (odataVersion >= 4) {
				if (type.Equals("edm.date")) {
					if (!AL.fM(value)) value = Date(value, useUTC).ToString(Net(dateFormat), CultureInfo.InvariantCulture);
				} else if (type.Equals("edm.datetimeoffset")) {
					if (!AL.fM(value)) value = Date(value, useUTC).ToString(Net(dateTimeOffsetFormat), CultureInfo.InvariantCulture);
				} else if (type.Equals("edm.timeofday")) {
					if (!AL.fM(value)) value = Date(value, false).ToString("HH:mm:ss", CultureInfo.InvariantCulture);
				} else if (type.Equals("edm.binary")) {
					value = "binary'" + value + "'";
				} else if (type.Equals("edm.duration")) {
					value = "duration'" + value + "'";
				} else if (type.EndsWith("edm.boolean")) {
					value = AL.tH(value, false) ? "true" : "false";
				} else if (type.Equals("edm.string")) {
					value = value.Replace("'", "''");
					value = "'" + (encodeValue ? AL.ff(value) : value) + "'";
				}
			} else {
				if (type.Equals("edm.datetime")) {
					if (!AL.fM(value)) value = "datetime'" + Date(value, useUTC).ToString(Net(AL.fM(customDateTimeFormat) ? dateTimeFormat : customDateTimeFormat), CultureInfo.InvariantCulture) + "'";
				} else if (type.Equals("edm.datetimeoffset")) {
					if (!AL.fM(value)) value = "datetimeoffset'" + Date(value, useUTC).ToString(Net(dateTimeOffsetFormat), CultureInfo.InvariantCulture) + "'";
				} else if (type.Equals("edm.time")) {
					if (!AL.fM(value)) value = "time'" + Date(value, false).ToString("HH:mm:ss", CultureInfo.InvariantCulture) + "'";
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
					value = "binary'" + (encodeValue ? AL.ff(value) : value) + "'";
				} else if (type.EndsWith("edm.boolean")) {
					value = AL.tH(value, false) ? "true" : "false";
				} else if (type.StartsWith("edm.geography")) {
					value = "geography'" + (encodeValue ? AL.ff(value) : value) + "'";
				} else if (type.Equals("edm.string")) {
					value = value.Replace("'", "''");
					value = "'" + (encodeValue ? AL.ff(value) : value) + "'";
				}
			}
			return value;
		}

		private static DateTime Date(string value, bool useUTC) {
			DateTime date = DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces);
			return useUTC ? date.ToUniversalTime() : date;
		}

		/// <summary>A date pattern of the settings (Java style) as .NET reads it.</summary>
		private static string Net(string pattern) {
			return AL.fM(pattern) ? "yyyy-MM-dd'T'HH:mm:ss" : pattern.Replace("XXX", "zzz");
		}
	}
}
