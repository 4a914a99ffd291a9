/*
 * ProviderDataConnection runs directly against a MariaDB server whose settings come from
 * MariaDbTests. Each test instance opens its own handle and creates a table with a random d_ name
 * in the constructor, then drops it in Dispose. Run turns alternating name and value arguments
 * into VARCHAR input parameters for ExecuteQuery. Procedure calls pass 4 and EXEC instead. Results
 * are read back through MySQLDataReader or DataTable.Load, covering plain statements, prepared
 * inserts, output parameters, schema lists, the sys_ metadata tables, transactions and MySQL
 * string syntax.
 */
using System;
using System.Data;
using System.Linq;
using System.Data.CData.MySQL;
using EvdeFen.Sql;
using SshTransport;
using Xunit;

namespace MySQL.Tests
{
    /// <summary>
    /// Runs the connection handle of MySQLConnection (its data-access chain and the data reader)
    /// on the local MariaDB server, past the licence check that MySQLConnection.Open makes.
    /// </summary>
    public class DataAccessTests : IDisposable
    {
        private readonly ProviderDataConnection handle;
        /// <summary>
        /// Eight hex characters of a new Guid make a table name unique per test instance. The
        /// procedure, view and child table names in the tests are built from it with p_, pX, v_ and
        /// c_ prefixes.
        /// </summary>
        private readonly string table = "d_" + Guid.NewGuid().ToString("N").Substring(0, 8);

        /// <summary>
        /// The connection string goes through the builder, so the handle receives the values the
        /// builder reads for each keyword.
        /// </summary>
        public DataAccessTests()
        {
            // The settings MySQLConnection hands its handle for the add-in's connection string.
            MySQLConnectionStringBuilder settings = new MySQLConnectionStringBuilder("Server=127.0.0.1;Database=" + MariaDbTests.Database + ";User=" + MariaDbTests.User + ";Password=" + MariaDbTests.Password + ";Port=" + MariaDbTests.Port);
            // Each builder value is copied by name into ConnectionProperties, which SetParameters
            // hands to the handle before Open.
            ConnectionProperties properties = new ConnectionProperties();
            properties.Set("Server", settings.Server);
            properties.Set("Database", settings.Database);
            properties.Set("User", settings.User);
            properties.Set("Password", settings.Password);
            properties.Set("Port", settings.Port);
            handle = new ProviderDataConnection("tests");
            handle.SetParameters(properties);
            handle.Open();
            // id is the primary key, which the IsKey and foreign-key tests depend on.
            Run("CREATE TABLE " + table + " (id INT PRIMARY KEY, name VARCHAR(50))");
        }

        /// <summary>
        /// The table is dropped before Close because Run needs the open handle. Objects that depend
        /// on the table are dropped first, in each test's own finally.
        /// </summary>
        public void Dispose()
        {
            Run("DROP TABLE " + table);
            handle.Close();
        }

        /// <summary>
        /// nameValues alternate name and value and so must have an even length. For example,
        /// Run(sql, "a", "first", "b", "second") binds a = first and b = second, both as VARCHAR
        /// inputs.
        /// </summary>
        private IResultSet Run(string sql, params object[] nameValues)
        {
            QueryParameterCollection parameters = new QueryParameterCollection();
            for (int i = 0; i < nameValues.Length; i += 2)
            {
                parameters.Add(new QueryParameter((string)nameValues[i], ColumnInfo.DATA_TYPE_VARCHAR, QueryParameter.INPUT, nameValues[i + 1]));
            }
            return handle.ExecuteQuery(1, sql, parameters, 0);
        }

        [Fact]
        public void TheAddInsTableListFillsADataTable()
        {
            Run("INSERT INTO " + table + " (id, name) VALUES (1, 'x')");

            DataTable tables = new DataTable();
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA=@schema ", "schema", MariaDbTests.Database), null, CommandBehavior.Default))
            {
                tables.Load(reader);
            }

            // INFORMATION_SCHEMA reports a plain table with TABLE_TYPE BASE TABLE, which sets it
            // apart from a view.
            Assert.Contains(tables.Rows.Cast<DataRow>(), row => table.Equals(row["TABLE_NAME"]) && "BASE TABLE".Equals(row["TABLE_TYPE"]));
        }

