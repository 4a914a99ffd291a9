using System;
using System.Collections.Generic;
using SharePointProvider;

namespace EvdeFen.Sql
{
    /// <summary>
    /// What newer callers add to ColumnInfo: the binary data type a column is read as, the copy
    /// with every field given (CreateFrom), and the form a database's column listing builds.
    /// </summary>
    public partial class ColumnInfo
    {
        private int _binaryDataType;

        /// <summary>
        /// A column as a database's metadata lists it; extraInfo holds name, value pairs
        /// ("SystemDataType", "System.Int32", ...).
        /// </summary>
        public ColumnInfo(int ordinal, string catalogName, string schemaName, string tableName, string columnName, int dataType, int binaryDataType,
                          int precision, int columnSize, int scale, bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable,
                          bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference, IList<string> extraInfo)
         : this(ordinal, "", catalogName, schemaName, tableName, tableName, columnName, columnName, dataType, columnSize, precision, scale,
                GetDataTypeName(dataType), isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement,
                description, reference, ToParameters(extraInfo)) {
            _binaryDataType = binaryDataType;
        }

        /// <summary>A result column at a place, under its table and column names and aliases, with its type and size.</summary>
        public ColumnInfo(int ordinal, string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int columnSize)
         : this(ordinal, "", "", "", tableName, tableAlias, columnName, columnAlias, dataType, columnSize, 0, 0, GetDataTypeName(dataType),
                false, false, false, true, true, false, false, null, null, null) {
        }

        /// <summary>info with the extra info of a dictionary in place of its own.</summary>
        public ColumnInfo(ColumnInfo info, System.Collections.IDictionary extraInfo)
         : this(info, ToParameters((object)extraInfo)) {
        }

        /// <summary>The data type binary values of the column are read as; 0 when none is set.</summary>
        public int GetBinaryDataType() {
            return _binaryDataType;
        }

        /// <summary>A copy of source, keeping its id, type name and extra info, with every other field given.</summary>
        public static ColumnInfo CreateFrom(ColumnInfo source, int ordinal, string catalogName, string schemaName, string tableName, string tableAlias,
                                            string columnName, string columnAlias, int dataType, int binaryDataType, int columnSize, int precision, int scale,
                                            bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, bool isReadonly, bool isKey,
                                            bool isAutoIncrement, string description, string reference) {
            ColumnInfo copy = new ColumnInfo(ordinal, source._id, catalogName, schemaName, tableName, tableAlias, columnName, columnAlias, dataType,
                                             columnSize, precision, scale, source._dataTypeName, isDbGenerated, isOwnedByDB, isHidden, isNullable,
                                             isReadonly, isKey, isAutoIncrement, description, reference, source._extraInfo);
            copy._binaryDataType = binaryDataType;
            return copy;
        }

        internal void SetBinaryDataType(int binaryDataType) {
            _binaryDataType = binaryDataType;
        }

        internal static RequestParameters ToParameters(IList<string> pairs) {
            RequestParameters parameters = new RequestParameters();
            for (int i = 0; pairs != null && i + 1 < pairs.Count; i += 2)
                parameters.Add(pairs[i], pairs[i + 1]);
            return parameters;
        }

        internal static RequestParameters ToParameters(object extraInfo) {
            if (extraInfo is RequestParameters)
                return (RequestParameters)extraInfo;
            if (extraInfo is IList<string>)
                return ToParameters((IList<string>)extraInfo);
            RequestParameters parameters = new RequestParameters();
            System.Collections.IDictionary map = extraInfo as System.Collections.IDictionary;
            if (map != null) {
                foreach (System.Collections.DictionaryEntry entry in map)
                    parameters.Add(Convert.ToString(entry.Key), entry.Value);
            }
            return parameters;
        }
    }

    /// <summary>
    /// A column's metadata under the name result sets and formulas build it with: a ColumnInfo
    /// given its catalog, schema, table and alias, column and alias, data and binary type.
    /// </summary>
    public class MetaInfo : ColumnInfo
    {
        public MetaInfo(int ordinal, string catalogName, string schemaName, string tableName, string tableAlias, string columnName, string columnAlias,
                        int dataType, int binaryDataType, int columnSize, int precision, int scale, bool isDbGenerated, bool isOwnedByDB,
                        bool isHidden, bool isNullable, bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference,
                        object extraInfo)
         : base(ordinal, "", catalogName, schemaName, tableName, tableAlias, columnName, columnAlias, dataType, columnSize, precision, scale,
                "", isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement, description, reference,
                ToParameters(extraInfo)) {
            SetBinaryDataType(binaryDataType);
        }

        private MetaInfo(int ordinal, string tableName, string tableAlias, string columnName, string columnAlias, ColumnInfo info)
         : base(ordinal, tableName, tableAlias, columnName, columnAlias, info) {
            SetBinaryDataType(info.GetBinaryDataType());
        }

        /// <summary>info under another place, table and column name.</summary>
        public static MetaInfo CreateFrom(int ordinal, string tableName, string tableAlias, string columnName, string columnAlias, ColumnInfo info) {
            return new MetaInfo(ordinal, tableName, tableAlias, columnName, columnAlias, info);
        }
    }

    /// <summary>Conversions between the column metadata forms.</summary>
    public static class InfoUtilities
    {
        /// <summary>Each column as a MetaInfo at its place in the array.</summary>
        public static MetaInfo[] ConvertToMetaInfos(ColumnInfo[] columns)
        {
            MetaInfo[] infos = new MetaInfo[columns == null ? 0 : columns.Length];
            for (int i = 0; i < infos.Length; i++)
                infos[i] = columns[i] as MetaInfo ?? MetaInfo.CreateFrom(i, columns[i].GetTableName(), columns[i].GetTableAlias(), columns[i].GetColumnName(), columns[i].GetColumnAlias(), columns[i]);
            return infos;
        }
    }

    /// <summary>
    /// What a resolved select-list column carries: its ColumnInfo, the name it had at the
    /// source, and how its value is found (a formula, a constant).
    /// </summary>
    public class SqlColumnMeta
    {
        private readonly ColumnInfo _info;

        public string OriginalName;
        public IFormula Formula;
        public bool EvaluateFormula = true;
        public SqlValue SqlConstant;
        public bool EvaluateConstant = true;

        public SqlColumnMeta(ColumnInfo info)
        {
            _info = info;
            OriginalName = info == null ? null : info.GetColumnName();
        }

        public ColumnInfo GetInfo()
        {
            return _info;
        }
    }
}
