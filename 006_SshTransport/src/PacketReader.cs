/*
 * Reads protocol fields from a ByteSource wrapping one byte array: little-endian integers of one
 * to four bytes, raw byte runs and zero-terminated strings. Running out of input in ReadByte, or
 * any encoding failure, surfaces as an IOException.
 */
using System;
using System.IO;

namespace SshTransport
{
	internal class PacketReader
	{
		private ByteSource source;

		public PacketReader(byte[] data)
		{
			source = new ByteSource(data);
		}

		public bool HasMoreBytes()
		{
			return source.Remaining() > 0L;
		}

		public string ReadString(CharsetSettings charset)
		{
			return ReadNullTerminatedString(charset, true);
		}

		/// <summary>
		/// The terminator is the encoding's form of "\0", and its byte length sets how many zero
		/// bytes end the string. With the default iso-8859-1 that is one byte, so bytes 61 62 00
		/// give "ab". With untilTerminator false the loop also stops at the end of input. With it
		/// true, a missing terminator ends in an IOException from ReadByte.
		/// </summary>
		public string ReadNullTerminatedString(CharsetSettings charset, bool untilTerminator)
		{
			ByteBuffer2 buffer = new ByteBuffer2();
			string encodingName = null;
			int terminatorLength = 1;
			try
			{
				encodingName = ((charset == null) ? "iso-8859-1" : charset.GetDotNetEncodingName());
				terminatorLength = EncodingUtil.GetEncodedBytes("\0", encodingName).Length;
			}
			catch (Exception ex)
			{
				ThrowReadError(ex);
			}
			while (untilTerminator || HasMoreBytes())
			{
				int current = ReadByte();
				if (current == 0)
				{
					bool terminated = true;
					for (int index = 1; index < terminatorLength; index++)
					{
						int next = ReadByte();
						if (next != 0)
						{
							terminated = false;
							// The zero bytes read while checking the terminator are kept, and the
							// non-zero byte is appended after them.
							for (int zero = 0; zero < index; zero++)
							{
								buffer.pg(0);
							}
							current = next;
							break;
						}
					}
					if (terminated)
					{
						break;
					}
				}
				buffer.pg(current);
			}
			string result;
			try
			{
				result = EncodingUtil.DecodeString(buffer.i(), encodingName);
			}
			catch (Exception ex2)
			{
				ThrowReadError(ex2);
				// The assignment satisfies C# definite assignment; ThrowReadError always throws,
				// so this value is never returned.
				result = "";
			}
			return result;
		}

		public int ReadByte()
		{
			int value = source.ReadByte();
			if (value == -1)
			{
				ThrowEndOfStream();
			}
			return value;
		}

		public int ReadUInt16()
		{
			int low = ReadByte();
			int high = ReadByte();
			// Little-endian: bytes 34 12 give 0x1234.
			return high << 8 | low;
		}

		public int ReadUInt24()
		{
			int first = ReadByte();
			int second = ReadByte();
			int third = ReadByte();
			return third << 16 | second << 8 | first;
		}

		public int ReadUInt32()
		{
			int first = ReadByte();
			int second = ReadByte();
			int third = ReadByte();
			int fourth = ReadByte();
			return fourth << 24 | third << 16 | second << 8 | first;
		}

		public byte[] ReadBytes(int count)
		{
			byte[] bytes = new byte[count];
			source.Read(bytes, 0, count);
			return bytes;
		}

		private void ThrowEndOfStream()
		{
			ThrowReadError(null);
		}

		private void ThrowReadError(Exception error)
		{
			if (error != null)
			{
				throw new IOException(error.Message);
			}
			throw new IOException(LocalizedMessages.FormatMessage("Cannot read bytes from the stream.", new object[0]));
		}
	}
}
