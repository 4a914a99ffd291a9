/*
 * Holds one literal or parameter value as a kind, a text form and the object it came from, and
 * converts it to strings, booleans, numbers and dates on request. There are two construction
 * paths. The text constructor keeps the given text and derives the ColumnInfo data type from the
 * kind. The parameter constructor keeps the object and derives both the kind and the invariant
 * text from it. Condition evaluation goes through Truth, FromTruth and the boolean branch of
 * Equals, where NULL counts as false and UNKNOWN as neither. All fields are readonly, so an
 * instance never changes after construction.
 */
using System;
using System.Globalization;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A literal value of a statement, or the value bound to a parameter: its kind, the text it
    /// was written as and, when it came from a parameter, the original object and data type.
    /// </summary>
    public class SqlValue : ISqlCloneable
    {
        /// <summary>
        /// One instance shared by every caller. Sharing it is harmless because no field can change
        /// after construction.
        /// </summary>
        public static readonly SqlValue NULL = new SqlValue(SqlValueType.NULL, null);

        /// <summary>The value of an expression that depends on the row.</summary>
        public static readonly SqlValue UNKNOWN = new SqlValue(SqlValueType.UNKNOWN, null);

        /// <summary>The format dates are written in when a value gives none.</summary>
        public const string DEFAULTDATETIMEFORMAT = "yyyy-MM-dd'T'HH:mm:ss.fff";

        public static SqlValue GetNullValueInstance()
        {
            return NULL;
        }

        /// <summary>
        /// Unlike GetNullValueInstance, each call builds a new STRING value whose text is empty.
        /// </summary>
        public static SqlValue GetEmptyStringInstance()
        {
            return new SqlValue(SqlValueType.STRING, "");
        }

        /// <summary>
        /// Always NULL when the text constructor gets null text for any kind except STRING and
        /// UNKNOWN, and when the parameter constructor gets null or DBNull.
        /// </summary>
        private readonly SqlValueType _valueType;
        private readonly string _text;
        private readonly object _originalValue;
        /// <summary>
        /// A ColumnInfo DATA_TYPE_ code. The text constructor derives it from the kind; the
        /// parameter constructor takes it as given.
        /// </summary>
        private readonly int _dataType;
        /// <summary>
        /// The date format the text was written with; null for values built from text.
        /// </summary>
        private readonly string _format;

        public SqlValue(SqlValueType valueType, string text)
        {
            // A null STRING stays STRING with null text, so IsKnown is true yet GetValueAsString
            // returns null. For example, (NUMBER, null) becomes NULL, while (STRING, null) stays
            // STRING.
            _valueType = text == null && valueType != SqlValueType.STRING && valueType != SqlValueType.UNKNOWN ? SqlValueType.NULL : valueType;
            _text = text;
            // Here the original object is the text itself, so getters that test for DateTime, bool
            // or double fall back to parsing this string.
            _originalValue = text;
            _dataType = ToDataType(_valueType);
        }

        public SqlValue(int dataType, object originalValue) : this(dataType, originalValue, null)
        {
        }

        /// <summary>A value from a parameter; format is the date format its text takes.</summary>
        public SqlValue(int dataType, object originalValue, string format)
        {
            // Unwraps a SqlValue passed as the object, so the stored original is always the raw
            // value.
            if (originalValue is SqlValue)
                originalValue = ((SqlValue)originalValue).GetOriginalValue();
            _dataType = dataType;
            // DBNull is mapped to null before ToValueType and ToText run, so both see it as null:
            // the kind becomes NULL and the text null.
            _originalValue = originalValue == DBNull.Value ? null : originalValue;
            _format = format;
            _valueType = ToValueType(dataType, _originalValue);
            _text = ToText(_originalValue, format);
        }

        public SqlValueType GetValueType()
        {
            return _valueType;
        }

        public int GetDataType()
        {
            return _dataType;
        }

        public object GetOriginalValue()
        {
            return _originalValue;
        }

        public bool IsNull()
        {
            return _valueType == SqlValueType.NULL;
        }

        /// <summary>True for a known value: neither NULL nor dependent on the row.</summary>
        internal bool IsKnown()
        {
            return _valueType != SqlValueType.NULL && _valueType != SqlValueType.UNKNOWN;
        }

        public string GetValueAsString()
        {
            return IsKnown() ? _text : null;
        }

        /// <summary>The value as text; a date value is written with the given format.</summary>
        public string GetValueAsString(string dateFormat)
        {
            if (!IsKnown())
                return null;
            // Only a DateTime original is reformatted. A DateTimeOffset, or a date that came from
            // text, returns its stored text.
            if (dateFormat != null && dateFormat.Length > 0 && _originalValue is DateTime)
                return ((DateTime)_originalValue).ToString(dateFormat, CultureInfo.InvariantCulture);
            return _text;
        }

        /// <summary>The value as text with numbers and dates written under the culture; a date takes dateFormat when one is given.</summary>
        public string GetValueAsString(string dateFormat, CultureInfo culture)
        {
            if (!IsKnown())
                return null;
            // A null culture, a string, or an object that is not IFormattable falls back to the
            // invariant text.
            if (culture == null || !(_originalValue is IFormattable) || _originalValue is string)
                return GetValueAsString(dateFormat);
            if (_originalValue is DateTime && dateFormat != null && dateFormat.Length > 0)
                return ((DateTime)_originalValue).ToString(dateFormat, culture);
            // With a culture but no date format, a DateTime uses the culture's general format, and
            // numbers use its separators.
            return ((IFormattable)_originalValue).ToString(null, culture);
        }

        public string GetValueAsString(string dateFormat, object timeZone)
        {
            if (_originalValue is DateTime && timeZone is TimeZoneInfo)
            {
                DateTime date = (DateTime)_originalValue;
                // Only a Utc-kind date is shifted into the zone; Local and Unspecified dates are
                // written as they are.
                if (date.Kind == DateTimeKind.Utc)
                    date = TimeZoneInfo.ConvertTimeFromUtc(date, (TimeZoneInfo)timeZone);
                // Without a format, ToText writes only the day when the time of day is zero and
                // the kind is Unspecified.
                return dateFormat != null && dateFormat.Length > 0 ? date.ToString(dateFormat, CultureInfo.InvariantCulture) : ToText(date, null);
            }
            return GetValueAsString(dateFormat);
        }

        /// <summary>The value as a boolean, or defaultValue when it is NULL or unknown.</summary>
        public bool GetValueAsBool(bool defaultValue)
        {
            return IsKnown() ? GetValueAsBool() : defaultValue;
        }

        public bool GetValueAsBool()
        {
            // A bool original is returned directly; anything else is judged by its trimmed text.
            if (_originalValue is bool)
                return (bool)_originalValue;
            if (_text == null)
                return false;
            string t = _text.Trim();
            // "true" and "yes" match in any case. "false", "no" and any other word fall through to
            // the number test and give false.
            if (t.Equals("true", StringComparison.OrdinalIgnoreCase) || t.Equals("yes", StringComparison.OrdinalIgnoreCase))
                return true;
            double number;
            // Numeric text is true when it is not zero: " 2.5 " gives true, "0" gives false, "abc"
            // gives false.
            return double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out number) && number != 0;
        }

        public decimal GetValueAsNumber()
        {
            // Converts non-text, non-date objects such as int, double or bool directly (true gives
            // 1). Otherwise it parses the text, which throws on null or non-numeric text.
            if (_originalValue != null && !(_originalValue is string) && _originalValue is IConvertible && !(_originalValue is DateTime))
                return Convert.ToDecimal(_originalValue, CultureInfo.InvariantCulture);
            return decimal.Parse(_text, NumberStyles.Float, CultureInfo.InvariantCulture);
        }

        public int GetValueAsInt()
        {
            // The decimal-to-int cast truncates toward zero (2.9 gives 2, -2.9 gives -2) and
            // throws OverflowException outside the int range.
            return (int)GetValueAsNumber();
        }

        public double GetValueAsDouble()
        {
            // Only double and float originals are converted directly; a decimal original 1.5m is
            // parsed from its text "1.5".
            if (_originalValue is double || _originalValue is float)
                return Convert.ToDouble(_originalValue, CultureInfo.InvariantCulture);
            return double.Parse(_text, NumberStyles.Float, CultureInfo.InvariantCulture);
        }

        public DateTime GetValueAsDate()
        {
            // A DateTime is returned with its Kind unchanged, whereas a DateTimeOffset and parsed
            // text both come back in UTC.
            if (_originalValue is DateTime)
                return (DateTime)_originalValue;
            if (_originalValue is DateTimeOffset)
                return ((DateTimeOffset)_originalValue).UtcDateTime;
            // Text without an offset is read as UTC; text with an offset is adjusted to UTC.
            return DateTime.Parse(_text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
        }

        public object Clone()
        {
            // A shallow copy: the clone shares the original object, such as a byte array, with
            // this instance.
            return MemberwiseClone();
        }

        public override string ToString()
        {
            // A STRING with null text prints as null, not as "NULL".
            return _valueType == SqlValueType.NULL ? "NULL" : _valueType == SqlValueType.UNKNOWN ? "UNKNOWN" : _text;
        }

        /// <summary>A condition's truth: true, false, or null when it is NULL or unknown.</summary>
        internal bool? Truth()
        {
            return IsKnown() ? GetValueAsBool() : (bool?)null;
        }

        internal static SqlValue FromTruth(bool? truth, bool unknown)
        {
            // The flag picks UNKNOWN over NULL when the condition's truth is undecided.
            if (truth == null)
                return unknown ? UNKNOWN : NULL;
            // The original object is the text "true" or "false", so GetValueAsBool reads it back
            // through the text branch.
            return new SqlValue(SqlValueType.BOOLEAN, truth.Value ? "true" : "false");
        }

        /// <summary>
        /// Compared with a boolean, a condition's value: a BOOLEAN equals its truth, and NULL
        /// equals false (a condition that is NULL matches no row); an unknown value equals neither.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is bool)
            {
                // A NULL condition equals false and differs from true.
                if (_valueType == SqlValueType.NULL)
                    return !(bool)obj;
                // Only BOOLEAN values match a bool: an UNKNOWN value or a NUMBER 1 equals neither
                // true nor false.
                return _valueType == SqlValueType.BOOLEAN && GetValueAsBool() == (bool)obj;
            }
            SqlValue other = obj as SqlValue;
            // Kind and text must match exactly and with case: NUMBER "1.0" differs from NUMBER
            // "1".
            return other != null && other._valueType == _valueType && string.Equals(other._text, _text);
        }

        public override int GetHashCode()
        {
            // The hash uses only the text, which equal values share, so it agrees with Equals.
            return _text == null ? 0 : _text.GetHashCode();
        }

        private static string ToText(object value, string format)
        {
            if (value == null)
                return null;
            if (value is DateTime)
            {
                DateTime date = (DateTime)value;
                if (format != null && format.Length > 0)
                    return date.ToString(format, CultureInfo.InvariantCulture);
                // A midnight Unspecified date keeps only its day. A Utc or Local midnight keeps
                // the time, in the same pattern as DEFAULTDATETIMEFORMAT.
                return date.TimeOfDay == TimeSpan.Zero && date.Kind == DateTimeKind.Unspecified
                    ? date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                    : date.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", CultureInfo.InvariantCulture);
            }
            if (value is bool)
                return (bool)value ? "true" : "false";
            if (value is byte[])
                return Convert.ToBase64String((byte[])value);
            // Numbers are written in invariant culture, so 1.5 is always "1.5" and never "1,5".
            if (value is IFormattable)
                return ((IFormattable)value).ToString(null, CultureInfo.InvariantCulture);
            return value.ToString();
        }

        private static SqlValueType ToValueType(int dataType, object value)
        {
            if (value == null)
                return SqlValueType.NULL;
            // The declared data type decides first, so a string "42" with DATA_TYPE_INTEGER
            // becomes NUMBER. The object's runtime type is consulted only when no case matches.
            switch (dataType)
            {
                case ColumnInfo.DATA_TYPE_BOOLEAN:
                    return SqlValueType.BOOLEAN;
                case ColumnInfo.DATA_TYPE_DATE:
                case ColumnInfo.DATA_TYPE_TIMESTAMP:
                case ColumnInfo.DATA_TYPE_TIME:
                    return SqlValueType.DATETIME;
                case ColumnInfo.DATA_TYPE_DECIMAL:
                case ColumnInfo.DATA_TYPE_DOUBLE:
                case ColumnInfo.DATA_TYPE_TINYINT:
                case ColumnInfo.DATA_TYPE_SMALLINT:
                case ColumnInfo.DATA_TYPE_INTEGER:
                case ColumnInfo.DATA_TYPE_BIGINT:
                case ColumnInfo.DATA_TYPE_FLOAT:
                    return SqlValueType.NUMBER;
                case ColumnInfo.DATA_TYPE_BINARY:
                    return SqlValueType.BINARY;
                case ColumnInfo.DATA_TYPE_VARCHAR:
                    return SqlValueType.STRING;
            }
            if (value is bool)
                return SqlValueType.BOOLEAN;
            if (value is DateTime || value is DateTimeOffset)
                return SqlValueType.DATETIME;
            if (value is byte[])
                return SqlValueType.BINARY;
            if (value is string || value is char)
                return SqlValueType.STRING;
            // Other IConvertible types, such as int, decimal or double, count as numbers. Anything
            // that is not IConvertible ends as STRING.
            if (value is IConvertible)
                return SqlValueType.NUMBER;
            return SqlValueType.STRING;
        }

        /// <summary>
        /// NULL and UNKNOWN have no data type and map to DATA_TYPE_NOT_SPECIFIED.
        /// </summary>
        internal static int ToDataType(SqlValueType valueType)
        {
            switch (valueType)
            {
                case SqlValueType.BOOLEAN:
                    return ColumnInfo.DATA_TYPE_BOOLEAN;
                case SqlValueType.NUMBER:
                    return ColumnInfo.DATA_TYPE_DECIMAL;
                case SqlValueType.DATETIME:
                    return ColumnInfo.DATA_TYPE_TIMESTAMP;
                case SqlValueType.BINARY:
                    return ColumnInfo.DATA_TYPE_BINARY;
                case SqlValueType.STRING:
                    return ColumnInfo.DATA_TYPE_VARCHAR;
            }
            return ColumnInfo.DATA_TYPE_NOT_SPECIFIED;
        }
    }
}
