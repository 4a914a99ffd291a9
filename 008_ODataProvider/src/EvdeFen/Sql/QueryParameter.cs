using System;
using System.Globalization;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A value a command binds to a parameter of its statement: the name (@name, or ? by
    /// position), the data type (a ColumnInfo DATA_TYPE, or a DbType code from a command), the
    /// direction (1 input, 2 output, 3 input/output, 6 return value) and the value.
    /// </summary>
    public class QueryParameter
    {
        public const int INPUT = 1;
        public const int OUTPUT = 2;
        public const int INPUT_OUTPUT = 3;
        public const int RETURN_VALUE = 6;

        private string _name;
        private int _dataType;
        private readonly int _direction;
        private object _value;
        private string[] _preferredDateFormats;

        public QueryParameter(string name, object value) : this(name, ColumnInfo.DATA_TYPE_NOT_SPECIFIED, 1, value)
        {
        }

        public QueryParameter(string name, int dataType, object value) : this(name, dataType, 1, value)
        {
        }

        public QueryParameter(string name, int dataType, int direction, object value)
        {
            _name = name;
            _dataType = dataType;
            _direction = direction;
            _value = value;
        }

        public string GetName()
        {
            return _name;
        }

        public void SetName(string name)
        {
            _name = name;
        }

        public int GetDataType()
        {
            return _dataType;
        }

        public int GetDirection()
        {
            return _direction;
        }

        public object GetOriginalValue()
        {
            return _value == DBNull.Value ? null : _value;
        }

        public void SetValue(object value)
        {
            _value = value;
        }

        public SqlValueType GetValueType()
        {
            return new SqlValue(_dataType, GetOriginalValue()).GetValueType();
        }

        /// <summary>The value as text; a date is written in the first preferred format, or ISO.</summary>
        public string GetValueAsString()
        {
            object value = GetOriginalValue();
            if (value is DateTime && _preferredDateFormats != null && _preferredDateFormats.Length > 0)
                return ((DateTime)value).ToString(_preferredDateFormats[0], CultureInfo.InvariantCulture);
            return new SqlValue(_dataType, value).GetValueAsString();
        }

        public void SetPreferredDateFormats(string[] formats)
        {
            _preferredDateFormats = formats;
        }

        public override string ToString()
        {
            return _name + "=" + GetValueAsString();
        }
    }
}