        [Fact]
        public void APreparedInsertRunsOncePerParameterSet()
        {
            // The statement is prepared once and then run for each id with a new parameter set,
            // with the id passed as VARCHAR text into the INT column.
            SQLQuery insert = handle.PrepareQuery(1, "INSERT INTO " + table + " (id, name) VALUES (?, ?)");
            Assert.True(insert.IsPrepared());

            for (int id = 1; id <= 2; id++)
            {
                QueryParameterCollection values = new QueryParameterCollection();
                values.Add(new QueryParameter("p1", ColumnInfo.DATA_TYPE_VARCHAR, QueryParameter.INPUT, id.ToString()));
                // The apostrophe in it's is bound as a value, not spliced into the SQL, so the
                // caller does not escape it.
                values.Add(new QueryParameter("p2", ColumnInfo.DATA_TYPE_VARCHAR, QueryParameter.INPUT, "it's " + id));
                Assert.Equal(1, handle.ExecuteQuery(insert, values, 0).GetRowsAffected());
            }

            // ORDER BY id fixes the read order, 1 then 2.
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT name FROM " + table + " ORDER BY id"), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                Assert.Equal("it's 1", reader.GetString(0));
                Assert.True(reader.Read());
                Assert.Equal("it's 2", reader.GetString(0));
            }
        }

        [Fact]
        public void AProcedureCallGivesItsOutputParameter()
        {
            string procedure = "p_" + table;
            // A single-statement body needs no BEGIN ... END. With a = 21, b = 21 * 2 = 42.
            Run("CREATE PROCEDURE " + procedure + "(IN a INT, OUT b INT) SET b = a * 2");
            try
            {
                QueryParameterCollection values = new QueryParameterCollection();
                values.Add(new QueryParameter("a", ColumnInfo.DATA_TYPE_INTEGER, QueryParameter.INPUT, 21));
                values.Add(new QueryParameter("b", ColumnInfo.DATA_TYPE_INTEGER, QueryParameter.OUTPUT, null));
                // The result is cast to ISPResultSet to read the OUTPUT parameter b by its name
                // and type.
                IResultSet result = handle.ExecuteQuery(4, "EXEC " + procedure, values, 0);

                Assert.Equal(42, Convert.ToInt32(((ISPResultSet)result).GetOutputValue("b", ColumnInfo.DATA_TYPE_INTEGER)));
            }
            finally
            {
                // The procedure is dropped in finally, even when an assertion fails, so it does
                // not outlive the test on the shared server.
                Run("DROP PROCEDURE " + procedure);
            }
        }

        [Fact]
        public void AProcedureCallGivesBothOfItsOutputParameters()
        {
            string procedure = "p_" + table;
            // With a = 21 the body sets b = 42 and c = 21 + 1 = 22, and both outputs are read by
            // name from the same result.
            Run("CREATE PROCEDURE " + procedure + "(IN a INT, OUT b INT, OUT c INT) BEGIN SET b = a * 2; SET c = a + 1; END");
            try
            {
                QueryParameterCollection values = new QueryParameterCollection();
                values.Add(new QueryParameter("a", ColumnInfo.DATA_TYPE_INTEGER, QueryParameter.INPUT, 21));
                values.Add(new QueryParameter("b", ColumnInfo.DATA_TYPE_INTEGER, QueryParameter.OUTPUT, null));
                values.Add(new QueryParameter("c", ColumnInfo.DATA_TYPE_INTEGER, QueryParameter.OUTPUT, null));
                ISPResultSet result = (ISPResultSet)handle.ExecuteQuery(4, "EXEC " + procedure, values, 0);

                Assert.Equal(42, Convert.ToInt32(result.GetOutputValue("b", ColumnInfo.DATA_TYPE_INTEGER)));
                Assert.Equal(22, Convert.ToInt32(result.GetOutputValue("c", ColumnInfo.DATA_TYPE_INTEGER)));
            }
            finally
            {
                Run("DROP PROCEDURE " + procedure);
            }
        }

