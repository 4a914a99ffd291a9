namespace SshTransport
{
	/// <summary>
	/// Holds the fields of a prepare-OK reply; only the statement id, parameter count and column
	/// count can be read back.
	/// </summary>
	internal class PrepareOkPacket : FieldHeaderBase
	{
		private short header;

		private int statementId;

		private short columnCount;

		private short parameterCount;

		private short warningCount;

		public PrepareOkPacket(short marker, int statement, short columns, short parameters, short warnings)
		{
			header = marker;
			statementId = statement;
			columnCount = columns;
			parameterCount = parameters;
			warningCount = warnings;
		}

		public int GetStatementId()
		{
			return statementId;
		}

		public short GetParameterCount()
		{
			return parameterCount;
		}

		public short GetColumnCount()
		{
			return columnCount;
		}
	}
}
