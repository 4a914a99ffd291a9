/*
 * Maps English message templates to display text and exposes one shared catalog through the static
 * Instance. The constructor loads every pair into a MultiValueMap keyed by the exact English
 * template. Translate swaps in the stored text only for the language that equals
 * LocalizationSetup.H and otherwise returns the input. FormatMessage and CreateException hand the
 * shared Instance, the key and the arguments to LocalizationSetup, and CharsetSettings uses
 * CreateException for its unsupported-charset error.
 */
using System;
using System.Runtime.Serialization;

namespace SshTransport
{
	internal class LocalizedMessages : MessageCatalogBase
	{
		/// <summary>
		/// Maps each English template to its display text; filled once in the constructor and
		/// afterwards only read by Translate.
		/// </summary>
		private MultiValueMap<string, string> messages = null;

		/// <summary>
		/// Protected, so outside code works with the shared Instance instead of building its own
		/// catalog; each construction reloads the full table.
		/// </summary>
		protected LocalizedMessages()
		{
			this.messages = new MultiValueMap<string, string>();
			// Keys must match the text callers pass character for character, placeholders such as
			// {0} included; a string that has already been formatted, with a real name in place of
			// {0}, will not equal its key.
			this.messages.Put("The remoting daemon can not be started.", "The remoting daemon can not be started.");
			this.messages.Put("The MySQL Remoting feature is only available with a server license of the {0}.", "The MySQL Remoting feature is only available with the a server license of the {0}.");
			this.messages.Put("The TDS Remoting feature is only available with an Enterprise server license of the {0}.", "The TDS Remoting feature is only available with an Enterprise server license of the {0}.");
			// This run of entries repeats the argument and protocol errors of ErrorMessages,
			// mostly with the value equal to its key, so translating them changes nothing.
			this.messages.Put("The variable name cannot be empty.", "The variable name cannot be empty.");
			this.messages.Put("Unknown command.", "Unknown command.");
			this.messages.Put("The connection is not open.", "The connection is not open.");
			this.messages.Put("The database name cannot be empty.", "The database name cannot be empty.");
			this.messages.Put("The connection string cannot be empty.", "The connection string cannot be empty.");
			this.messages.Put("The provider prefix cannot be empty.", "The provider prefix cannot be empty.");
			this.messages.Put("The connection cannot be null.", "The connection cannot be null.");
			this.messages.Put("The property bag cannot be null.", "The property bag cannot be null.");
			this.messages.Put("The SQL text cannot be null.", "The SQL text cannot be null.");
			this.messages.Put("The procedure name cannot be null.", "The procedure name cannot be null.");
			this.messages.Put("The function name cannot be null.", "The function name cannot be null.");
			this.messages.Put("The parameters cannot be null.", "The parameters cannot be null.");
			this.messages.Put("The schema database cannot be null.", "The schema database cannot be null.");
			this.messages.Put("No database selected.", "No database selected.");
			this.messages.Put("Database Changed.", "Database Changed.");
			this.messages.Put("No prepared SQL statement.", "No prepared SQL statement.");
			// The \r\n sequences are part of this key, so a lookup must include them exactly.
			this.messages.Put("Parameters to a stored procedure must be explicitly named. Pass the variable name and value as a parameter to the stored procedure. \r\nFor example, \r\nset @param1=123 \r\ncall myproc(@param1)", "Parameters to a stored procedure must be explicitly named. Pass the variable name and value as a parameter to the stored procedure. \r\nFor example, \r\nset @param1,123 \r\ncall myproc(@param1)");
			this.messages.Put("The type of the parameters specified is not valid.", "The type of the parameters specified is not valid.");
			this.messages.Put("The number of parameters specified is not valid.", "The number of parameters specified is not valid.");
			this.messages.Put("The parameter '{0}' could not be found.", "The parameter '{0}' could not be found.");
			this.messages.Put("Handshake is necessary for communication.", "Handshake is necessary for communication.");
			this.messages.Put("The column index is not supported from nonquery result.", "The column index is not supported from nonquery result.");
			this.messages.Put("The statement is not prepared.", "The statement is not prepared.");
			this.messages.Put("No current row.", "No current row.");
			this.messages.Put("Invalid row packet.", "Invalid row packet.");
			this.messages.Put("Invalid column count.", "Invalid column count.");
			this.messages.Put("Invalid packet header.", "Invalid packet header.");
			this.messages.Put("Invalid packet size.", "Invalid packet size.");
			this.messages.Put("Invalid handshake authentication packet, {0}.", "Invalid handshake authentication packet, {0}.");
			this.messages.Put("The protocol version must greater than 4.1.", "The protocol version must greater than 4.1.");
			this.messages.Put("The driver supports only version 10 of the protocol.", "The driver supports only version 10 of the protocol.");
			this.messages.Put("Invalid authentication switch request packet", "Invalid authentication switch request packet");
			this.messages.Put("Too many authentication plugin negotiations.", "Too many authentication plugin negotiations.");
			// Key and value differ here: looking up "EOF packet expected." returns "Expect an EOF
			// packet."
			this.messages.Put("EOF packet expected.", "Expect an EOF packet.");
			this.messages.Put("Invalid response packet from server.", "Invalid response packet from server.");
			this.messages.Put("No expected response packet from server.", "No expected response packet from server.");
			this.messages.Put("Error creating handshake initialization packet.", "Error creating handshake initialization packet.");
			this.messages.Put("Error creating EOF packet.", "Error creating EOF packet.");
			this.messages.Put("Error creating field packet.", "Error creating field packet.");
			this.messages.Put("Error creating data packet.", "Error creating data packet.");
			this.messages.Put("Error creating result set header packet.", "Error creating result set header packet.");
			this.messages.Put("Cannot list fields for table", "Cannot list fields for table");
			this.messages.Put("The operation timed out.", "The operation timed out.");
			this.messages.Put("Empty statement.", "Empty statement.");
			this.messages.Put("Syntax error.", "Syntax error.");
			this.messages.Put("The primary key must be the only criteria of SQL statement.", "The primary key must be the only criteria of SQL statement.");
			this.messages.Put("LIKE or WHERE clause is missing.", "LIKE or WHERE clause is missing.");
			this.messages.Put("FROM clause is missing.", "FROM clause is missing.");
			this.messages.Put("The input parameter counts do not match.", "The input parameter counts do not match.");
			this.messages.Put("No 'PROCEDURE' or 'FUNCTION' defines.", "No 'PROCEDURE' or 'FUNCTION' defines.");
			this.messages.Put("The data packet cannot be null.", "The data packet cannot be null.");
			// Stream and parser failures; like the rest of this middle block, their values repeat
			// the keys.
			this.messages.Put("Cannot read bytes from the stream.", "Cannot read bytes from the stream.");
			this.messages.Put("Cannot write bytes to the stream.", "Cannot write bytes to the stream.");
			this.messages.Put("No parser or statement.", "No parser or statement.");
			this.messages.Put("The stream mode is expected.", "The stream mode is expected.");
			// Texts for auth-switch packet creation, missing permissions and statement-close
			// failures; the last two use numbered placeholders for the user, operation, statement
			// id and error.
			this.messages.Put("Error creating auth switch request packet.", "Error creating auth switch request packet.");
			this.messages.Put("The user {0} does not have the permission for {1}", "The user {0} does not have the permission for {1}");
			this.messages.Put("Failure closing statement. Statement id: {0}, error: {1}", "Failure closing statement. Statement id: {0}, error: {1}");
			// From here to the log rotation entry the texts describe command-line options, with
			// defaults written into the text itself, such as port 3306, 25 connections and a
			// 20-second session timeout.
			this.messages.Put("Display this help and exit.", "Display this help and exit.");
			this.messages.Put("The database that clients will use to connect. If multiple databases are specified in the config file, connections are allowed to only the database specified on the command line.", "The database that clients will use to connect. If multiple databases are specified in the config file, connections are allowed to only the database specified on the command line.");
			this.messages.Put("The user allowed to connect. Use a configuration file to configure multiple users. If a user is specified on the command line, then only that user is given access.", "The user allowed to connect. Use a configuration file to configure multiple users. If a user is specified on the command line, then only that user is given access.");
			this.messages.Put("The password for the user specified with the user option. If both user and password are set on the command line, the users section in the config file is ignored.", "The password for the user specified with the user option. If both user and password are set on the command line, the users section in the config file is ignored.");
			this.messages.Put("The connection string used to connect to the data source being surfaced.  If no connection string is specified on the command line, the connection string is read from the config file.", "The connection string used to connect to the data source being surfaced.  If no connection string is specified on the command line, the connection string is read from the config file.");
			this.messages.Put("The port number to use to listen for TCP/IP connections. The default is 3306.", "The port number to use to listen for TCP/IP connections. The default is 3306.");
			this.messages.Put("The maximum number of allowed TCP/IP connections. The default value is 25 connections.", "The maximum number of allowed TCP/IP connections. The default value is 25 connections.");
			this.messages.Put("The session timeout time in seconds. The default is 20.", "The session timeout time in seconds. The default is 20.");
			this.messages.Put("The path of configuration file for the daemon.", "The path of configuration file for the daemon.");
			this.messages.Put("The protocol used for remoting. The options are: MYSQL or TDS. The default value is MYSQL.", "The protocol used for remoting. The options are: MYSQL or TDS. The default value is MYSQL.");
			this.messages.Put("The path of the logfile.", "The path of the logfile.");
			this.messages.Put("The verbosity of the log. The options are 1 (errors only), 2 (informational). The default is 1.", "The verbosity of the log. The options are 1 (errors only), 2 (informational). The default is 1.");
			// Option help for the test database, node id, version display and license
			// installation.
			this.messages.Put("The database to test the connection with. If this property is not specified, the default database is used.", "The database to test the connection with. If this property is not specified, the default database is used.");
			this.messages.Put("Displays the NodeId of this machine.", "Displays the NodeId of this machine.");
			this.messages.Put("Displays the version of the driver.", "Displays the version of the driver.");
			this.messages.Put("Installs the license on this machine. This option will prompt you for the type of license and other details.", "Installs the license on this machine. This option will prompt you for the type of license and other details.");
			// Service install and uninstall help texts.
			this.messages.Put("Install remoting service.", "Install remoting service.");
			this.messages.Put("Uninstall remoting service.", "Uninstall remoting service.");
			this.messages.Put("Whether the log is recorded daily (0), weekly (1), or monthly (2). The default is daily", "Whether the log is recorded daily (0), weekly (1), or monthly (2). The default is daily");
			// Startup, connection, query and log-file texts follow, each with numbered
			// placeholders for the values that vary.
			this.messages.Put("{0} remoting server starts.", "remoting server starts.");
			this.messages.Put("Local port: {0}.", "Local port: {0}.");
			this.messages.Put("Test connection successful.", "Test connection successful.");
			this.messages.Put("The connection string must be specified.", "The connection string must be specified.");
			this.messages.Put("The connection string is {0}.", "The connection string is {0}.");
			this.messages.Put("Incoming connection request from: {0}:{1}.", "Incoming connection request from: {0}:{1}.");
			this.messages.Put("The {0} was successful: {1} results ({2} ms).", "The {0} was successful: {1} results ({2} ms).");
			this.messages.Put("The query failed: '{0}'.", "The query failed: '{0}'.");
			this.messages.Put("User {0} connected from {1}:{2}.", "User {0} connected from {1}:{2}.");
			this.messages.Put("The DSN '{0}' does not exist.", "The DSN '{0}' does not exist.");
			this.messages.Put("{0} remoting server is starting.", "{0} remoting server is starting.");
			this.messages.Put("The remoting server can't write to the log file at '{0}'. Error: {1}.", "The remoting server can't write to the log file at '{0}'. Error: {1}.");
			// Data format and missing-table texts for failures at run time.
			this.messages.Put("The data format of the value '{0}' is invalid for type '{1}'.", "The data format of the value '{0}' is invalid for type '{1}'.");
			this.messages.Put("The table '{0}' doesn't exists.", "The table '{0}' doesn't exists.");
			// From this entry on, many values are Japanese text rather than a copy of the key, and
			// a placeholder may move within the sentence, as {1} comes before {0} in the
			// column-in-table entry.
			this.messages.Put("The database '{0}' already exists.", "データベース'{0}'は既に存在しています。");
			this.messages.Put("A privilege for the database '{0}' already exists.", "データベース'{0}'用の特権が既に存在しています。");
			this.messages.Put("Unknown database '{0}'.", "不明なデータベース'{0}'。");
			this.messages.Put("Unknown store procedure '{0}'.", "不明なストアドプロシージャ '{0}'。");
			this.messages.Put("The packet '{0}' is not supported.", "パケット'{0}'はサポートされていません。");
			// Some entries in this block, like this one, keep an English value identical to the
			// key.
			this.messages.Put("The authentication plugin '{0}' is not supported.", "The authentication plugin '{0}' is not supported.");
			this.messages.Put("The command '{0}' is not supported.", "コマンド'{0}'はサポートされていません。");
			this.messages.Put("The function '{0}' is not supported.", "関数'{0}'はサポートされていません。");
			this.messages.Put("The SQL statement '{0}' is not supported.", "SQLステートメント'{0}'はサポートされていません。");
			this.messages.Put("The option '{0}' is not supported.", "The option '{0}' is not supported.");
			this.messages.Put("Unrecognized keyword: '{0}'.", "未知のキーワード：'{0}'");
			this.messages.Put("The variable '{0}' cannot be set.", "変数'{0}'が見つかりませんでした。");
			this.messages.Put("The table '{0}' cannot be found.", "テーブル'{0}'が見つかりませんでした。");
			this.messages.Put("The column '{0}' cannot be found in table '{1}'.", "テーブル'{1}'に列'{0}'が見つかりませんでした。");
			this.messages.Put("The column '{0}' cannot be found in result.", "結果に列'{0}'が見つかりませんでした。");
			this.messages.Put("There is an error in the SQL syntax; check the manual that corresponds to your '{0}' for the right syntax for SQL '{1}'", "SQL構文のエラーです。SQL '{1}'の正しい構文について、'{0}'の製品マニュアルをご参照ください。");
			this.messages.Put("The index '{0}' is out of range.", "インデックス'{0}'は範囲外です。");
			this.messages.Put("The operation '{0}' is denied by server.", "操作'{0}'はサーバーから却下されました。");
			// The three placeholders of the English key appear together in one run in the stored
			// value, as '{0}'@'{1}'.{2}.
			this.messages.Put("Access denied for user '{0}'@'{1}'. {2}", "ユーザー'{0}'@'{1}'.{2}に対して、アクセスが却下されました。");
			this.messages.Put("Failure executing the SQL statement '{0}', {1}.", "SQLステートメント '{0}' の実行に失敗しました、{1}。");
			// The closing entries for credentials, unsupported charsets, timeouts, packet size and
			// closed connections keep English values; the charset entry is the template
			// CharsetSettings passes to CreateException.
			this.messages.Put("Invalid username or password.", "Invalid username or password.");
			this.messages.Put("The Charset {0} is not supported", "The Charset {0} is not supported");
			this.messages.Put("Session for user '{0}' has timed out.", "Session for user '{0}' has timed out.");
			this.messages.Put("Idle Tcp connection for '{0}' has timed out.", "Idle Tcp connection for '{0}' has timed out.");
			this.messages.Put("Packet larger than {0} bytes are not supported.", "Packet larger than {0} bytes are not supported.");
			this.messages.Put("The connection has been closed.", "The connection has been closed.");
		}

