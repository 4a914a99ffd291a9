using System;
using System.Text;

namespace SshTransport
{
	/// <summary>
	/// Reads and writes the MySQL client/server packets that the protocol classes don't hold:
	/// OK, error, column-definition, row and prepare-OK packets, and the prepared-statement
	/// commands. Packets handed in here start with their 4-byte header (3-byte length, sequence).
	/// </summary>
	internal partial class PacketParser
	{
		/// <summary>Largest packet the client accepts (max_allowed_packet can only lower it).</summary>
		public static long MaxPacketSize = 1073741824L;
		/// <summary>Largest packet the receiver queues, header included.</summary>
		public static long MaxQueuedPacketSize = MaxPacketSize + 4L;

		public static string NativePasswordPlugin = "mysql_native_password";
		public static string OldPasswordPlugin = "mysql_old_password";
		public static string Sha256PasswordPlugin = "caching_sha2_password";
		public static string NativePasswordPluginName = "mysql_native_password";
		public static string OldPasswordPluginName = "mysql_old_password";
		public static string CachingSha2PluginName = "caching_sha2_password";

		public static int GetSequenceNumber(byte[] packet) { return 255 & packet[3]; }
		public static int GetPacketType(byte[] packet) { return 255 & packet[4]; }

		/// <summary>Length of a whole packet.</summary>
		public static int GetPacketLength(byte[] packet) { return packet.Length; }

		/// <summary>First byte of the payload (the field count of a prepare or query reply).</summary>
		public static int GetFieldCount(byte[] packet) { return ProtocolHelper.ReadPacketMarker(packet, packet.Length); }

		private static long ReadLengthEncoded(BinaryReaderBase reader)
		{
			int first = reader.ReadByte();
			switch (first)
			{
				case 251: return -1;
				case 252: return reader.ReadUInt16();
				case 253: return reader.ReadUInt24();
				case 254: return reader.ReadInt64();
				default: return first;
			}
		}

		private static string ReadLengthEncodedString(BinaryReaderBase reader, Encoding encoding)
		{
			long length = ReadLengthEncoded(reader);
			if (length < 0) return null;
			return BinaryReaderBase.DecodeString(reader.ReadBytes((int)length), 0, (int)length, encoding);
		}

		/// <summary>Reads a zero-terminated string; skip bytes are passed over first.</summary>
		public static string ReadString(BinaryReaderBase reader, Encoding encoding, int skip)
		{
			System.IO.MemoryStream bytes = new System.IO.MemoryStream();
			while (reader.HasRemaining())
			{
				int b = reader.ReadByte();
				if (b == 0) break;
				bytes.WriteByte((byte)b);
			}
			byte[] data = bytes.ToArray();
			return encoding.GetString(data, 0, data.Length);
		}

		/// <summary>
		/// Error packet: FF, code, '#' and SQLSTATE, message.
		/// </summary>
		public static ErrorPacket ReadErrorPacket(BinaryReaderBase reader, int capabilities, Encoding encoding)
		{
			reader.Skip(4);
			int marker = reader.ReadByte();
			if (marker != 255)
			{
				throw new PacketException(1, LocalizedMessages.FormatMessage("Invalid packet header.", new object[0]));
			}
			short code = (short)reader.ReadUInt16();
			string state = null;
			if (reader.HasRemaining())
			{
				reader.Mark();
				if (reader.ReadByte() == '#')
				{
					state = BinaryReaderBase.DecodeString(reader.ReadBytes(5), 0, 5, Encoding.ASCII);
				}
				else
				{
					reader.Reset();
				}
			}
			int rest = reader.GetRemainingLength();
			string message = BinaryReaderBase.DecodeString(reader.ReadBytes(rest), 0, rest, encoding ?? Encoding.UTF8);
			ErrorPacket error = new ErrorPacket();
			error.Initialize(code, null, state, message);
			return error;
		}

