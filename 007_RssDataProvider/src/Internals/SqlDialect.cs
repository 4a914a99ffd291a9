using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using EvdeFen.Sql;

// The base of the SQL dialects of a driver that runs its SQL through another ADO.NET provider
// (FileMakerSqlDialect): the connection keys it asks for, the catalog read by queries on the
// connection underneath, SQL written back with the engine's builder, the result columns and
// values read from that provider's readers. Written from the dialect's calls; no path of this
// provider makes a dialect.
namespace RssDataProvider
{
    /// <summary>The connection keys a dialect asks for (l).</summary>
    internal class IConnectionSettings
    {
        public string[] l = new string[0];
    }

    /// <summary>What a result set offers, as flags (Q).</summary>
    internal class IResultSetFlags
    {
        public int Q;
    }

    /// <summary>The flags of a result's metadata: L copies them, h tells any of the bits is set, j that all are.</summary>
    internal class IResultMetadata : IResultSetFlags
    {
        public IResultMetadata() { }
        public IResultMetadata(int flags) { Q = flags; }
        public IResultMetadata L() { return new IResultMetadata(Q); }
        public bool h(int bits) { return (Q & bits) != 0; }
        public bool j(int bits) { return (Q & bits) == bits; }
    }

    /// <summary>The adapter of a data type (M gives the adapter of a type code).</summary>
    internal class ITypeAdapter
    {
        public readonly int DataType;
        protected ITypeAdapter(int dataType) { DataType = dataType; }
        public static ITypeAdapter M(int dataType) { return new ITypeAdapter(dataType); }
    }

    /// <summary>How a dialect describes its columns: whether names are quoted and whether types are written with their sizes.</summary>
    internal class ColumnDescriptor
    {
        public readonly SqlDialectBase Dialect;
        public readonly bool QuoteNames;
        public readonly bool WriteSizes;

        public ColumnDescriptor(SqlDialectBase dialect, bool quoteNames, bool writeSizes)
        {
            Dialect = dialect;
            QuoteNames = quoteNames;
            WriteSizes = writeSizes;
        }
    }

    /// <summary>The rows of a query run on the connection underneath: Next moves to a row, Get gives a column's value by name.</summary>
    internal interface IRecordSource
    {
        bool Next();
        object Get(string column);
    }

    /// <summary>The engine's builder dialect name (mg).</summary>
    internal sealed class DialectName
    {
        private readonly string name;
        public DialectName(string name) { this.name = name; }
        public string mg() { return name; }
    }

    /// <summary>The data type code of a .NET type.</summary>
    internal static class DataTypeMapper
    {
        public static int GetDataType(Type type)
        {
            if (type == typeof(string) || type == typeof(char) || type == typeof(Guid)) return ColumnInfo.DATA_TYPE_VARCHAR;
            if (type == typeof(bool)) return ColumnInfo.DATA_TYPE_BOOLEAN;
            if (type == typeof(byte) || type == typeof(sbyte)) return ColumnInfo.DATA_TYPE_TINYINT;
            if (type == typeof(short) || type == typeof(ushort)) return ColumnInfo.DATA_TYPE_SMALLINT;
            if (type == typeof(int) || type == typeof(uint)) return ColumnInfo.DATA_TYPE_INTEGER;
            if (type == typeof(long) || type == typeof(ulong)) return ColumnInfo.DATA_TYPE_BIGINT;
            if (type == typeof(float)) return ColumnInfo.DATA_TYPE_FLOAT;
            if (type == typeof(double)) return ColumnInfo.DATA_TYPE_DOUBLE;
            if (type == typeof(decimal)) return ColumnInfo.DATA_TYPE_DECIMAL;
            if (type == typeof(DateTime) || type == typeof(DateTimeOffset)) return ColumnInfo.DATA_TYPE_TIMESTAMP;
            if (type == typeof(TimeSpan)) return ColumnInfo.DATA_TYPE_TIME;
            if (type == typeof(byte[])) return ColumnInfo.DATA_TYPE_BINARY;
            return ColumnInfo.DATA_TYPE_OBJECT;
        }
    }