		/// <summary>
		/// Returns message untouched unless language equals LocalizationSetup.H; a null language
		/// throws NullReferenceException at the Equals call.
		/// </summary>
		public string Translate(string language, string message)
		{
			string text = message;
			string text2;
			if (language.Equals(LocalizationSetup.H))
			{
				// A key with no usable stored text, as judged by SecurityHelpers.IsNullOrEmpty,
				// falls back to the original message, so unknown strings pass through unchanged.
				text2 = this.messages.Get(message);
				if (!SecurityHelpers.IsNullOrEmpty(text2))
				{
					text = text2;
				}
			}
			string result = text;
			return result;
		}

		/// <summary>
		/// Passes the shared Instance along with key and arguments; the result is whatever
		/// LocalizationSetup.V returns.
		/// </summary>
		public static string FormatMessage(string key, params object[] args)
		{
			string result = LocalizationSetup.V(LocalizedMessages.Instance, key, args);
			return result;
		}

		/// <summary>
		/// Builds the exception but does not throw it: callers such as CharsetSettings put throw in
		/// front of the call themselves.
		/// </summary>
		public static SerializationException CreateException(string key, string message, params object[] args)
		{
			SerializationException result = LocalizationSetup.W(LocalizedMessages.Instance, key, message, args);
			return result;
		}

		/// <summary>
		/// Static initializers run before Instance is first read, so FormatMessage and
		/// CreateException always see the filled table; it is the only catalog the static methods
		/// use.
		/// </summary>
		public static LocalizedMessages Instance = new LocalizedMessages();
	}
}