        [Fact]
        public void AnInoutParameterTakesItsValueInAndGivesTheNewOneBack()
        {
            string procedure = "p_" + table;
            Run("CREATE PROCEDURE " + procedure + "(INOUT b INT) SET b = b * 2");
            try
            {
                QueryParameterCollection values = new QueryParameterCollection();
                // INPUT_OUTPUT sends 21 in, and the same name b reads back 21 * 2 = 42.
                values.Add(new QueryParameter("b", ColumnInfo.DATA_TYPE_INTEGER, QueryParameter.INPUT_OUTPUT, 21));
                IResultSet result = handle.ExecuteQuery(4, "EXEC " + procedure, values, 0);

                Assert.Equal(42, Convert.ToInt32(((ISPResultSet)result).GetOutputValue("b", ColumnInfo.DATA_TYPE_INTEGER)));
            }
            finally
            {
                Run("DROP PROCEDURE " + procedure);
            }
        }

        [Fact]
        public void GetSchemaListsTheTableAndItsColumns()
        {
            // The restrictions are catalog, schema and table. null leaves the first one open, and
            // the random table name narrows the list to one row.
            DataTable tables = handle.GetSchema("Tables", new string[] { null, MariaDbTests.Database, table });
            Assert.Equal(1, tables.Rows.Count);
            Assert.Equal(table, tables.Rows[0]["TABLE_NAME"]);

            DataTable columns = handle.GetSchema("Columns", new string[] { null, MariaDbTests.Database, table });
            // Columns come back in table order, id then name.
            Assert.Equal(new[] { "id", "name" }, columns.Rows.Cast<DataRow>().Select(row => (string)row["COLUMN_NAME"]).ToArray());
        }

