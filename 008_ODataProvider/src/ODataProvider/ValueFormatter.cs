/*
 * Converts a string literal into a column's storage text in two steps. parseOptions.h reads the
 * text using dataType and scale, and formatOptions.Jw writes the resulting value back out as a
 * string.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class ValueFormatter
	{
		private EvaluationOptions formatOptions;
		private EvaluationOptions parseOptions;
		private int dataType;
		private int scale;
		public ValueFormatter(EvaluationOptions formatOptions, EvaluationOptions parseOptions, int dataType, int scale)
		{
			this.formatOptions = formatOptions;
			this.parseOptions = parseOptions;
			this.dataType = dataType;
			this.scale = scale;
		}
		/// <summary>
		/// change
		/// </summary>
		public string FormatString(string text)
		{
			object value = parseOptions.h(text, dataType, scale);
			return formatOptions.Jw(value);
		}
	}
}
