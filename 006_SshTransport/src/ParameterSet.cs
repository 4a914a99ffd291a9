/*
 * Holds a null bitmap and an array of parameter descriptors, and can copy both.
 */
using System;

namespace SshTransport
{
	internal class ParameterSet
	{
		public byte[] NullBitmap;

		public FieldDescriptor[] Parameters;

		public void AllocateParameters(int count)
		{
			Parameters = new FieldDescriptor[count];
			for (int i = 0; i < count; i++)
			{
				Parameters[i] = new FieldDescriptor();
			}
		}

		public void ClearParameters()
		{
			Parameters = null;
		}

		/// <summary>
		/// True only when Parameters is null; an array from AllocateParameters(0) counts as having
		/// parameters.
		/// </summary>
		public bool HasNoParameters()
		{
			return Parameters == null;
		}

		/// <summary>
		/// The bitmap is copied into a new array. Each descriptor's TypeCode, TextEncoding, Size
		/// and Offset go into a fresh descriptor, so the copy shares neither the bitmap array nor
		/// the descriptor objects.
		/// </summary>
		public ParameterSet Clone()
		{
			ParameterSet copy = new ParameterSet();
			if (NullBitmap != null)
			{
				copy.NullBitmap = new byte[NullBitmap.Length];
				ArrayUtil.Copy(NullBitmap, 0, copy.NullBitmap, 0, NullBitmap.Length);
			}
			if (Parameters != null)
			{
				copy.AllocateParameters(Parameters.Length);
				for (int i = 0; i < Parameters.Length; i++)
				{
					copy.Parameters[i].TypeCode = Parameters[i].TypeCode;
					copy.Parameters[i].TextEncoding = Parameters[i].TextEncoding;
					copy.Parameters[i].Size = Parameters[i].Size;
					copy.Parameters[i].Offset = Parameters[i].Offset;
				}
			}
			return copy;
		}
	}
}