		/// <summary>OK packet: 00, affected rows, last insert id, status flags, warnings, info.</summary>
		public static OkPacket ReadOkPacket(BinaryReaderBase reader, int capabilities, Encoding encoding)
		{
			reader.Skip(4);
			reader.ReadByte();
			long affected = ReadLengthEncoded(reader);
			long insertId = ReadLengthEncoded(reader);
			short status = 0, warnings = 0;
			string info = null;
			if (reader.GetRemainingLength() >= 4)
			{
				status = (short)reader.ReadUInt16();
				warnings = (short)reader.ReadUInt16();
			}
			int rest = reader.GetRemainingLength();
			if (rest > 0)
			{
				info = BinaryReaderBase.DecodeString(reader.ReadBytes(rest), 0, rest, encoding ?? Encoding.UTF8);
			}
			OkPacket ok = new OkPacket();
			ok.Initialize((int)affected, (int)insertId, status, warnings, info);
			return ok;
		}

		/// <summary>
		/// Prepare-OK packet: 00, statement id, column count, parameter count, filler, warnings.
		/// </summary>
		public static PrepareOkPacket ReadPrepareOkPacket(BinaryReaderBase reader)
		{
			reader.Skip(4);
			short marker = (short)reader.ReadByte();
			int statementId = reader.ReadUInt32();
			short columns = (short)reader.ReadUInt16();
			short parameters = (short)reader.ReadUInt16();
			short warnings = 0;
			if (reader.GetRemainingLength() >= 3)
			{
				reader.ReadByte();
				warnings = (short)reader.ReadUInt16();
			}
			return new PrepareOkPacket(marker, statementId, columns, parameters, warnings);
		}

		/// <summary>
		/// Column-definition packet: catalog, schema, table, org_table, name, org_name, then the
		/// fixed part (character set, length, type, flags, decimals). The fields go to ColumnMetadata
		/// so that each one holds what its name says.
		/// </summary>
		public static ColumnMetadata ReadColumnDefinition(BinaryReaderBase reader, Encoding encoding, bool withDefault)
		{
			reader.Skip(4);
			string catalog = ReadLengthEncodedString(reader, encoding);
			string schema = ReadLengthEncodedString(reader, encoding);
			string table = ReadLengthEncodedString(reader, encoding);
			string orgTable = ReadLengthEncodedString(reader, encoding);
			string name = ReadLengthEncodedString(reader, encoding);
			string orgName = ReadLengthEncodedString(reader, encoding);
			ReadLengthEncoded(reader);
			short charset = (short)reader.ReadUInt16();
			int length = reader.ReadUInt32();
			int type = reader.ReadByte();
			short flags = (short)reader.ReadUInt16();
			byte decimals = (byte)reader.ReadByte();
			string defaultValue = null;
			if (withDefault && reader.GetRemainingLength() > 2)
			{
				reader.Skip(2);
				defaultValue = ReadLengthEncodedString(reader, encoding);
			}
			return new ColumnMetadata(0, 0, name, table, name, orgTable, schema, catalog, charset, length, type, flags, decimals, defaultValue);
		}

		/// <summary>
		/// Text-protocol row: one length-encoded value per column (FB is NULL). Records each value's
		/// offset and size in the row buffer; a NULL gets size -1.
		/// </summary>
		public static void ReadRowOffsets(ParameterSet row, byte[] packet, int columnCount)
		{
			int offset = 4;
			for (int i = 0; i < columnCount; i++)
			{
				FieldDescriptor field = row.Parameters[i];
				int first = 255 & packet[offset++];
				long size;
				switch (first)
				{
					case 251: size = -1; break;
					case 252: size = (255 & packet[offset]) | ((255 & packet[offset + 1]) << 8); offset += 2; break;
					case 253: size = (255 & packet[offset]) | ((255 & packet[offset + 1]) << 8) | ((255 & packet[offset + 2]) << 16); offset += 3; break;
					case 254: size = BinaryReaderBase.BytesToInt64(packet, offset); offset += 8; break;
					default: size = first; break;
				}
				field.Offset = offset;
				field.Size = (int)size;
				if (size > 0)
				{
					offset += (int)size;
				}
			}
		}