    /// <summary>
    /// The base of a driver's SQL dialect over another ADO.NET provider (Connection): the keys
    /// of its connection string (atj), catalogs, schemas and columns (the columns read by a query
    /// whose rows E turns into columns), statements written back with the engine's builder (aub
    /// names its dialect, aua its options), result flags, result columns and values read from
    /// the provider's readers, warnings logged (b, at level ate).
    /// </summary>
    internal abstract class SqlDialectBase
    {
        /// <summary>The connection of the provider underneath, set by the driver that uses the dialect.</summary>
        public IDbConnection Connection;
        protected internal IConnectionSettings atj;
        protected internal DialectName aub = new DialectName("");
        protected internal RebuildOptions aua;
        protected internal int ate = 2;
        /// <summary>The data type values are read as when the provider gives no type.</summary>
        protected internal int G = ColumnInfo.DATA_TYPE_VARCHAR;
        private readonly List<string> warnings = new List<string>();

        protected SqlDialectBase()
        {
            aua = CreateRebuildOptions();
        }

        public virtual IConnectionSettings GetConnectionKeys()
        {
            IConnectionSettings settings = new IConnectionSettings();
            settings.l = new string[] { "Server", "Database", "User", "Password" };
            return settings;
        }

        /// <summary>The catalogs the connection's Databases schema lists.</summary>
        public virtual CatalogInfo[] GetCatalogs()
        {
            List<string> names = SchemaNames("Databases", "database_name", "CATALOG_NAME");
            return CatalogInfo.Build(names.ToArray());
        }

        /// <summary>The schemas the connection's Schemas schema lists.</summary>
        public virtual SchemaInfo[] GetSchemas(string catalog)
        {
            List<SchemaInfo> schemas = new List<SchemaInfo>();
            foreach (string name in SchemaNames("Schemas", "SCHEMA_NAME", "schema_name")) schemas.Add(new SchemaInfo(catalog, name, new Hashtable()));
            return schemas.ToArray();
        }

        /// <summary>The columns the connection's Columns schema lists for a table.</summary>
        public virtual ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            List<ColumnInfo> columns = new List<ColumnInfo>();
            System.Data.Common.DbConnection connection = OpenConnection() as System.Data.Common.DbConnection;
            if (connection == null) return columns.ToArray();
            DataTable rows = connection.GetSchema("Columns", new string[] { catalog, schema, table });
            foreach (DataRow row in rows.Rows)
            {
                string type = Convert.ToString(row["DATA_TYPE"]);
                columns.Add(new ColumnInfo(columns.Count, catalog, schema, Convert.ToString(row["TABLE_NAME"]), Convert.ToString(row["COLUMN_NAME"]), MapTypeCode(type), 0, 0, 0, 0, false, false, false, true, false, false, false, null, null, null));
            }
            return columns.ToArray();
        }

        /// <summary>Runs a query on the connection underneath, its parameters bound by name.</summary>
        protected internal IRecordSource o(string query, QueryParameterCollection parameters)
        {
            IDbCommand command = OpenConnection().CreateCommand();
            command.CommandText = query;
            foreach (QueryParameter parameter in parameters)
            {
                IDbDataParameter value = command.CreateParameter();
                value.ParameterName = parameter.GetName();
                value.Value = parameter.GetOriginalValue() ?? DBNull.Value;
                command.Parameters.Add(value);
            }
            return new ReaderSource(command.ExecuteReader());
        }

        /// <summary>
        /// The columns of a catalog query's rows (TABLE_NAME, COLUMN_NAME, DATA_TYPE, ISREADONLY);
        /// the names in keys are the key columns.
        /// </summary>
        protected internal ColumnInfo[] E(IRecordSource source, ItemList<string> keys, string catalog, string schema, string table)
        {
            List<ColumnInfo> columns = new List<ColumnInfo>();
            try
            {
                while (source.Next())
                {
                    string name = Convert.ToString(source.Get("COLUMN_NAME"));
                    bool isReadonly = Convert.ToInt32(source.Get("ISREADONLY") ?? 0) != 0;
                    columns.Add(new ColumnInfo(columns.Count, catalog, schema, Convert.ToString(source.Get("TABLE_NAME")), name, MapTypeCode(Convert.ToString(source.Get("DATA_TYPE"))), 0, 0, 0, 0, false, false, false, true, isReadonly, keys.Contains(name), false, null, null, null));
                }
            }
            finally
            {
                IDisposable disposable = source as IDisposable;
                if (disposable != null) disposable.Dispose();
            }
            return columns.ToArray();
        }

        /// <summary>A statement as SQL, written by the engine's builder of the dialect with its options.</summary>
        public virtual string RenderStatement(SqlStatement statement)
        {
            SqlBuilder builder = SqlBuilder.CreateBuilder(aub.mg());
            builder.SetBuildOptions(aua);
            builder.SetStatement(statement);
            return builder.Build();
        }

