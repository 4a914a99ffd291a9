namespace EvdeFen.Sql
{
    /// <summary>A column of CREATE TABLE or ALTER TABLE: name, type with its size and scale, and constraints.</summary>
    public class SqlColumnDefinition : ISqlCloneable
    {
        public string ColumnName;
        public string DataType;
        /// <summary>The type as the provider names it, when it differs from DataType.</summary>
        public string ProviderDataType;
        public string ColumnSize;
        public string Scale;
        public bool IsKey;
        public bool IsNullable = true;
        public bool IsAutoIncrement;

        /// <summary>The same flag under the name table writers read.</summary>
        public bool AutoIncrement
        {
            get { return IsAutoIncrement; }
            set { IsAutoIncrement = value; }
        }
        public string DefaultValue;
        /// <summary>Where a CROSS APPLY function finds the column's value (a JSON or XPath path), or null.</summary>
        public string Path;

        public object Clone()
        {
            return MemberwiseClone();
        }
    }
}
