/*
 * Holds a table from message keys to replacement texts and looks a key up for one language,
 * falling back to the key itself. The constructor fills the table once. Translate consults it only
 * when the language equals LocalizationSetup.H, and uses an entry only if it is non-empty; every
 * other language, and any key missing from the table, gets the key back unchanged. The keys are
 * full sentences that also serve as the default text. Two of them are the same sentences that
 * PacketReader and PacketWriter pass to LocalizedMessages.FormatMessage.
 */
using System;

namespace SshTransport
{
	internal class ErrorMessageTranslator : MessageCatalogBase
	{
		/// <summary>
		/// A single shared instance; because the constructor is protected, other code reaches the
		/// table through this field or through a subclass.
		/// </summary>
		public static ErrorMessageTranslator Instance = new ErrorMessageTranslator();

		/// <summary>
		/// Filled in the constructor and afterwards only read, by Translate.
		/// </summary>
		private MultiValueMap<string, string> messages = null;

		protected ErrorMessageTranslator()
		{
			// Many entries map a key to itself, so the lookup succeeds and returns the same text;
			// entries whose value differs change the wording or the language. Keys with numbered
			// placeholders are format templates. Each value keeps its key's placeholders except
			// the port message, whose value keeps only {0}.
			messages = new MultiValueMap<string, string>();
			messages.Put("Cannot read bytes from the stream.", "Cannot read bytes from the stream.");
			messages.Put("Cannot write bytes to the stream.", "Cannot write bytes to the stream.");
			messages.Put("The request operation timed out.", "The request operation is timeout.");
			messages.Put("This operation is not supported.", "The operation is not supported.");
			messages.Put("The {0} protocol is not supported in this version of {1}.", "The {0} protocol is not supported in this version of {1}.");
			messages.Put("The remoting server can't write to the log file at '{0}'. Error: {1}.", "The remoting server can't write to the log file at '{0}'. Error: {1}.");
			messages.Put("The connection string cannot be empty.", "The connection string cannot be empty.");
			messages.Put("The database [{0}] connection string is {1}.", "The database [{0}] connection string is {1}.");
			messages.Put("Connection test successful.", "Test connection successful.");
			messages.Put("{0} running on port {1}.", "{0} remoting server starts.");
			messages.Put("{0} remoting server is starting.", "{0} remoting server is starting.");
			messages.Put("Local port: {0}.", "Local port: {0}.");
			messages.Put("Error: {0}", "Error: {0}");
			messages.Put("The remoting daemon cannot be started.", "The remoting daemon could not be started.");
			messages.Put("Display this help and exit.", "Display this help and exit.");
			messages.Put("The database that clients will use to connect. If multiple databases are specified in the config file, connections are allowed to only the database specified on the command line.", "The database that clients will use to connect. If multiple databases are specified in the config file, connections are allowed to only the database specified on the command line.");
			messages.Put("The user allowed to connect. Use a configuration file to configure multiple users. If a user is specified on the command line, then only that user is given access.", "The user allowed to connect. Use a configuration file to configure multiple users. If a user is specified on the command line, then only that user is given access.");
			messages.Put("The password for the user specified with the user option. If both user and password are set on the command line, the users section in the config file is ignored.", "The password for the user specified with the user option. If both user and password are set on the command line, the users section in the config file is ignored.");
			messages.Put("The connection string used to connect to the data source being surfaced.  If no connection string is specified on the command line, the connection string is read from the config file.", "The connection string used to connect to the data source being surfaced.  If no connection string is specified on the command line, the connection string is read from the config file.");
			messages.Put("The port number to use to listen for TCP/IP connections. The default is 3306.", "The port number to use to listen for TCP/IP connections. The default is 3306.");
			messages.Put("The maximum number of allowed TCP/IP connections. The default value is 25 connections.", "The maximum number of allowed TCP/IP connections. The default value is 25 connections.");
			messages.Put("The session timeout time in seconds. The default is 20.", "The session timeout time in seconds. The default is 20.");
			messages.Put("The path of the configuration file for the daemon.", "The path of configuration file for the daemon.");
			messages.Put("The protocol used for remoting. The options are MYSQL or TDS. The default value is MYSQL.", "The protocol used for remoting. The options are: MYSQL or TDS. The default value is MYSQL.");
			messages.Put("The path of the logfile.", "The path of the logfile.");
			messages.Put("The verbosity of the log. The options are 1 (errors only) or 2 (informational). The default is 1.", "The verbosity of the log. The options are 1 (errors only), 2 (informational). The default is 1.");
			messages.Put("The database to test the connection with. If this property is not specified, the default database is used.", "The database to test the connection with. If this property is not specified, the default database is used.");
			messages.Put("Displays the NodeId of this machine.", "Displays the NodeId of this machine.");
			messages.Put("Displays the version of the driver.", "Displays the version of the driver.");
			messages.Put("Installs the license on this machine. This option will prompt you for the type of license and other details.", "Installs the license on this machine. This option will prompt you for the type of license and other details.");
			messages.Put("Install remoting service.", "Install remoting service.");
			messages.Put("Uninstall remoting service.", "Uninstall remoting service.");
			messages.Put("Incoming connection request from {0}:{1}.", "Incoming connection request from: {0}:{1}.");
			messages.Put("User {0} connected from {1}:{2}.", "User {0} connected from {1}:{2}.");
			messages.Put("The query failed: '{0}'.", "The query fails, the reason is '{0}'.");
			messages.Put("The {0} was successful: {1} affected results ({2} ms).", "The {0} was successful: {1} affected results ({2} ms).");
			messages.Put("The {0} failed: {1}. Error: {2}.", "The {0} failed: {1}. Error: {2}.");
			messages.Put("The DSN '{0}' does not exist.", "The DSN '{0}' does not exist.");
			messages.Put("The database '{0}' doesn't exist.", "The database '{0}' doesn't exist.");
			messages.Put("Invalid operation.", "Invalid operation.");
			messages.Put("Selected database '{0}'.", "Selected database '{0}'.");
			messages.Put("Access denied for user '{0}'@'{1}'. {2}", "ユーザー'{0}'@'{1}'.{2}に対して、アクセスが却下されました。");
			messages.Put("The user {0} does not have the permission for {1}", "The user {0} does not have the permission for {1}");
			messages.Put("The '{0}' value for parameter {1} in function '{2}' is invalid.", "The '{0}' value for parameter {1} in function '{2}' is invalid.");
		}

		/// <summary>
		/// language must not be null, since Equals is called on it. A key absent from the table
		/// returns key itself, and so does any language other than LocalizationSetup.H. A key
		/// mapped to an empty text also returns the key, because of the IsNullOrEmpty check.
		/// </summary>
		public string Translate(string language, string key)
		{
			string result = key;
			if (language.Equals(LocalizationSetup.H))
			{
				string text = messages.Get(key);
				if (!SecurityHelpers.IsNullOrEmpty(text))
				{
					result = text;
				}
			}
			return result;
		}

		/// <summary>
		/// Returns only the Message text of error, without its type or inner exceptions; a null
		/// error throws a NullReferenceException.
		/// </summary>
		public static string GetExceptionMessage(Exception error)
		{
			return error.Message;
		}
	}
}
