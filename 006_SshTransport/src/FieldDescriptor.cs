/*
 * Describes one column's bytes inside a row packet: start offset, length (negative means SQL
 * NULL), type code and text encoding.
 */
using System;
using System.Text;

namespace SshTransport
{
	internal class FieldDescriptor
	{
		public int Offset;
	    public int Size;
		public int TypeCode;
		public System.Text.Encoding TextEncoding;
	}
}
