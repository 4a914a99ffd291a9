/*
 * An exception that carries a numeric code alongside its message; the two-argument constructor
 * passes a null inner exception.
 */
using System;

namespace SshTransport
{
	internal class PacketException : Exception
	{
		private int errorCode;

		public PacketException(int code, string message) : this(code, message, null)
		{
		}

		public PacketException(int code, string message, Exception inner) : base(message, inner)
		{
			errorCode = code;
		}
	}
}
