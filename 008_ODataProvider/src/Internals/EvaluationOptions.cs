using System;
using System.Globalization;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// How values are read from text and written as text: under a culture (the connection's own for
	/// the primary options, the invariant one for the secondary), by the column's type code.
	/// </summary>
	internal sealed class EvaluationOptions
	{
		/// <summary>The options of no connection: the invariant culture.</summary>
		public static readonly EvaluationOptions ValueConverter = new EvaluationOptions(CultureInfo.InvariantCulture);

		private CultureInfo culture;

		private EvaluationOptions(CultureInfo culture) { this.culture = culture; }

		/// <summary>The connection's primary options (the current culture until one is set).</summary>
		public static EvaluationOptions s(IDataConnection connection) { return new EvaluationOptions(CultureInfo.CurrentCulture); }

		/// <summary>The connection's secondary options (the invariant culture until one is set).</summary>
		public static EvaluationOptions m(IDataConnection connection) { return new EvaluationOptions(CultureInfo.InvariantCulture); }

		/// <summary>Sets the culture (null keeps the one there).</summary>
		public void JJ(CultureInfo value) { if (value != null) this.culture = value; }

		/// <summary>The culture.</summary>
		public CultureInfo O() { return this.culture; }

		/// <summary>The culture of the name; "Current" is the current one.</summary>
		public static CultureInfo JA(string name) { return StringHelper.EqualsIgnoreCase(name, "Current") ? CultureInfo.CurrentCulture : Jn(name); }

		/// <summary>The culture of the name; the invariant one when there is none.</summary>
		public static CultureInfo Jn(string name) { return StringHelper.IsNullOrEmpty(name) ? CultureInfo.InvariantCulture : CultureInfo.GetCultureInfo(name); }

		/// <summary>The text as a value of the type code (null stays null; text types stay text).</summary>
		public object h(string text, int dataType, int scale)
		{
			if (text == null) return null;
			switch (dataType)
			{
				case ColumnInfo.DATA_TYPE_BOOLEAN: return StringHelper.ToBool(text, false);
				case ColumnInfo.DATA_TYPE_DATE:
				case ColumnInfo.DATA_TYPE_TIMESTAMP:
				case ColumnInfo.DATA_TYPE_TIME: return DateTime.Parse(text, this.culture);
				case ColumnInfo.DATA_TYPE_DECIMAL: return decimal.Parse(text, NumberStyles.Any, this.culture);
				case ColumnInfo.DATA_TYPE_DOUBLE:
				case ColumnInfo.DATA_TYPE_FLOAT: return double.Parse(text, NumberStyles.Any, this.culture);
				case ColumnInfo.DATA_TYPE_TINYINT:
				case ColumnInfo.DATA_TYPE_SMALLINT:
				case ColumnInfo.DATA_TYPE_INTEGER: return int.Parse(text, NumberStyles.Integer, this.culture);
				case ColumnInfo.DATA_TYPE_BIGINT: return long.Parse(text, NumberStyles.Integer, this.culture);
				default: return text;
			}
		}

		/// <summary>The value as text under the culture (null stays null).</summary>
		public string Jw(object value) { return value == null ? null : Convert.ToString(value, this.culture); }
	}
}
