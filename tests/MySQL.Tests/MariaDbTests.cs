/*
 * Integration tests that open real client connections to a local MariaDB server and run statements
 * through QueryContext. xUnit builds a new instance for each test, so the constructor opens a
 * connection and creates a scratch table with a random name, and Dispose drops that table and
 * closes the connection; tests therefore never share rows. The Open, Execute and Column helpers
 * take flat name/value pairs and pass them on as connection options or bound parameters. Other
 * tests open their own connections over TLS, through a SOCKS5 relay, or through SSH tunnels signed
 * in by password or key file. They also check the error messages for bad credentials and for a
 * wrong host key.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SshTransport;
using Xunit;

namespace MySQL.Tests
{
    /// <summary>
    /// Runs the provider's client connection and statements on the MariaDB server that .ci/run
    /// starts on this machine. MYSQL_TEST_PORT, MYSQL_TEST_USER, MYSQL_TEST_PASSWORD and
    /// MYSQL_TEST_DATABASE override the defaults (3306, dp, dp-pass, dp_test).
    /// </summary>
    public class MariaDbTests : IDisposable
    {
        /// <summary>
        /// Returns the environment variable, or the default when the variable is unset or empty. An
        /// empty MYSQL_TEST_PORT therefore yields "3306" instead of making int.Parse fail.
        /// </summary>
        private static string Setting(string name, string defaultValue)
        {
            string value = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrEmpty(value) ? defaultValue : value;
        }

        internal static readonly string Host = "127.0.0.1";
        /// <summary>
        /// These initializers run once per type. A non-numeric value makes int.Parse throw, which
        /// surfaces as a TypeInitializationException in every test that touches the class.
        /// </summary>
        internal static readonly int Port = int.Parse(Setting("MYSQL_TEST_PORT", "3306"));
        internal static readonly string User = Setting("MYSQL_TEST_USER", "dp");
        internal static readonly string Password = Setting("MYSQL_TEST_PASSWORD", "dp-pass");
        internal static readonly string Database = Setting("MYSQL_TEST_DATABASE", "dp_test");

        // The SSH server .ci/run starts on this machine for the SSH tunnel (user and password of its test account).
        internal static readonly int SshPort = int.Parse(Setting("SSH_TEST_PORT", "2222"));
        internal static readonly string SshUser = Setting("SSH_TEST_USER", "dpssh");
        internal static readonly string SshPassword = Setting("SSH_TEST_PASSWORD", "dpssh-pass");

        /// <summary>A connection handle with settings only; these tests open no data-access chain.</summary>
        private sealed class SettingsHandle : DataConnectionHandle
        {
            public SettingsHandle() : base("tests") { }
            /// <summary>
            /// Throwing here makes any code path that tries to build a data-access chain fail
            /// loudly instead of running half-configured.
            /// </summary>
            protected internal override EvdeFen.Sql.IDataAccess CreateDataAccess() { throw new NotSupportedException(); }
            public override object GetDbOption(EvdeFen.Sql.DbOptions option) { return null; }
        }

        private readonly MySqlClientConnection connection;
        /// <summary>
        /// Eight hex digits of a fresh GUID give a name such as t_3f2a9c1b. It contains only
        /// letters, digits and an underscore, so it can be pasted into SQL unquoted without
        /// colliding with other runs.
        /// </summary>
        private readonly string table = "t_" + Guid.NewGuid().ToString("N").Substring(0, 8);

        public MariaDbTests()
        {
            connection = Open(Password);
            // The table exists only after the connection is open; every test below relies on it.
            new QueryContext("CREATE TABLE " + table + " (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(50), qty INT)", 1, connection).ExecuteUpdate();
        }

        public void Dispose()
        {
            // The table is dropped before the connection is closed, because DROP needs that open
            // connection.
            new QueryContext("DROP TABLE " + table, 1, connection).ExecuteUpdate();
            connection.Close();
        }

        /// <summary>
        /// Options come as pairs, so ("useSSL", "true", "SSLServerCert", "*") sets two of them. All
        /// options are set before ApplyConnectionSettings, which is where a wrong password makes
        /// Open throw.
        /// </summary>
        private static MySqlClientConnection Open(string password, params string[] options)
        {
            // The arguments false, null, 0, null, null and null leave SSH unused; OpenThroughSsh
            // passes true plus the SSH host, port, user, password and fingerprint in the same
            // positions.
            MySqlClientConnection c = new MySqlClientConnection(new SettingsHandle(), Host, Port, Database, User, password, false, null, 0, null, null, null);
            // The pairs must come in an even count; a trailing name without a value would index
            // past the array and throw IndexOutOfRangeException.
            for (int i = 0; i < options.Length; i += 2)
            {
                c.SetOption(options[i], options[i + 1]);
            }
            c.ApplyConnectionSettings();
            return c;
        }

        /// <summary>
        /// Binds each name/value pair with FieldType.UNDEFINED and returns the affected-row count
        /// that ExecuteUpdate reports.
        /// </summary>
        private int Execute(string sql, params string[] nameValues)
        {
            QueryContext statement = new QueryContext(sql, 1, connection);
            for (int i = 0; i < nameValues.Length; i += 2)
            {
                statement.BindParameter(nameValues[i], FieldType.UNDEFINED, nameValues[i + 1]);
            }
            return statement.ExecuteUpdate();
        }

        /// <summary>
        /// Reads one zero-based column of every row as a string, in the order the server sends the
        /// rows, and closes the result set once Next returns false.
        /// </summary>
        private List<string> Column(string sql, int column, params string[] nameValues)
        {
            QueryContext statement = new QueryContext(sql, 1, connection);
            for (int i = 0; i < nameValues.Length; i += 2)
            {
                statement.BindParameter(nameValues[i], FieldType.UNDEFINED, nameValues[i + 1]);
            }
            MySqlResultSet rows = statement.ExecuteQuery();
            List<string> values = new List<string>();
            while (rows.Next())
            {
                values.Add((string)rows.GetValue(column, FieldType.String));
            }
            rows.Close();
            return values;
        }

        [Fact]
        public void SelectWithAParameterFindsTheRowItsValueNames()
        {
            // The value holds a single quote and a backslash, so the match only works if binding
            // escapes both. The second row gives the WHERE clause something to exclude.
            Execute("INSERT INTO " + table + " (name, qty) VALUES (@name, 1)", "name", "O'Brien \\ Co");
            Execute("INSERT INTO " + table + " (name, qty) VALUES (@name, 2)", "name", "other");

            List<string> names = Column("SELECT name FROM " + table + " WHERE name = @name", 0, "name", "O'Brien \\ Co");

            Assert.Equal(new[] { "O'Brien \\ Co" }, names);
        }

        [Fact]
        public void AParameterAfterAnEscapedQuoteIsBound()
        {
            // After C# unescaping, the SQL literal is 'It\'s \"q\"', which MariaDB reads as It's
            // "q". The @qty after it must still be seen as a parameter and not as part of the
            // string; the SELECT spells the same value with a doubled quote instead.
            Execute("INSERT INTO " + table + " (name, qty) VALUES ('It\\'s \\\"q\\\"', @qty)", "qty", "7");

            Assert.Equal(new[] { "7" }, Column("SELECT qty FROM " + table + " WHERE name = 'It''s \"q\"'", 0));
        }

        [Fact]
        public void InsertUpdateAndDeleteReportTheRowsTheyTouched()
        {
            Assert.Equal(1, Execute("INSERT INTO " + table + " (name, qty) VALUES ('a', 1)"));
            Assert.Equal(2, Execute("INSERT INTO " + table + " (name, qty) VALUES ('b', 2), ('c', 3)"));
            // Backquoted identifiers and a positional ? bound under the name p1. Rows b (2) and c
            // (3) meet qty >= 2, so the update touches 2 rows.
            Assert.Equal(2, Execute("UPDATE `" + table + "` SET `qty` = `qty` + 10 WHERE `qty` >= ?", "p1", "2"));
            // With no WHERE clause, the DELETE removes a, b and c: 3 rows.
            Assert.Equal(3, Execute("DELETE FROM " + table));
        }

        [Fact]
        public void TwoSelectsSentTogetherGiveBothResults()
        {
            // The end-of-rows packet of the first result says that another result follows.
            MySqlResultSet rows = new QueryContext("SELECT 'a'; SELECT 'b'", 1, connection).ExecuteQuery();
            Assert.True(rows.Next());
            Assert.Equal("a", (string)rows.GetValue(0, FieldType.String));
            // NextResult moves to the second result set, and Next must then be called again before
            // its first row can be read.
            Assert.True(rows.NextResult());
            Assert.True(rows.Next());
            Assert.Equal("b", (string)rows.GetValue(0, FieldType.String));
            rows.Close();
        }

        [Fact]
        public void TheAddInsInformationSchemaQueryListsTheDatabasesTables()
        {
            // DataProvider/MySQL.vb, DataObjects: TABLE_NAME is the third column of INFORMATION_SCHEMA.TABLES.
            List<string> tables = Column("SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA=@schema ", 2, "schema", Database);

            // The constructor created the table in Database, so the TABLE_SCHEMA filter must list
            // it.
            Assert.Contains(table, tables);
        }

        [Fact]
        public void AServerErrorCarriesTheServersMessage()
        {
            // ThrowsAny accepts any exception type; only the message, which must repeat the
            // server's table name, is checked.
            Exception error = Assert.ThrowsAny<Exception>(() => Execute("SELECT * FROM no_such_table_here"));

            Assert.Contains("no_such_table_here", error.Message);
        }

        [Fact]
        public void ACp1257ConnectionReadsBalticText()
        {
            // The character set is a connection option, so it goes through Open before
            // ApplyConnectionSettings runs.
            MySqlClientConnection baltic = Open(Password, "characterset", "cp1257");
            try
            {
                MySqlResultSet rows = new QueryContext("SELECT CONVERT(0xE0EFFE USING cp1257)", 1, baltic).ExecuteQuery();
                Assert.True(rows.Next());
                Assert.Equal("\u0105\u013c\u017e", (string)rows.GetValue(0, FieldType.String));
                rows.Close();
            }
            finally
            {
                baltic.Close();
            }
        }

        [Fact]
        public void UseSslRunsTheSessionOverTls()
        {
            // .ci/run starts the server with a certificate; SSLServerCert "*" accepts it.
            MySqlClientConnection secure = Open(Password, "useSSL", "true", "SSLServerCert", "*");
            try
            {
                QueryContext statement = new QueryContext("SHOW SESSION STATUS LIKE 'Ssl_cipher'", 1, secure);
                MySqlResultSet rows = statement.ExecuteQuery();
                Assert.True(rows.Next());
                // SHOW STATUS returns Variable_name and Value columns. A non-empty Value for
                // Ssl_cipher at index 1 means the session negotiated TLS.
                Assert.False(string.IsNullOrEmpty((string)rows.GetValue(1, FieldType.String)));
                rows.Close();
            }
            finally
            {
                secure.Close();
            }
        }

        [Fact]
        public void AConnectionThroughASocks5FirewallRuns()
        {
            // The using block stops the relay's listener only after the finally block has closed
            // the tunnelled connection.
            using (Socks5Relay firewall = new Socks5Relay())
            {
                MySqlClientConnection tunnelled = Open(Password, "FirewallType", "SOCKS5", "FirewallServer", "127.0.0.1", "FirewallPort", firewall.Port.ToString());
                try
                {
                    // A count of one shows that the session went through the relay and not
                    // straight to the server.
                    Assert.Equal(1, firewall.Connections);
                    Assert.Equal(1, new QueryContext("INSERT INTO " + table + " (name, qty) VALUES ('via firewall', 1)", 1, tunnelled).ExecuteUpdate());
                }
                finally
                {
                    tunnelled.Close();
                }
            }
        }

        /// <summary>
        /// Opens through SSH with a chosen SSH password and host-key fingerprint. The MariaDB user
        /// and password stay the class defaults.
        /// </summary>
        private static MySqlClientConnection OpenThroughSsh(string sshPassword, string fingerprint)
        {
            // UseSSH: the proxy settings of the client connection are the SSH server, user, password and fingerprint.
            MySqlClientConnection c = new MySqlClientConnection(new SettingsHandle(), Host, Port, Database, User, Password, true, Host, SshPort, SshUser, sshPassword, fingerprint);
            c.ApplyConnectionSettings();
            return c;
        }

        [Fact]
        public void AConnectionThroughAnSshTunnelRuns()
        {
            MySqlClientConnection tunnelled = OpenThroughSsh(SshPassword, null);
            try
            {
                QueryContext insert = new QueryContext("INSERT INTO " + table + " (name, qty) VALUES (@name, 1)", 1, tunnelled);
                insert.BindParameter("name", FieldType.UNDEFINED, "via ssh");
                Assert.Equal(1, insert.ExecuteUpdate());
                MySqlResultSet rows = new QueryContext("SELECT name FROM " + table, 1, tunnelled).ExecuteQuery();
                Assert.True(rows.Next());
                Assert.Equal("via ssh", (string)rows.GetValue(0, FieldType.String));
                rows.Close();
            }
            finally
            {
                tunnelled.Close();
            }
        }

        [Fact]
        public void ValuesLargerThanTheSshWindowCrossTheTunnelBothWays()
        {
            // The channel window is 1 MB: the upload waits for window adjustments, the download sends them.
            MySqlClientConnection tunnelled = OpenThroughSsh(SshPassword, null);
            try
            {
                QueryContext upload = new QueryContext("SELECT LENGTH(@v)", 1, tunnelled);
                // The 3,000,000-byte value is about three times the window; LENGTH comes back read
                // as the text "3000000".
                upload.BindParameter("v", FieldType.UNDEFINED, new string('y', 3000000));
                MySqlResultSet length = upload.ExecuteQuery();
                Assert.True(length.Next());
                Assert.Equal("3000000", (string)length.GetValue(0, FieldType.String));
                length.Close();

                // The 5,000,000-character result likewise spans several windows on the way back.
                MySqlResultSet download = new QueryContext("SELECT REPEAT('x', 5000000)", 1, tunnelled).ExecuteQuery();
                Assert.True(download.Next());
                Assert.Equal(5000000, ((string)download.GetValue(0, FieldType.String)).Length);
                download.Close();
            }
            finally
            {
                tunnelled.Close();
            }
        }

        /// <summary>
        /// Runs a process without a shell and returns its standard output. The output is read to
        /// the end before WaitForExit, so a full pipe cannot block the child. A non-zero exit code
        /// fails the calling test.
        /// </summary>
        private static string Run(string file, string arguments)
        {
            var start = new System.Diagnostics.ProcessStartInfo(file, arguments) { UseShellExecute = false, RedirectStandardOutput = true };
            using (var process = System.Diagnostics.Process.Start(start))
            {
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                Assert.Equal(0, process.ExitCode);
                return output;
            }
        }

        /// <summary>An ECDSA key in OpenSSH's own format, made by ssh-keygen, whose public half the SSH test account accepts.</summary>
        private static string SshKeyFile()
        {
            // The key lives in the temp directory and is reused across runs; ssh-keygen runs only
            // when that file is missing.
            string key = Path.Combine(Path.GetTempPath(), "dp006_ssh_ecdsa");
            if (!File.Exists(key)) Run("ssh-keygen", "-q -t ecdsa -b 256 -N \"\" -C dp006-test -f " + key);
            // A getent passwd line has the fields name:password:uid:gid:gecos:home:shell, so index
            // 5 is the SSH user's home directory.
            string home = Run("getent", "passwd " + SshUser).Trim().Split(':')[5];
            string authorized = Path.Combine(home, ".ssh", "authorized_keys");
            string publicKey = File.ReadAllText(key + ".pub").Trim();
            // The public key is appended only when it is not already present, so repeated runs do
            // not pile up duplicate lines.
            if (!File.Exists(authorized) || !File.ReadAllText(authorized).Contains(publicKey))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(authorized));
                File.AppendAllText(authorized, publicKey + "\n");
                // The directory and file are handed to the SSH user with owner-only permissions
                // (700 and 600), the layout sshd expects for authorized_keys.
                Run("chown", "-R " + SshUser + " " + Path.GetDirectoryName(authorized));
                Run("chmod", "700 " + Path.GetDirectoryName(authorized));
                Run("chmod", "600 " + authorized);
            }
            return key;
        }

        [Fact]
        public void AnSshTunnelSignsInWithAKeyFile()
        {
            // SSHClientCert names the key file (no SSH password): the key-file reader reads it and the session signs the public-key sign-in with it.
            MySqlClientConnection tunnelled = new MySqlClientConnection(new SettingsHandle(), Host, Port, Database, User, Password, true, Host, SshPort, SshUser, null, null);
            // The SSH password argument is null, so the SSH session can only sign in with the key
            // named by SSHClientCert.
            tunnelled.SetOption("UseSSH", "true");
            tunnelled.SetOption("SSHClientCertType", "PEMKEY_FILE");
            tunnelled.SetOption("SSHClientCert", SshKeyFile());
            tunnelled.ApplyConnectionSettings();
            try
            {
                Assert.Equal(1, new QueryContext("INSERT INTO " + table + " (name, qty) VALUES ('via ssh key', 1)", 1, tunnelled).ExecuteUpdate());
            }
            finally
            {
                tunnelled.Close();
            }
        }

        [Fact]
        public void TheSshServerRefusesAWrongSshPassword()
        {
            // The message is lowercased so that "Authentication" and "authentication" both match.
            Exception error = Assert.ThrowsAny<Exception>(() => OpenThroughSsh(SshPassword + "-wrong", null));

            Assert.Contains("authentication", error.Message.ToLowerInvariant());
        }

        [Fact]
        public void AnSshHostKeyOtherThanTheGivenFingerprintIsRefused()
        {
            Exception error = Assert.ThrowsAny<Exception>(() => OpenThroughSsh(SshPassword, "00:11:22:33:44:55:66:77:88:99:aa:bb:cc:dd:ee:ff"));

            Assert.Contains("host key has been rejected", error.Message);
        }

        [Fact]
        public void AWrongPasswordIsRefusedWithTheServersMessage()
        {
            Exception error = Assert.ThrowsAny<Exception>(() => Open(Password + "-wrong"));

            // The server's access-denied text names the user, which shows that the server's
            // message reached the exception.
            Assert.Contains("Access denied for user '" + User + "'", error.Message);
        }
    }
}
