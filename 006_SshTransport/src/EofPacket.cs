namespace SshTransport
{
	/// <summary>
	/// Holds the fields of an EOF reply; only the sequence id, status flags and warning count can
	/// be read back.
	/// </summary>
	internal class EofPacket : FieldHeaderBase
	{
		private short header;

		private int sequenceId;

		private short warningCount;

		private short statusFlags;

		private short reserved;

		public EofPacket(short marker, int sequence, short warnings, short status, short extra)
		{
			header = marker;
			sequenceId = sequence;
			warningCount = warnings;
			statusFlags = status;
			reserved = extra;
		}

		public int GetSequenceId()
		{
			return sequenceId;
		}

		public short GetStatusFlags()
		{
			return statusFlags;
		}

		public short GetWarningCount()
		{
			return warningCount;
		}
	}
}
