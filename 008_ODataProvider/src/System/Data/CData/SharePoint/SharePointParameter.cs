/*
 * Holds one named value of a command together with the ADO.NET metadata that DbParameter requires.
 * Names are stored with a leading '@'. GetParameterName hands the bare name to code that matches
 * statements, such as the collection's lookup. The DbType follows the value until it is set
 * explicitly: Value infers it through TypeOf, and ResetDbType turns inference back on. Clone makes
 * a member-by-member copy.
 */
using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// A parameter of a SharePointCommand: a named value ("@name") that the statement refers to.
    /// </summary>
    public class SharePointParameter : DbParameter, ICloneable
    {
        /// <summary>
        /// String until a value or an explicit setting changes it. dbTypeSet records whether the
        /// DbType setter has run, which stops Value from inferring over it.
        /// </summary>
        private DbType dbType = DbType.String;
        private bool dbTypeSet;
        private ParameterDirection direction = ParameterDirection.Input;
        private bool isNullable;
        /// <summary>
        /// Never null, because the ParameterName setter stores "" for null or empty input.
        /// </summary>
        private string parameterName = "";
        private int size;
        private string sourceColumn = "";
        private bool sourceColumnNullMapping;
        private DataRowVersion sourceVersion = DataRowVersion.Current;
        private object value;

        /// <summary>
        /// Chains to the name constructor with null, so the name starts as "".
        /// </summary>
        public SharePointParameter() : this((string)null) { }

        public SharePointParameter(string name)
        {
            ParameterName = name;
        }

        public SharePointParameter(string name, DbType dbType) : this(name) { DbType = dbType; }
        public SharePointParameter(string name, object value) : this(name) { Value = value; }
        /// <summary>
        /// Value is assigned first and infers a type, then DbType replaces it and marks it as set.
        /// So new SharePointParameter("n", 5, DbType.String) ends with DbType String, not Int32.
        /// </summary>
        public SharePointParameter(string name, object value, DbType dbType) : this(name) { Value = value; DbType = dbType; }
        public SharePointParameter(string name, DbType dbType, int size) : this(name) { DbType = dbType; Size = size; }
        public SharePointParameter(string name, DbType dbType, int size, string sourceColumn) : this(name) { DbType = dbType; Size = size; SourceColumn = sourceColumn; }
        public SharePointParameter(string name, DbType dbType, string sourceColumn) : this(name) { DbType = dbType; SourceColumn = sourceColumn; }

        /// <summary>Whether a name is written as a parameter: it begins with '@'.</summary>
        public static bool IsParam(string name)
        {
            // Null gives false rather than throwing, so callers can pass a name they have not
            // checked.
            return name != null && name.StartsWith("@");
        }

        /// <summary>The name without its '@', as the statement's parameters carry it.</summary>
        internal string GetParameterName()
        {
            // For "@Id" this gives "Id"; an empty name stays "".
            return IsParam(parameterName) ? parameterName.Substring(1) : parameterName;
        }

        public virtual SharePointParameter Clone()
        {
            // MemberwiseClone copies the fields shallowly: the clone shares the same Value object,
            // while later assignments to either parameter's own fields stay separate.
            return (SharePointParameter)MemberwiseClone();
        }

        object ICloneable.Clone()
        {
            return Clone();
        }

        public override DbType DbType
        {
            get { return dbType; }
            set { dbType = value; dbTypeSet = true; }
        }

        public override ParameterDirection Direction
        {
            get { return direction; }
            set { direction = value; }
        }

        public override bool IsNullable
        {
            get { return isNullable; }
            set { isNullable = value; }
        }

        /// <summary>Names are kept with a leading '@'; one is added when missing.</summary>
        public override string ParameterName
        {
            get { return parameterName; }
            // "id" is stored as "@id" and "@id" is kept as it is. Null or "" become "", never a
            // lone "@".
            set { parameterName = string.IsNullOrEmpty(value) ? "" : (IsParam(value) ? value : "@" + value); }
        }

        public override int Size
        {
            get { return size; }
            set { size = value; }
        }

        public override string SourceColumn
        {
            get { return sourceColumn; }
            set { sourceColumn = value ?? ""; }
        }

        public override bool SourceColumnNullMapping
        {
            get { return sourceColumnNullMapping; }
            set { sourceColumnNullMapping = value; }
        }

        public override DataRowVersion SourceVersion
        {
            get { return sourceVersion; }
            set { sourceVersion = value; }
        }

        /// <summary>Setting a value without a DbType chosen takes the type from the value.</summary>
        public override object Value
        {
            get { return value; }
            set
            {
                this.value = value;
                // Null and DBNull leave the current DbType alone, so a parameter that held 5 and
                // is then set to null still reports Int32.
                if (!dbTypeSet && value != null && value != DBNull.Value)
                    dbType = TypeOf(value);
            }
        }

        public override void ResetDbType()
        {
            // Back to the default. With the flag cleared, the next non-null Value infers the type
            // again.
            dbType = DbType.String;
            dbTypeSet = false;
        }

        private static DbType TypeOf(object value)
        {
            switch (Type.GetTypeCode(value.GetType()))
            {
                case TypeCode.Boolean: return DbType.Boolean;
                case TypeCode.Byte: return DbType.Byte;
                case TypeCode.Int16: return DbType.Int16;
                case TypeCode.Int32: return DbType.Int32;
                case TypeCode.Int64: return DbType.Int64;
                case TypeCode.Single: return DbType.Single;
                case TypeCode.Double: return DbType.Double;
                case TypeCode.Decimal: return DbType.Decimal;
                case TypeCode.DateTime: return DbType.DateTime;
                // Every other type code lands here. A byte[] gives Binary; anything else, such as
                // a Guid, a char or an unsigned integer, gives String.
                default: return value is byte[] ? DbType.Binary : DbType.String;
            }
        }
    }
}
