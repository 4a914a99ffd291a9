/*
 * Holds the read-only metadata for one result column: its ordinal, source catalog, schema and
 * table, names and aliases, an integer type code with size, precision and scale, flags such as
 * nullable, key or auto-increment, and a set of extra named values. Every constructor chains into
 * the 23-argument constructor. That constructor fills null aliases from the real names and copies
 * the extra-info entries into a private collection under upper-cased keys. The shorter
 * constructors set the ordinal to DATA_TYPE_NOT_SPECIFIED, mark the column nullable and read-only,
 * and derive the type name through GetDataTypeName. The ordinal-and-info constructors rebuild an
 * existing column with a new position, id, table or names. Extra-info lookups upper-case the
 * requested name so it matches the stored keys, and GetExtraInfo() returns a copy rather than the
 * internal collection.
 */
using System;

using SharePointProvider;

namespace EvdeFen.Sql {

  /// <include file='csdocs/columninfo.xml' path='docs/class[@name="ColumnInfo"]/*' />
  public partial class ColumnInfo {

  #region Column Datatypes
    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_NOT_SPECIFIED"]/*' />
    public const int DATA_TYPE_NOT_SPECIFIED = -1;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_BINARY"]/*' />
    public const int DATA_TYPE_BINARY = 1;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_BLOB"]/*' />
    public const int DATA_TYPE_BLOB = DATA_TYPE_BINARY;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_BOOLEAN"]/*' />
    public const int DATA_TYPE_BOOLEAN = 3;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_DATE"]/*' />
    public const int DATA_TYPE_DATE = 5;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_TIMESTAMP"]/*' />
    public const int DATA_TYPE_TIMESTAMP = 6;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_DECIMAL"]/*' />
    public const int DATA_TYPE_DECIMAL = 7;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_DOUBLE"]/*' />
    public const int DATA_TYPE_DOUBLE = 8;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_TINYINT"]/*' />
    public const int DATA_TYPE_TINYINT = 2;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_SMALLINT"]/*' />
    public const int DATA_TYPE_SMALLINT = 10;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_INTEGER"]/*' />
    public const int DATA_TYPE_INTEGER = 11;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_BIGINT"]/*' />
    public const int DATA_TYPE_BIGINT = 12;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_FLOAT"]/*' />
    public const int DATA_TYPE_FLOAT = 15;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_VARCHAR"]/*' />
    public const int DATA_TYPE_VARCHAR = 16;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_TIME"]/*' />
    public const int DATA_TYPE_TIME = 17;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="DATA_TYPE_OBJECT"]/*' />
    public const int DATA_TYPE_OBJECT = 13;
  #endregion

  #region .Net DataTypes
    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="NET_CUSTOM_TYPE_BASE"]/*' />
    public const int NET_CUSTOM_TYPE_BASE = 1000;

    /// <include file='csdocs/columninfo.xml' path='docs/const[@name="NET_DATA_TYPE_SYSTEM_TYPE"]/*' />
    public const int NET_DATA_TYPE_SYSTEM_TYPE = NET_CUSTOM_TYPE_BASE + 1;
  #endregion



  #region Column Metadata
    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_ordinal"]/*' />
    private readonly int _ordinal;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_id"]/*' />
    private readonly string _id;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_catalogName"]/*' />
    private readonly string _catalogName;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_schemaName"]/*' />
    private readonly string _schemaName;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_tableName"]/*' />
    private readonly string _tableName;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_tableAlias"]/*' />
    private readonly string _tableAlias;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_columnName"]/*' />
    private readonly string _columnName;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_columnAlias"]/*' />
    private readonly string _columnAlias;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_dataType"]/*' />
    private readonly int _dataType;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_columnSize"]/*' />
    private readonly int _columnSize;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_precision"]/*' />
    private readonly int _precision;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_scale"]/*' />
    private readonly int _scale;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_dataTypeName"]/*' />
    private readonly string _dataTypeName;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isDbGenerated"]/*' />
    private readonly bool _isDbGenerated;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isOwnedByDB"]/*' />
    private readonly bool _isOwnedByDB;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isHidden"]/*' />
    private readonly bool _isHidden;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isNullable"]/*' />
    private readonly bool _isNullable;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isReadonly"]/*' />
    private readonly bool _isReadonly;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isKey"]/*' />
    private readonly bool _isKey;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_isAutoIncrement"]/*' />
    private readonly bool _isAutoIncrement;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_description"]/*' />
    private readonly string _description;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_reference"]/*' />
    private readonly string _reference;

    /// <include file='csdocs/columninfo.xml' path='docs/field[@name="_extraInfo"]/*' />
    private readonly RequestParameters _extraInfo;
  #endregion

  #region Constructors
    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(columnName, columnAlias)"]/*' />
    public ColumnInfo(string columnName, string columnAlias)
     : this(DATA_TYPE_NOT_SPECIFIED,
            "",
            "",
            "",
            "",
            "",
            columnName,
            columnAlias,
            DATA_TYPE_VARCHAR,
            2000,
            0,
            0,
            GetDataTypeName(DATA_TYPE_VARCHAR),
            false,
            false,
            false,
            true,
            true,
            false,
            false,
            null,
            null,
            null) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(columnName, dataType, columnSize)"]/*' />
    public ColumnInfo(string columnName, int dataType, int columnSize)
     : this(DATA_TYPE_NOT_SPECIFIED,
            "",
            "",
            "",
            "",
            "",
            columnName,
            null,
            dataType,
            columnSize,
            0,
            0,
            GetDataTypeName(dataType),
            false,
            false,
            false,
            true,
            true,
            false,
            false,
            null,
            null,
            null) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(columnName, columnAlias, dataType, columnSize)"]/*' />
    public ColumnInfo(string columnName,
                      string columnAlias,
                      int dataType,
                      int columnSize)
     : this(DATA_TYPE_NOT_SPECIFIED,
            "",
            "",
            "",
            "",
            "",
            columnName,
            columnAlias,
            dataType,
            columnSize,
            0,
            0,
            GetDataTypeName(dataType),
            false,
            false,
            false,
            true,
            true,
            false,
            false,
            null,
            null,
            null) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(tableName, tableAlias, columnName, columnAlias, dataType, columnSize)"]/*' />
    public ColumnInfo(string tableName,
                      string tableAlias,
                      string columnName,
                      string columnAlias,
                      int dataType,
                      int columnSize)
     : this(DATA_TYPE_NOT_SPECIFIED,
            "",
            "",
            "",
            tableName,
            tableAlias,
            columnName,
            columnAlias,
            dataType,
            columnSize,
            0,
            0,
            GetDataTypeName(dataType),
            false,
            false,
            false,
            true,
            true,
            false,
            false,
            null,
            null,
            null) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(ordinal, info)"]/*' />
    public ColumnInfo(int ordinal, ColumnInfo info)
     : this(ordinal,
            info._id,
            info._catalogName,
            info._schemaName,
            info._tableName,
            info._tableAlias,
            info._columnName,
            info._columnAlias,
            info._dataType,
            info._columnSize,
            info._precision,
            info._scale,
            info._dataTypeName,
            info._isDbGenerated,
            info._isOwnedByDB,
            info._isHidden,
            info._isNullable,
            info._isReadonly,
            info._isKey,
            info._isAutoIncrement,
            info._description,
            info._reference,
            info._extraInfo) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(ordinal, id, tableName, tableAlias, info)"]/*' />
    public ColumnInfo(int ordinal,
                      string id,
                      string tableName,
                      string tableAlias,
                      ColumnInfo info)
     : this(ordinal,
            id,
            info._catalogName,
            info._schemaName,
            tableName,
            tableAlias,
            info._columnName,
            info._columnAlias,
            info._dataType,
            info._columnSize,
            info._precision,
            info._scale,
            info._dataTypeName,
            info._isDbGenerated,
            info._isOwnedByDB,
            info._isHidden,
            info._isNullable,
            info._isReadonly,
            info._isKey,
            info._isAutoIncrement,
            info._description,
            info._reference,
            info._extraInfo) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(ordinal, tableName, tableAlias, columnName, columnAlias, info)"]/*' />
    public ColumnInfo(int ordinal,
                      string tableName,
                      string tableAlias,
                      string columnName,
                      string columnAlias,
                      ColumnInfo info)
     : this(ordinal,
            info._id,
            info._catalogName,
            info._schemaName,
            tableName,
            tableAlias,
            columnName,
            columnAlias,
            info._dataType,
            info._columnSize,
            info._precision,
            info._scale,
            info._dataTypeName,
            info._isDbGenerated,
            info._isOwnedByDB,
            info._isHidden,
            info._isNullable,
            info._isReadonly,
            info._isKey,
            info._isAutoIncrement,
            info._description,
            info._reference,
            info._extraInfo) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(ordinal, id, catalogName, schemaName, tableAlias, columnName, dataType, columnSize, numericPrecision, numericScale, dataTypeName, isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extraInfo)"]/*' />
    public ColumnInfo(int ordinal,
                      string id,
                      string catalogName,
                      string schemaName,
                      string tableAlias,
                      string columnName,
                      int dataType,
                      int columnSize,
                      int precision,
                      int scale,
                      string dataTypeName,
                      bool isDbGenerated,
                      bool isOwnedByDB,
                      bool isHidden,
                      bool isNullable,
                      bool isReadonly,
                      bool isKey,
                      bool isAutoIncrement,
                      string description,
                      string reference,
                      RequestParameters extraInfo)
     : this(ordinal,
            id,
            catalogName,
            schemaName,
            tableAlias,
            tableAlias,
            columnName,
            columnName,
            dataType,
            columnSize,
            precision,
            scale,
            dataTypeName,
            isDbGenerated,
            isOwnedByDB,
            isHidden,
            isNullable,
            isReadonly,
            isKey,
            isAutoIncrement,
            description,
            reference,
            extraInfo) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(info, extraInfo)"]/*' />
    public ColumnInfo(ColumnInfo info,
                      RequestParameters extraInfo)
     : this(info._ordinal,
            info._id,
            info._catalogName,
            info._schemaName,
            info._tableName,
            info._tableAlias,
            info._columnName,
            info._columnAlias,
            info._dataType,
            info._columnSize,
            info._precision,
            info._scale,
            info._dataTypeName,
            info._isDbGenerated,
            info._isOwnedByDB,
            info._isHidden,
            info._isNullable,
            info._isReadonly,
            info._isKey,
            info._isAutoIncrement,
            info._description,
            info._reference,
            extraInfo) {
    }

    /// <include file='csdocs/columninfo.xml' path='docs/constructor[@name="(ordinal, id, catalogName, schemaName, tableName, tableAlias, columnName, columnAlias, dataType, columnSize, numericPrecision, numericScale, dataTypeName, isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extraInfo)"]/*' />
    public ColumnInfo(int ordinal,
                      string id,
                      string catalogName,
                      string schemaName,
                      string tableName,
                      string tableAlias,
                      string columnName,
                      string columnAlias,
                      int dataType,
                      int columnSize,
                      int precision,
                      int scale,
                      string dataTypeName,
                      bool isDbGenerated,
                      bool isOwnedByDB,
                      bool isHidden,
                      bool isNullable,
                      bool isReadonly,
                      bool isKey,
                      bool isAutoIncrement,
                      string description,
                      string reference,
                      RequestParameters extraInfo) {
      // The ordinal is stored without checks. The four short constructors pass
      // DATA_TYPE_NOT_SPECIFIED (-1) here, so -1 is the marker for a column that has not been
      // given a position yet.
      _ordinal = ordinal;
      _id = id;
      _catalogName = catalogName;
      _schemaName = schemaName;
      _tableName = tableName;
      // Only null triggers the fallback; an empty string is kept as it is. The short constructors
      // pass "" for both table name and alias, so those columns end up with an empty alias, not
      // the table name. The 21-argument constructor passes its tableAlias as both name and alias,
      // so there the two are always equal.
      _tableAlias = (tableAlias == null) ? tableName : tableAlias;
      _columnName = columnName;
      // A null alias becomes the column name. For example, new ColumnInfo("Price",
      // DATA_TYPE_DECIMAL, 10) passes a null alias, so GetColumnAlias() returns "Price". The
      // 21-argument constructor passes columnName twice, so its alias always matches the name.
      _columnAlias = (columnAlias == null) ? columnName : columnAlias;
      // The type code is stored as given and is not checked against the DATA_TYPE_* constants.
      _dataType = dataType;
      _columnSize = columnSize;
      _precision = precision;
      _scale = scale;
      // This constructor trusts the caller's type name and does not derive it from dataType, so a
      // mismatched pair is kept as passed. Only the short constructors compute the name with
      // GetDataTypeName. For example, DATA_TYPE_VARCHAR with size 2000 in the (columnName,
      // columnAlias) constructor gets "string".
      _dataTypeName = dataTypeName;
      _isDbGenerated = isDbGenerated;
      _isOwnedByDB = isOwnedByDB;
      _isHidden = isHidden;
      _isNullable = isNullable;
      _isReadonly = isReadonly;
      _isKey = isKey;
      _isAutoIncrement = isAutoIncrement;
      _description = description;
      _reference = reference;
      // A fresh collection is always created, even when extraInfo is null, so the field is never
      // null after construction. The caller's RequestParameters object is never stored, so later
      // additions or removals on it do not change this column's key set.
      _extraInfo = new RequestParameters();
      if (extraInfo != null) {
        // Keys are walked with the enumerator protocol: MoveNext before each GetCurrent. The value
        // is then read back from the source by its original-case key.
        KeyEnumerator keys = extraInfo.GetKeys();
        while (keys.MoveNext()) {
          // The cast means every key in the source must be a string; any other key type makes the
          // cast throw and the constructor fail.
          string key = (string)keys.GetCurrent();
          // Keys are upper-cased with the current culture's rules, and GetExtraInfo(string) looks
          // them up the same way. Lookups are therefore case-insensitive as long as the culture is
          // the same in both places. Two source keys that differ only in case map to the same
          // upper-cased key.
          _extraInfo.Add(key.ToUpper(), extraInfo.Get(key));
        }
      }
    }
  #endregion



  #region Accessors
    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetOrdinal"]/*' />
    public int GetOrdinal() {
      // Returns -1 for columns built through the short constructors until one of the ordinal
      // constructors rebuilds them with a real position.
      return _ordinal;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetId"]/*' />
    public string GetId() {
      return _id;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetCatalogName"]/*' />
    public string GetCatalogName() {
      return _catalogName;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetSchemaName"]/*' />
    public string GetSchemaName() {
      return _schemaName;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetTableName"]/*' />
    public string GetTableName() {
      return _tableName;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetTableAlias"]/*' />
    public string GetTableAlias() {
      // Returns the alias after the null fallback in the constructor, so it is null only when both
      // the alias and the table name were passed as null.
      return _tableAlias;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetColumnName"]/*' />
    public string GetColumnName() {
      return _columnName;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetColumnAlias"]/*' />
    public string GetColumnAlias() {
      // Returns the column name when no alias was supplied, so callers can use it as the display
      // name without their own null check.
      return _columnAlias;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetDataType"]/*' />
    public int GetDataType() {
      // Compare the result against the DATA_TYPE_* constants. DATA_TYPE_BLOB and DATA_TYPE_BINARY
      // are both 1, so the two cannot be told apart from this value.
      return _dataType;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetColumnSize"]/*' />
    public int GetColumnSize() {
      return _columnSize;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetPrecision"]/*' />
    public int GetPrecision() {
      return _precision;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetScale"]/*' />
    public int GetScale() {
      return _scale;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetDataTypeName"]/*' />
    public string GetDataTypeName() {
      // Returns the name stored at construction. With the full constructor this may not be what
      // GetDataTypeName would give for GetDataType().
      return _dataTypeName;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsDbGenerated"]/*' />
    public bool GetIsDbGenerated() {
      return _isDbGenerated;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsOwnedByDB"]/*' />
    public bool GetIsOwnedByDB() {
      return _isOwnedByDB;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsHidden"]/*' />
    public bool GetIsHidden() {
      return _isHidden;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsNullable"]/*' />
    public bool GetIsNullable() {
      return _isNullable;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsReadonly"]/*' />
    public bool GetIsReadonly() {
      return _isReadonly;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsKey"]/*' />
    public bool GetIsKey() {
      return _isKey;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetIsAutoIncrement"]/*' />
    public bool GetIsAutoIncrement() {
      return _isAutoIncrement;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetDescription"]/*' />
    public string GetDescription() {
      return _description;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetReference"]/*' />
    public string GetReference() {
      return _reference;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetExtraInfo"]/*' />
    public RequestParameters GetExtraInfo() {
      // Builds a new collection on each call, so callers can change the result without touching
      // this column's entries.
      RequestParameters extraInfo = new RequestParameters();
      KeyEnumerator keys = _extraInfo.GetKeys();
      while (keys.MoveNext()) {
        string key = (string)keys.GetCurrent();
        // Keys are already upper-cased when stored, so upper-casing them again leaves them
        // unchanged under the same culture. Values are the same objects held by the internal
        // collection.
        extraInfo.Add(key.ToUpper(), _extraInfo.Get(key));
      }
      return extraInfo;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="GetExtraInfo"]/*' />
    public string GetExtraInfo(string infoName) {
      // Returns null when the name is null or no entry matches. The requested name is upper-cased
      // before both the ContainsKey test and the Get, so "width" finds an entry stored from
      // "Width" under "WIDTH". A stored value that is not a string makes the cast throw.
      return _extraInfo != null && infoName != null && _extraInfo.ContainsKey(infoName.ToUpper()) ? (string)_extraInfo.Get(infoName.ToUpper()) : null;
    }

    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="ListExtraInfoNames"]/*' />
    public string[] ListExtraInfoNames() {
      // Collects the stored key names, which are already upper-case, in the order the key
      // enumerator yields them.
      ItemList<string> names = new ItemList<string>();
      if (_extraInfo != null) {
        KeyEnumerator keys = _extraInfo.GetKeys();
        while (keys.MoveNext())
          names.Add((string)keys.GetCurrent());
      }
      // When the column has no extra info, nothing is added and the result comes from an empty
      // list.
      return (string[])names.ToArray(typeof(string));
    }
  #endregion



    /// <include file='csdocs/columninfo.xml' path='docs/method[@name="Clone"]/*' />
    public ColumnInfo Clone() {
      // Passes every field to the full constructor, including the already-resolved aliases, so the
      // alias fallback has nothing to change. Because that constructor copies _extraInfo into a
      // new collection, the clone and the original do not share one extra-info object.
      return new ColumnInfo(_ordinal, _id, _catalogName, _schemaName, _tableName, _tableAlias, _columnName, _columnAlias, _dataType, _columnSize, _precision, _scale, _dataTypeName, _isDbGenerated, _isOwnedByDB, _isHidden, _isNullable, _isReadonly, _isKey, _isAutoIncrement, _description, _reference, _extraInfo);
    }



    /// <summary>
    /// Maps a DATA_TYPE_* code to the lower-case name that the short constructors store as the data
    /// type name. The cases are matched by value, not by their order in the switch.
    /// </summary>
    private static string GetDataTypeName(int dataType) {
      switch (dataType) {
        // DATA_TYPE_BLOB has the same value as DATA_TYPE_BINARY, so a BLOB column also gets
        // "binary".
        case DATA_TYPE_BINARY:
          return "binary";
        case DATA_TYPE_BOOLEAN:
          return "boolean";
        case DATA_TYPE_DATE:
          return "date";
        case DATA_TYPE_TIMESTAMP:
          // A timestamp code is named "datetime", not "timestamp".
          return "datetime";
        case DATA_TYPE_DECIMAL:
          return "decimal";
        case DATA_TYPE_DOUBLE:
          return "double";
        case DATA_TYPE_TINYINT:
          return "tinyint";
        case DATA_TYPE_SMALLINT:
          return "smallint";
        case DATA_TYPE_INTEGER:
          return "integer";
        case DATA_TYPE_BIGINT:
          return "bigint";
        case DATA_TYPE_FLOAT:
          return "float";
        case DATA_TYPE_VARCHAR:
          // The varchar code is named "string". This is the name given to the (columnName,
          // columnAlias) constructor's default type.
          return "string";
        case DATA_TYPE_TIME:
          return "time";
        case DATA_TYPE_OBJECT:
          return "object";
      }
      // Any code not listed gets an empty name. This includes DATA_TYPE_NOT_SPECIFIED (-1) and
      // NET_DATA_TYPE_SYSTEM_TYPE (1001).
      return "";
    }
  }
}
