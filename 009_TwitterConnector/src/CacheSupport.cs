using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace Twitter.Connector
{
    /// <summary>
    /// The cache database the cache writers (DeleteRowsOperation, TempTableInsertOperation,
    /// UpdateDuplicateOperation) and the backup strategies write through: an ADO.NET connection of
    /// the provider a factory makes, in a SQL dialect ("SQLite", "MySQL", ...). Log levels: LogWarning
    /// warnings, LogProgress progress. SyncRoot is the lock its writers hold; BeginTable and EndTable
    /// bracket the writing of a table; ToSql writes a statement in the dialect; CreateTableLike creates
    /// a table shaped like another; CreateTable creates a table of given columns and AddMissingColumns
    /// adds the columns a table lacks; GetColumns reads a table's
    /// columns (it fails when there is no such table); ExecuteQuery runs a parsed statement.
    /// </summary>
    internal class ProviderContext
    {
        public const int LogWarning = 2;
        public const int LogProgress = 3;

        private readonly DbConnection connection;
        private readonly string dialect;
        private DbTransaction transaction;

        public ProviderContext(DbProviderFactory factory, string connectionString, string dialect)
        {
            this.dialect = dialect ?? "";
            connection = factory.CreateConnection();
            connection.ConnectionString = connectionString;
        }

        public object SyncRoot() { return connection; }

        /// <summary>Before a table is written: the connection is opened when it is closed.</summary>
        public void BeginTable(SqlTable table)
        {
            if (connection.State != ConnectionState.Open)
                connection.Open();
        }

        /// <summary>After a table is written: nothing is held for a table, so nothing is released.</summary>
        public void EndTable(SqlTable table) { }

        public string ToSql(SqlStatement statement)
        {
            SqlBuilder builder = SqlBuilder.CreateBuilder(dialect.Length == 0 ? null : dialect);
            builder.SetStatement(statement);
            return builder.Build();
        }

        public DbCommand CreateCommand(string sql)
        {
            BeginTable(null);
            DbCommand command = connection.CreateCommand();
            command.CommandText = sql;
            command.Transaction = transaction;
            return command;
        }

        public void Execute(string sql)
        {
            using (DbCommand command = CreateCommand(sql))
                command.ExecuteNonQuery();
        }

        /// <summary>Creates copy shaped like table (no rows), dropping one left behind when asked.</summary>
        public SqlTable CreateTableLike(SqlTable table, SqlTable copy, bool dropExisting)
        {
            if (dropExisting)
                Execute("DROP TABLE IF EXISTS " + Name(copy));
            Execute("CREATE TABLE " + Name(copy) + " AS SELECT * FROM " + Name(table) + " WHERE 1 = 0");
            return copy;
        }

        /// <summary>Creates a table of the given columns.</summary>
        public void CreateTable(SqlTable table, ColumnInfo[] columns)
        {
            SqlCreateTableStatement create = new SqlCreateTableStatement(null);
            create.SetTable(table);
            SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
            foreach (ColumnInfo column in columns)
                definitions.Add(Definition(column));
            create.SetColumnDefinition(definitions);
            Execute(ToSql(create));
        }

        /// <summary>Adds to target the columns of the rows that it lacks (by name, without case).</summary>
        public void AddMissingColumns(SqlTable target, ColumnInfo[] columns, ColumnInfo[] existing, OperationRequest request)
        {
            HashSet<string> have = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (ColumnInfo column in existing)
                have.Add(column.GetColumnName());
            foreach (ColumnInfo column in columns)
            {
                if (have.Contains(NameOf(column)))
                    continue;
                SqlColumnDefinition definition = Definition(column);
                Execute("ALTER TABLE " + Name(target) + " ADD " + Quote(definition.ColumnName) + " " + definition.DataType);
            }
        }

        public ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            List<ColumnInfo> columns = new List<ColumnInfo>();
            using (DbCommand command = CreateCommand("SELECT * FROM " + Name(new SqlTable(catalog, schema, table)) + " WHERE 1 = 0"))
            using (DbDataReader reader = command.ExecuteReader(CommandBehavior.SchemaOnly))
            {
                for (int i = 0; i < reader.FieldCount; i++)
                    columns.Add(new ColumnInfo(reader.GetName(i), DataType(reader.GetFieldType(i)), 0));
            }
            return columns.ToArray();
        }

        /// <summary>Runs the statement of a query with its parameters; the result set holds no rows.</summary>
        public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior)
        {
            using (DbCommand command = CreateCommand(ToSql(query.GetQuery().GetStatement())))
            {
                foreach (QueryParameter parameter in parameters)
                {
                    DbParameter p = command.CreateParameter();
                    p.ParameterName = parameter.GetName();
                    p.Value = parameter.GetOriginalValue() ?? DBNull.Value;
                    command.Parameters.Add(p);
                }
                command.ExecuteNonQuery();
            }
            return new RowResultSet(new ColumnInfo[0], new List<ExecutionContext2>());
        }

        public void BeginTransaction()
        {
            BeginTable(null);
            transaction = connection.BeginTransaction();
        }

        public void CommitTransaction()
        {
            if (transaction == null)
                return;
            transaction.Commit();
            transaction.Dispose();
            transaction = null;
        }

        public void RollbackTransaction()
        {
            if (transaction == null)
                return;
            transaction.Rollback();
            transaction.Dispose();
            transaction = null;
        }

        public DbTransaction CurrentTransaction() { return transaction; }

        public bool InTransaction() { return transaction != null; }

        public string Name(SqlTable table)
        {
            return IsDialect("MySQL") ? table.GetFullName('`') : table.GetFullName('[', ']');
        }

        public string Quote(string name)
        {
            return IsDialect("MySQL") ? "`" + name.Replace("`", "``") + "`" : "[" + name.Replace("]", "]]") + "]";
        }

        private bool IsDialect(string name) { return string.Equals(dialect, name, StringComparison.OrdinalIgnoreCase); }

        internal static string NameOf(ColumnInfo column)
        {
            return StringHelper.IsNullOrEmpty(column.GetColumnAlias()) ? column.GetColumnName() : column.GetColumnAlias();
        }

        private static SqlColumnDefinition Definition(ColumnInfo column)
        {
            SqlColumnDefinition definition = new SqlColumnDefinition();
            definition.ColumnName = NameOf(column);
            definition.IsKey = column.GetIsKey();
            switch (column.GetDataType())
            {
                case ColumnInfo.DATA_TYPE_BOOLEAN:
                case ColumnInfo.DATA_TYPE_TINYINT:
                case ColumnInfo.DATA_TYPE_SMALLINT:
                case ColumnInfo.DATA_TYPE_INTEGER: definition.DataType = "INTEGER"; break;
                case ColumnInfo.DATA_TYPE_BIGINT: definition.DataType = "BIGINT"; break;
                case ColumnInfo.DATA_TYPE_FLOAT:
                case ColumnInfo.DATA_TYPE_DOUBLE: definition.DataType = "DOUBLE"; break;
                case ColumnInfo.DATA_TYPE_DECIMAL: definition.DataType = "DECIMAL"; break;
                case ColumnInfo.DATA_TYPE_DATE:
                case ColumnInfo.DATA_TYPE_TIME:
                case ColumnInfo.DATA_TYPE_TIMESTAMP: definition.DataType = "DATETIME"; break;
                case ColumnInfo.DATA_TYPE_BINARY: definition.DataType = "BLOB"; break;
                default: definition.DataType = "TEXT"; break;
            }
            return definition;
        }

        private static int DataType(Type type)
        {
            if (type == typeof(long)) return ColumnInfo.DATA_TYPE_BIGINT;
            if (type == typeof(int) || type == typeof(short) || type == typeof(byte)) return ColumnInfo.DATA_TYPE_INTEGER;
            if (type == typeof(bool)) return ColumnInfo.DATA_TYPE_BOOLEAN;
            if (type == typeof(double) || type == typeof(float)) return ColumnInfo.DATA_TYPE_DOUBLE;
            if (type == typeof(decimal)) return ColumnInfo.DATA_TYPE_DECIMAL;
            if (type == typeof(DateTime)) return ColumnInfo.DATA_TYPE_TIMESTAMP;
            if (type == typeof(byte[])) return ColumnInfo.DATA_TYPE_BINARY;
            return ColumnInfo.DATA_TYPE_VARCHAR;
        }
    }

    /// <summary>The table statements of the cache database: Drop drops a table, Rename renames one, CopyRows copies the rows of one table into another, DeleteRows deletes a table's rows.</summary>
    internal static class TableCommands
    {
        public static void Drop(ProviderContext context, SqlTable table)
        {
            context.Execute("DROP TABLE IF EXISTS " + context.Name(table));
        }

        public static void Rename(ProviderContext context, SqlTable from, SqlTable to)
        {
            context.Execute("ALTER TABLE " + context.Name(from) + " RENAME TO " + context.Quote(to.GetName()));
        }

        /// <summary>Copies the rows of source into target, column by column of the source.</summary>
        public static void CopyRows(ProviderContext context, SqlTable source, SqlTable target)
        {
            ColumnInfo[] columns = context.GetColumns(source.GetCatalog(), source.GetSchema(), source.GetName());
            string names = "";
            foreach (ColumnInfo column in columns)
                names += (names.Length == 0 ? "" : ", ") + context.Quote(column.GetColumnName());
            context.Execute("INSERT INTO " + context.Name(target) + " (" + names + ") SELECT " + names + " FROM " + context.Name(source));
        }

        public static void DeleteRows(ProviderContext context, SqlTable table)
        {
            context.Execute("DELETE FROM " + context.Name(table));
        }
    }

    /// <summary>
    /// What a cache writer is told: rows per transaction (0 for none), the staging table suffix,
    /// one transaction around moving the rows into the table; what the write may change
    /// (MayChange: 1 the table's schema, 2 its rows), whether the table is dropped first
    /// (DropsFirst: 1) and whether its rows are deleted first (ClearsFirst: 1); Copy is a copy.
    /// </summary>
    internal sealed class OperationRequest
    {
        public int RowsPerTransaction;
        public string StagingSuffix;
        public bool SingleTransaction;
        public int Changes;
        public int Drop;
        public int Clear;

        public bool MayChange(int flag) { return (Changes & flag) != 0; }
        public bool DropsFirst(int flag) { return (Drop & flag) != 0; }
        public bool ClearsFirst(int flag) { return (Clear & flag) != 0; }
        public OperationRequest Copy() { return (OperationRequest)MemberwiseClone(); }
    }

    /// <summary>What a write gave: the rows written.</summary>
    internal sealed class OperationResult
    {
        public int RowsWritten;
    }

    /// <summary>
    /// Base of the cache writers: a subclass gives the statement (BuildStatement, @p1 ... for the
    /// columns in order) and its own Execute; BuildCommand makes the command of that statement with a
    /// parameter a column and the table of the rows written, WriteRows writes each row of a result set
    /// through it (committing every RowsPerTransaction rows of the request when that is above 0). SchemaManager makes
    /// and widens the tables of the cache database.
    /// </summary>
    internal abstract class WriteOperationBase
    {
        protected internal ProviderContext Context;
        protected internal ILogger Logger;

        protected WriteOperationBase(ProviderContext connection, ILogger logger)
        {
            Context = connection;
            Logger = logger;
        }

        protected internal ProviderContext SchemaManager { get { return Context; } }

        public abstract OperationResult Execute(IResultSet resultSet, SqlTable table, ColumnInfo[] columns, OperationRequest request);

        protected internal abstract string BuildStatement(SqlTable sqlTable, ColumnInfo[] columns);

        protected internal DbCommand BuildCommand(SqlTable table, ColumnInfo[] columns, out DataTable rows)
        {
            DbCommand command = Context.CreateCommand(BuildStatement(table, columns));
            rows = new DataTable();
            for (int i = 0; i < columns.Length; i++)
            {
                DbParameter parameter = command.CreateParameter();
                parameter.ParameterName = "@p" + (i + 1);
                parameter.SourceColumn = ProviderContext.NameOf(columns[i]);
                command.Parameters.Add(parameter);
                rows.Columns.Add(new DataColumn(parameter.SourceColumn, typeof(object)));
            }
            return command;
        }

        protected internal OperationResult WriteRows(DbCommand command, DataTable rows, IResultSet resultSet, ColumnInfo[] columns, OperationRequest request)
        {
            OperationResult result = new OperationResult();
            bool own = request.RowsPerTransaction > 0 && !Context.InTransaction();
            if (own)
                Context.BeginTransaction();
            try
            {
                object[] values = new object[rows.Columns.Count];
                while (resultSet.Next())
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        values[i] = resultSet.GetValue(i) ?? DBNull.Value;
                        command.Parameters[i].Value = values[i];
                    }
                    command.Transaction = Context.CurrentTransaction();
                    command.ExecuteNonQuery();
                    rows.Rows.Add(values);
                    result.RowsWritten++;
                    if (own && result.RowsWritten % request.RowsPerTransaction == 0)
                    {
                        Context.CommitTransaction();
                        Context.BeginTransaction();
                    }
                }
                if (own)
                    Context.CommitTransaction();
            }
            catch
            {
                if (own)
                    Context.RollbackTransaction();
                throw;
            }
            return result;
        }
    }
}