        public virtual IResultSetFlags AdjustResultSetFlags(IResultSet resultSet, SqlTable table, IResultMetadata metadata)
        {
            return metadata;
        }

        /// <summary>A warning of the dialect, kept when its level is within the logged ones.</summary>
        protected internal void b(int level, string code, string message, Exception error)
        {
            if (level <= ate) warnings.Add(string.IsNullOrEmpty(code) ? message : code + ": " + message);
        }

        /// <summary>The result columns of a reader: names, types from their .NET types, tables from the statement.</summary>
        protected internal virtual ItemList<MetaInfo> ReadMetaInfos(IDataReader reader, SqlStatement statement)
        {
            ItemList<MetaInfo> metaInfos = new ItemList<MetaInfo>();
            for (int i = 0; i < reader.FieldCount; i++)
            {
                SqlTable table = statement != null ? gC(statement, i) : null;
                string name = reader.GetName(i);
                metaInfos.Add(new MetaInfo(-1, table == null ? "" : table.GetCatalog(), table == null ? "" : table.GetSchema(), table == null ? null : table.GetName(), table == null ? null : table.GetName(), name, name, DataTypeMapper.GetDataType(reader.GetFieldType(i)), 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null));
            }
            return metaInfos;
        }

        /// <summary>The table a result column comes from: its column's table, else the statement's.</summary>
        protected internal SqlTable gC(SqlStatement statement, int index)
        {
            SqlCollection<SqlColumn> columns = statement.GetColumns();
            if (columns != null && index < columns.Size())
            {
                int at = 0;
                foreach (SqlColumn column in columns)
                {
                    if (at++ != index) continue;
                    if (column.GetTable() != null) return column.GetTable();
                    break;
                }
            }
            return statement.GetTable();
        }

        protected internal virtual int MapTypeCode(string typeName) { return G; }

        protected internal virtual string GetProductName() { return ""; }

        protected internal virtual ITypeAdapter CreateTypeAdapter(string typeName, string nativeType, ColumnMap<string, string> properties)
        {
            return ITypeAdapter.M(MapTypeCode(typeName));
        }

        protected internal virtual ColumnDescriptor CreateDescriptor() { return new ColumnDescriptor(this, true, true); }

        /// <summary>The value of a column as the reader gives it; null for a database null.</summary>
        protected internal virtual object ReadBinaryValue(IDataReader reader, int ordinal, int dataType)
        {
            return reader.IsDBNull(ordinal) ? null : reader.GetValue(ordinal);
        }

        /// <summary>What follows a table's name in its definition (none).</summary>
        protected internal virtual string GetTableSuffix(ColumnMap<string, string> properties) { return ""; }

        /// <summary>A value for the provider: text cut to its size.</summary>
        protected internal virtual object ConvertValue(object value, int size, int dataType)
        {
            string text = value as string;
            if (text != null && size > 0 && text.Length > size) return text.Substring(0, size);
            return value;
        }

        protected internal virtual RebuildOptions CreateRebuildOptions() { return RebuildOptions.Default.Clone(); }

        private IDbConnection OpenConnection()
        {
            if (Connection == null) throw new InvalidOperationException("The dialect has no connection.");
            if (Connection.State != ConnectionState.Open) Connection.Open();
            return Connection;
        }

        private List<string> SchemaNames(string collection, params string[] columns)
        {
            List<string> names = new List<string>();
            DbConnectionSchema(collection, columns, names);
            return names;
        }

        private void DbConnectionSchema(string collection, string[] columns, List<string> names)
        {
            System.Data.Common.DbConnection connection = OpenConnection() as System.Data.Common.DbConnection;
            if (connection == null) return;
            DataTable table = connection.GetSchema(collection);
            foreach (DataRow row in table.Rows)
            {
                foreach (string column in columns)
                {
                    if (!table.Columns.Contains(column)) continue;
                    names.Add(Convert.ToString(row[column]));
                    break;
                }
            }
        }

        /// <summary>The rows of a reader.</summary>
        private sealed class ReaderSource : IRecordSource, IDisposable
        {
            private readonly IDataReader reader;
            public ReaderSource(IDataReader reader) { this.reader = reader; }
            public bool Next() { return reader.Read(); }
            public object Get(string column)
            {
                object value = reader[column];
                return value is DBNull ? null : value;
            }
            public void Dispose() { reader.Dispose(); }
        }
    }
}
