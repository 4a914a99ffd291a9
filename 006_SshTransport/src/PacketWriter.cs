/*
 * Collects a packet payload in a ByteBuffer2 and frames it. Integers are written little-endian,
 * lengths in a variable-width form, and strings in the charset's encoding, or iso-8859-1 when none
 * is given. BuildPacket then prefixes the payload with its length and a sequence byte. Write
 * failures are rethrown as IOException.
 */
using System;
using System.IO;

namespace SshTransport
{
	internal class PacketWriter
	{
		private ByteBuffer2 buffer;

		public PacketWriter()
		{
			buffer = new ByteBuffer2();
		}

		/// <summary>
		/// Values below 251 take one byte. Values below 65535 take a 252 marker plus two bytes,
		/// values below 16777215 a 253 marker plus three, and anything larger a 254 marker plus
		/// eight. So 300 is written as FC 2C 01, 70000 as FD 70 11 01, and 65535 itself takes the
		/// three-byte form. Negative values throw.
		/// </summary>
		public void WriteLengthEncodedInteger(long value)
		{
			if (value < 0L)
			{
				ThrowWriteFailure();
			}
			if (value < 251L)
			{
				WriteByte((int)value);
				return;
			}
			if (value < 65535L)
			{
				WriteByte(252);
				WriteUInt16((int)value);
				return;
			}
			if (value < 16777215L)
			{
				WriteByte(253);
				WriteUInt24((int)value);
				return;
			}
			WriteByte(254);
			WriteUInt64(value);
		}

		public void WriteNullTerminatedString(string text, CharsetSettings charset)
		{
			WriteString(text + "\0", charset);
		}

		/// <summary>
		/// A null text yields null bytes and ends in an IOException. The IOException from
		/// ThrowWriteFailure is caught below and rethrown with the same message.
		/// </summary>
		public void WriteString(string text, CharsetSettings charset)
		{
			try
			{
				string encodingName = (charset == null) ? "iso-8859-1" : charset.GetDotNetEncodingName();
				byte[] bytes = EncodingUtil.GetEncodedBytes(text, encodingName);
				if (bytes == null)
				{
					ThrowWriteFailure();
				}
				WriteBytes(bytes);
			}
			catch (Exception ex)
			{
				ThrowWriteError(ex);
			}
		}

		public void WriteByte(int value)
		{
			byte[] bytes = new byte[1];
			bytes[0] = (byte)(255 & value);
			WriteBytes(bytes);
		}

		public void WriteUInt16(int value)
		{
			byte[] bytes = new byte[2];
			bytes[0] = (byte)(255 & value);
			bytes[1] = (byte)(255 & (value >> 8));
			WriteBytes(bytes);
		}

		public void WriteUInt24(int value)
		{
			byte[] bytes = new byte[3];
			bytes[0] = (byte)(255 & value);
			bytes[1] = (byte)(255 & (value >> 8));
			bytes[2] = (byte)(255 & (value >> 16));
			WriteBytes(bytes);
		}

		public void WriteUInt32(int value)
		{
			byte[] bytes = new byte[4];
			bytes[0] = (byte)(255 & value);
			bytes[1] = (byte)(255 & (value >> 8));
			bytes[2] = (byte)(255 & (value >> 16));
			bytes[3] = (byte)(255 & (value >> 24));
			WriteBytes(bytes);
		}

		public void WriteUInt64(long value)
		{
			byte[] bytes = new byte[8];
			bytes[0] = (byte)(255 & value);
			bytes[1] = (byte)(255 & (value >> 8));
			bytes[2] = (byte)(255 & (value >> 16));
			bytes[3] = (byte)(255 & (value >> 24));
			bytes[4] = (byte)(255 & (value >> 32));
			bytes[5] = (byte)(255 & (value >> 40));
			bytes[6] = (byte)(255 & (value >> 48));
			bytes[7] = (byte)(255 & (value >> 56));
			WriteBytes(bytes);
		}

		public virtual void WriteBytes(byte[] bytes)
		{
			try
			{
				buffer.pg(bytes);
			}
			catch (IOException ex)
			{
				ThrowWriteError(ex);
			}
		}

		/// <summary>
		/// The header is three little-endian length bytes followed by sequenceId, so a 5-byte
		/// payload with sequence 1 starts 05 00 00 01. Only the low 24 bits of the length fit in
		/// the header.
		/// </summary>
		public virtual byte[] BuildPacket(byte sequenceId)
		{
			int length = (int)buffer.D();
			byte[] header = new byte[4];
			header[0] = (byte)(255 & length);
			header[1] = (byte)(255 & (length >> 8));
			header[2] = (byte)(255 & (length >> 16));
			header[3] = sequenceId;
			ByteBuffer2 packet = new ByteBuffer2();
			try
			{
				packet.pg(header);
				packet.pg(buffer.i());
			}
			catch (IOException)
			{
			}
			return packet.i();
		}

		/// <summary>
		/// Returns the payload without the four-byte header.
		/// </summary>
		public byte[] GetBytes()
		{
			return buffer.i();
		}

		private void ThrowWriteFailure()
		{
			ThrowWriteError(null);
		}

		private void ThrowWriteError(Exception error)
		{
			if (error != null)
			{
				throw new IOException(error.Message);
			}
			throw new IOException(LocalizedMessages.FormatMessage("Cannot write bytes to the stream.", new object[0]));
		}
	}
}
