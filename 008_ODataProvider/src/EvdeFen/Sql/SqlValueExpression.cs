using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A literal value, or a parameter (@name, :name or ?) that holds the value bound to it.
    /// </summary>
    public class SqlValueExpression : SqlExpression
    {
        private string _parameterName;
        private SqlValue _value;

        public SqlValueExpression(SqlValueType valueType, string value)
        {
            _value = new SqlValue(valueType, value);
        }

        /// <summary>A literal of a ColumnInfo data type.</summary>
        public SqlValueExpression(int dataType, object value)
        {
            _value = new SqlValue(dataType, value);
        }

        public SqlValueExpression(SqlValue value)
        {
            _value = value ?? SqlValue.NULL;
        }

        /// <summary>A parameter with no value bound yet.</summary>
        public SqlValueExpression(string parameterName) : this(parameterName, null)
        {
        }

        /// <summary>A parameter with its value.</summary>
        public SqlValueExpression(string parameterName, SqlValue value)
        {
            _parameterName = parameterName;
            _value = value;
        }

        public bool IsParameter()
        {
            return _parameterName != null;
        }

        /// <summary>True when the expression is a parameter.</summary>
        public static bool IsParameter(SqlExpression expr)
        {
            return expr is SqlValueExpression && ((SqlValueExpression)expr).IsParameter();
        }

        public string GetParameterName()
        {
            return _parameterName;
        }

        /// <summary>The parameter as the rebuild options write it: its name, or ? for positional markers.</summary>
        public string GetValueAsNamedParameter(RebuildOptions options)
        {
            return options != null && options.GetParaNamePattern() == "?" ? "?" : _parameterName;
        }

        public SqlValue GetValue()
        {
            return _value ?? SqlValue.NULL;
        }

        public SqlValueType GetValueType()
        {
            return GetValue().GetValueType();
        }

        public object GetParameterValue()
        {
            return _value == null ? null : _value.GetOriginalValue();
        }

        public int GetParameterDataType()
        {
            return _value == null ? ColumnInfo.DATA_TYPE_VARCHAR : _value.GetDataType();
        }

        public string GetParameterValueAsString()
        {
            return _value == null ? null : _value.GetValueAsString();
        }

        public string GetValueAsString()
        {
            return GetValue().GetValueAsString();
        }

        /// <summary>Binds a value to the parameter, or replaces the literal.</summary>
        public void UpdateValue(SqlValue value)
        {
            _value = value;
        }

        public override bool IsEvaluatable()
        {
            return _parameterName == null || _value != null;
        }

        public override SqlValue Evaluate()
        {
            return GetValue();
        }

        public override object Clone()
        {
            return MemberwiseClone();
        }
    }
}