        [Fact]
        public void TheMetadataTablesListTheTableAndItsColumns()
        {
            // A SELECT on sys_tables and sys_tablecolumns is answered by the metadata access from the server's lists.
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT TableName, TableType FROM sys_tables WHERE TableName = @t", "t", table), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                Assert.Equal(table, reader["TableName"]);
                // Here a plain table is reported as TABLE rather than BASE TABLE.
                Assert.Equal("TABLE", reader["TableType"]);
                Assert.False(reader.Read());
            }
            // A LIKE pattern is applied to the table list as a pattern.
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT TableName FROM sys_tables WHERE TableName LIKE @p", "p", table.Substring(0, 6) + "%"), null, CommandBehavior.Default))
            {
                // The first six characters, d_ plus four hex digits, followed by % form a pattern
                // that matches this table's name.
                Assert.True(reader.Read());
                Assert.Equal(table, reader["TableName"]);
            }
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT TableName FROM sys_tables WHERE TableName LIKE 'zz%'"), null, CommandBehavior.Default))
            {
                // Every test object name starts with d_, c_, v_ or p, so the zz% pattern matches
                // none of them.
                Assert.False(reader.Read());
            }
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT ColumnName, IsKey FROM sys_tablecolumns WHERE TableName = @t", "t", table), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                Assert.Equal("id", reader["ColumnName"]);
                // id is the primary key, so IsKey is true; name follows and is the last column.
                Assert.Equal(true, reader["IsKey"]);
                Assert.True(reader.Read());
                Assert.Equal("name", reader["ColumnName"]);
                Assert.False(reader.Read());
            }
            // A LIKE pattern gives the columns of each table it matches.
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT TableName, ColumnName FROM sys_tablecolumns WHERE TableName LIKE @p", "p", table), null, CommandBehavior.Default))
            {
                // With the full table name as the pattern, the table's two columns come back, id
                // and name, and no third row.
                Assert.True(reader.Read());
                Assert.Equal(table, reader["TableName"]);
                Assert.True(reader.Read());
                Assert.False(reader.Read());
            }
            // Without a name or with a pattern that also matches the table, sys_viewcolumns lists the view's columns only, sys_tablecolumns both.
            string view = "v_" + table;
            // The view has one column, name, so sys_tablecolumns gives the table twice and the
            // view once.
            Run("CREATE VIEW " + view + " AS SELECT name FROM " + table);
            try
            {
                // tablesOf binds @p to % plus the table name, which matches both the table and v_
                // plus the table name. It keeps only names ending in the table name, so other
                // objects on the server drop out. A query without @p just leaves the parameter
                // unused.
                Func<string, string[]> tablesOf = sql => { DataTable rows = new DataTable(); rows.Load(new MySQLDataReader(Run(sql, "p", "%" + table), null, CommandBehavior.Default)); return rows.Rows.Cast<DataRow>().Select(row => (string)row["TableName"]).Where(name => name.EndsWith(table)).ToArray(); };
                Assert.Equal(new[] { view }, tablesOf("SELECT TableName FROM sys_viewcolumns"));
                Assert.Equal(new[] { view }, tablesOf("SELECT TableName FROM sys_viewcolumns WHERE TableName LIKE @p"));
                // The table's rows come first, one for id and one for name, then the view's single
                // row.
                Assert.Equal(new[] { table, table, view }, tablesOf("SELECT TableName FROM sys_tablecolumns WHERE TableName LIKE @p"));
            }
            finally
            {
                // The view is dropped in finally so it never outlives the test.
                Run("DROP VIEW " + view);
            }
        }

        [Fact]
        public void SysTableColumnsNamesTheColumnsTypes()
        {
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT ColumnName, DataTypeName FROM sys_tablecolumns WHERE TableName = @t", "t", table), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                // Type names come back lowercase and without length, so INT is int and VARCHAR(50)
                // is varchar.
                Assert.Equal("int", reader["DataTypeName"]);
                Assert.True(reader.Read());
                Assert.Equal("varchar", reader["DataTypeName"]);
            }
        }

        [Fact]
        public void SysForeignKeysListsAForeignKeyButNotAUniqueKey()
        {
            string child = "c_" + table;
            // The unique index on name is a key that is not a foreign key, so sys_foreignkeys for
            // the parent table must stay empty.
            Run("CREATE UNIQUE INDEX u_name ON " + table + " (name)");
            // The child's parent column references the table's id, which gives one foreign key
            // whose column is parent.
            Run("CREATE TABLE " + child + " (id INT PRIMARY KEY, parent INT, CONSTRAINT fk_parent FOREIGN KEY (parent) REFERENCES " + table + " (id))");
            try
            {
                Func<string, string[]> keysOf = name => { DataTable keys = new DataTable(); keys.Load(new MySQLDataReader(Run("SELECT ColumnName FROM sys_foreignkeys WHERE TableName = @t", "t", name), null, CommandBehavior.Default)); return keys.Rows.Cast<DataRow>().Select(row => (string)row["ColumnName"]).ToArray(); };
                Assert.Equal(new[] { "parent" }, keysOf(child));
                Assert.Empty(keysOf(table));
            }
            finally
            {
                // The child goes first, since its foreign key refers to the table that Dispose
                // drops.
                Run("DROP TABLE " + child);
            }
        }

        [Fact]
        public void SysProcedureParametersListsAProcedureWhoseNameHoldsAnUnderscore()
        {
            string procedure = "p_" + table;
            Run("CREATE PROCEDURE " + procedure + "(IN a INT, OUT b INT) SET b = a * 2");
            try
            {
                // The name p_d_... holds underscores, which a LIKE would read as wildcards. The
                // equality lookup still returns exactly this procedure's two parameters, a and b.
                using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT ColumnName FROM sys_procedureparameters WHERE ProcedureName = @p", "p", procedure), null, CommandBehavior.Default))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("a", reader["ColumnName"]);
                    Assert.True(reader.Read());
                    Assert.Equal("b", reader["ColumnName"]);
                    Assert.False(reader.Read());
                }
            }
            finally
            {
                Run("DROP PROCEDURE " + procedure);
            }
        }

        [Fact]
        public void SysProceduresTakeAnEqualNameAsTheNameItselfAndALikeOneAsAPattern()
        {
            // 'p_d_...' as a LIKE pattern also matches its look-alike 'pXd_...'.
            string procedure = "p_" + table, lookAlike = "pX" + table;
            Run("CREATE PROCEDURE " + procedure + "(IN a INT, OUT b INT) SET b = a * 2");
            // In a LIKE pattern, _ matches any one character, so p_ plus the table name also
            // matches pX plus the table name. The = query gives only the one procedure, while the
            // LIKE query below gives both.
            Run("CREATE PROCEDURE " + lookAlike + "(INOUT c INT) SET c = c + 1");
            try
            {
                using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT ProcedureName FROM sys_procedures WHERE ProcedureName = @p", "p", procedure), null, CommandBehavior.Default))
                {
                    Assert.True(reader.Read());
                    Assert.Equal(procedure, reader["ProcedureName"]);
                    Assert.False(reader.Read());
                }
                DataTable rows = new DataTable();
                using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT ProcedureName, ColumnName FROM sys_procedureparameters WHERE ProcedureName LIKE @p", "p", procedure), null, CommandBehavior.Default))
                {
                    rows.Load(reader);
                }
                // Ordinal order puts pX before p_ because 'X' (0x58) sorts below '_' (0x5F). So
                // the expected list is lookAlike.c, then procedure.a and procedure.b.
                Assert.Equal(new[] { lookAlike + ".c", procedure + ".a", procedure + ".b" }, rows.Rows.Cast<DataRow>().Select(row => row["ProcedureName"] + "." + row["ColumnName"]).OrderBy(name => name, StringComparer.Ordinal).ToArray());
            }
            finally
            {
                Run("DROP PROCEDURE " + procedure);
                // Both procedures are dropped so that neither outlives the test.
                Run("DROP PROCEDURE " + lookAlike);
            }
        }

        [Fact]
        public void ARolledBackTransactionLeavesNoRow()
        {
            // The isolation level is set before BeginTransaction. The INSERT runs on the same
            // handle, so it belongs to the transaction that the rollback undoes.
            handle.SetTransactionLevel((int)IsolationLevel.ReadCommitted);
            handle.BeginTransaction();
            Run("INSERT INTO " + table + " (id, name) VALUES (1, 'gone')");
            handle.RollbackTransaction();

            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT COUNT(*) FROM " + table), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                // The count is converted to Int64, so the expected zero is written as 0L.
                Assert.Equal(0L, Convert.ToInt64(reader.GetValue(0)));
            }
        }

        [Fact]
        public void InsertAndDeleteThroughTheDataAccessReportTheirCounts()
        {
            // One multi-row INSERT with two bound values reports 2 rows. Deleting where name =
            // second then reports 1, leaving only the first row.
            Assert.Equal(2, Run("INSERT INTO " + table + " (id, name) VALUES (1, @a), (2, @b)", "a", "first", "b", "second").GetRowsAffected());
            Assert.Equal(1, Run("DELETE FROM " + table + " WHERE name = @a", "a", "second").GetRowsAffected());

            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT id, name FROM " + table), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                // The INT column id reads back as System.Int32.
                Assert.Equal(typeof(int), reader.GetFieldType(0));
                Assert.Equal("first", reader["name"]);
                Assert.False(reader.Read());
            }
        }

        [Fact]
        public void MySqlsStringFormsReachTheServerAsStrings()
        {
            // MySQL reads "..." as a string and \' as a quote inside one.
            Run("INSERT INTO " + table + " (id, name) VALUES (1, \"dq\"), (2, 'O\\'Brien \\\\ x')");

            // Double quotes mark a string literal here, so name = "dq" matches row 1, OR id = 2
            // adds row 2, and ORDER BY id fixes the order.
            using (MySQLDataReader reader = new MySQLDataReader(Run("SELECT name FROM " + table + " WHERE name = \"dq\" OR id = 2 ORDER BY id"), null, CommandBehavior.Default))
            {
                Assert.True(reader.Read());
                Assert.Equal("dq", reader["name"]);
                Assert.True(reader.Read());
                // The C# literal sent 'O\'Brien \\ x', which MySQL reads as O'Brien \ x, since \'
                // is a quote and \\ is one backslash. The expected C# string holds that same text.
                Assert.Equal("O'Brien \\ x", reader["name"]);
            }
        }
    }
}