		/// <summary>Payload of COM_STMT_PREPARE (0x16) with the statement text.</summary>
		public static void WritePrepare(BinaryWriterBase writer, string sql, Encoding encoding)
		{
			writer.WriteByte(0x16);
			writer.WriteBytes(encoding.GetBytes(sql));
		}

		/// <summary>Payload of COM_STMT_CLOSE (0x19) for a statement id.</summary>
		public static void WriteCloseStatement(BinaryWriterBase writer, int statementId)
		{
			writer.WriteByte(0x19);
			writer.WriteUInt32(statementId);
		}

		/// <summary>Frames a payload as one packet with the given sequence number.</summary>
		public static byte[] FramePacket(byte[] payload, int sequence)
		{
			byte[] packet = new byte[payload.Length + 4];
			packet[0] = (byte)(255 & payload.Length);
			packet[1] = (byte)(255 & (payload.Length >> 8));
			packet[2] = (byte)(255 & (payload.Length >> 16));
			packet[3] = (byte)sequence;
			Array.Copy(payload, 0, packet, 4, payload.Length);
			return packet;
		}

		/// <summary>
		/// ColumnInfo data type of a MySQL column type; an unsigned integer gets the next wider
		/// type so that its values fit.
		/// </summary>
		public static int GetDataType(int type, int length, bool unsigned, bool binary)
		{
			switch (type)
			{
				case 0: case 246: return 7;
				case 1: return length == 1 ? 3 : (unsigned ? 10 : 2);
				case 2: return unsigned ? 11 : 10;
				case 3: return unsigned ? 12 : 11;
				case 9: return 11;
				case 8: return unsigned ? 7 : 12;
				case 4: return 15;
				case 5: return 8;
				case 7: case 12: return 6;
				case 10: case 13: case 14: return 5;
				case 11: return 17;
				case 16: return length == 1 ? 3 : 12;
				case 249: case 250: case 251: case 252: case 253: case 254: return binary ? 1 : 16;
				case 255: return 1;
				default: return 16;
			}
		}

		/// <summary>
		/// ColumnInfo data type of a MySQL type code as ProtocolHelper.GetColumnTypeCode gives it
		/// (unsigned types shifted by 500).
		/// </summary>
		public static int GetDataTypeOfTypeCode(int type)
		{
			bool unsigned = type >= 500 && type < 600;
			return GetDataType(unsigned ? type - 500 : type, 0, unsigned, false);
		}

		/// <summary>
		/// MySQL type code of an INFORMATION_SCHEMA data type name, as GetColumnTypeCode maps it;
		/// binary[0] is set for the binary and blob types.
		/// </summary>
		public static int GetTypeCode(string typeName, bool[] binary)
		{
			string name = (typeName ?? "").ToUpperInvariant();
			binary[0] = name.Contains("BLOB") || name.Contains("BINARY");
			return ProtocolHelper.GetColumnTypeCode(name, false);
		}

		/// <summary>.NET type name of a MySQL column type.</summary>
		public static string GetSystemTypeName(int type, int length, bool unsigned, bool binary)
		{
			switch (GetDataType(type, length, unsigned, binary))
			{
				case 1: return "System.Byte[]";
				case 2: return "System.SByte";
				case 3: return "System.Boolean";
				case 5: case 6: return "System.DateTime";
				case 7: return "System.Decimal";
				case 8: return "System.Double";
				case 10: return "System.Int16";
				case 11: return "System.Int32";
				case 12: return "System.Int64";
				case 15: return "System.Single";
				case 17: return "System.TimeSpan";
				default: return "System.String";
			}
		}
	}
}
