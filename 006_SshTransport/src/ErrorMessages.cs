/*
 * Collects fixed English error texts as static strings, plus one helper that builds a message
 * around a numeric data type. Many of the texts also appear as keys in LocalizedMessages, whose
 * Translate looks messages up by their exact English wording.
 */
namespace SshTransport
{
	internal sealed class ErrorMessages
	{
		/// <summary>
		/// Concatenates the number into the sentence, so type 7 gives "The data type '7' is not
		/// supported."
		/// </summary>
		public static string DataTypeNotSupported(int type)
		{
			string result = "The data type '" + type + "' is not supported.";
			return result;
		}

		public ErrorMessages()
		{
		}

		/// <summary>
		/// The fields are plain static, not const or readonly, so an assignment anywhere in the
		/// program changes the text every later reader sees.
		/// </summary>
		public static string VariableNameEmpty = "The variable name cannot be empty.";

		public static string UnknownCommand = "Unknown command.";

		public static string ConnectionNotOpen = "The connection is not open.";

		public static string DatabaseNameEmpty = "The database name cannot be empty.";

		public static string ConnectionStringEmpty = "The connection string cannot be empty.";

		public static string ProviderPrefixEmpty = "The provider prefix cannot be empty.";

		public static string ConnectionNull = "The connection cannot be null.";

		public static string PropertyBagNull = "The property bag cannot be null.";

		public static string SqlTextNull = "The SQL text cannot be null.";

		public static string ProcedureNameNull = "The procedure name cannot be null.";

		public static string FunctionNameNull = "The function name cannot be null.";

		public static string ParametersNull = "The parameters cannot be null.";

		public static string SchemaDatabaseNull = "The schema database cannot be null.";

		/// <summary>
		/// Texts for session state: no current database, a database switch, and a missing prepared
		/// statement.
		/// </summary>
		public static string NoDatabaseSelected = "No database selected.";

		public static string DatabaseChanged = "Database Changed.";

		public static string NoPreparedStatement = "No prepared SQL statement.";

		/// <summary>
		/// The \r\n pairs split this text into lines, so the example SET and CALL statements print
		/// on their own lines.
		/// </summary>
		public static string StoredProcedureParametersNamed = "Parameters to a stored procedure must be explicitly named. Pass the variable name and value as a parameter to the stored procedure. \r\nFor example, \r\nset @param1=123 \r\ncall myproc(@param1)";

		public static string InvalidParameterTypes = "The type of the parameters specified is not valid.";

		public static string InvalidParameterCount = "The number of parameters specified is not valid.";

		/// <summary>
		/// From here to InvalidAuthSwitchPacket the texts concern the connection handshake and
		/// packet framing.
		/// </summary>
		public static string HandshakeRequired = "Handshake is necessary for communication.";

		public static string NonQueryColumnIndex = "The column index is not supported from nonquery result.";

		public static string StatementNotPrepared = "The statement is not prepared.";

		public static string NoCurrentRow = "No current row.";

		public static string InvalidRowPacket = "Invalid row packet.";

		public static string InvalidColumnCount = "Invalid column count.";

		public static string InvalidPacketHeader = "Invalid packet header.";

		public static string InvalidPacketSize = "Invalid packet size.";

		public static string InvalidHandshakeAuthPacket = "Invalid handshake authentication packet.";

		/// <summary>
		/// ProtocolVersionTooLow and UnsupportedProtocolVersion describe two separate checks: a
		/// minimum of 4.1 and an exact protocol version of 10.
		/// </summary>
		public static string ProtocolVersionTooLow = "The protocol version must greater than 4.1.";

		public static string UnsupportedProtocolVersion = "The driver supports only version 10 of the protocol.";

		public static string InvalidAuthSwitchPacket = "Invalid authentication switch request packet";

		/// <summary>
		/// Texts for unexpected server replies and for failures while building outgoing packets of
		/// each kind.
		/// </summary>
		public static string EofPacketExpected = "Expect an EOF packet.";

		public static string InvalidResponsePacket = "Invalid response packet from server.";

		public static string NoExpectedResponsePacket = "No expected response packet from server.";

		public static string HandshakePacketCreateError = "Error creating handshake initialization packet.";

		public static string EofPacketCreateError = "Error creating EOF packet.";

		public static string FieldPacketCreateError = "Error creating field packet.";

		public static string DataPacketCreateError = "Error creating data packet.";

		public static string ResultSetHeaderCreateError = "Error creating result set header packet.";

		public static string CannotListFields = "Cannot list fields for table";

		/// <summary>
		/// Texts for timeouts and for statements rejected while parsing SQL: empty input, syntax,
		/// WHERE or LIKE, FROM and parameter count problems.
		/// </summary>
		public static string OperationTimedOut = "The operation timed out.";

		public static string EmptyStatement = "Empty statement.";

		public static string SyntaxErrorMessage = "Syntax error.";

		public static string PrimaryKeyCriteriaOnly = "The primary key must be the only criteria of SQL statement.";

		public static string LikeOrWhereMissing = "LIKE or WHERE clause is missing.";

		public static string FromClauseMissing = "FROM clause is missing.";

		public static string InputParameterCountMismatch = "The input parameter counts do not match.";

		public static string NoProcedureOrFunction = "No 'PROCEDURE' or 'FUNCTION' defines.";

		/// <summary>
		/// Texts for null data packets and for stream read, write and mode failures.
		/// </summary>
		public static string DataPacketNull = "The data packet cannot be null.";

		public static string StreamReadError = "Cannot read bytes from the stream.";

		public static string StreamWriteError = "Cannot write bytes to the stream.";

		public static string NoParserOrStatement = "No parser or statement.";

		public static string StreamModeExpected = "The stream mode is expected.";
	}
}
