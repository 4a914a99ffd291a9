using System.Security.Cryptography;

namespace ODataProvider
{
	/// <summary>
	/// Holds the RSA key components as byte buffers. An empty buffer means the component is not
	/// set.
	/// </summary>
	internal sealed class RsaKeyParts : KeyParameterBase
	{
		public RsaKeyParts()
		{
			ClearAll();
			keyFormat = 0;
		}

		public byte[] GetExponent()
		{
			var result = GetBytes(exponent);
			return result;
		}

		public byte[] GetModulus()
		{
			var result = GetBytes(modulus);
			return result;
		}

		public byte[] GetQ()
		{
			var result = GetBytes(primeQ);
			return result;
		}

		public byte[] GetP()
		{
			var result = GetBytes(primeP);
			return result;
		}

		public byte[] GetDP()
		{
			var result = GetBytes(exponentP);
			return result;
		}

		public byte[] GetDQ()
		{
			var result = GetBytes(exponentQ);
			return result;
		}

		public byte[] GetInverseQ()
		{
			var result = GetBytes(inverseQ);
			return result;
		}

		public byte[] GetD()
		{
			var result = GetBytes(privateExponent);
			return result;
		}

		public int GetKeySize()
		{
			var result = keyFormat;
			return result;
		}

		public void SetKeySize(int option)
		{
			keyFormat = option;
		}

		/// <summary>
		/// This always includes the private components when they are present.
		/// </summary>
		public void ApplyTo(ref RSAParameters param)
		{
			FillParameters(ref param, true);
		}

		public void FillParameters(ref RSAParameters param, bool privateKey)
		{
			var flag = exponent.b() > 0;
			if (flag)
			{
				// Components whose buffers are empty are skipped, which leaves the matching
				// RSAParameters fields unchanged.
				param.Exponent = GetExponent();
			}
			flag = modulus.b() > 0;
			if (flag)
			{
				param.Modulus = GetModulus();
			}
			flag = !privateKey;
			if (!flag)
			{
				flag = privateExponent.b() > 0;
				if (flag)
				{
					param.D = GetD();
				}
				flag = primeP.b() > 0;
				if (flag)
				{
					param.P = GetP();
				}
				flag = primeQ.b() > 0;
				if (flag)
				{
					param.Q = GetQ();
				}
				flag = exponentP.b() > 0;
				if (flag)
				{
					param.DP = GetDP();
				}
				flag = exponentQ.b() > 0;
				if (flag)
				{
					param.DQ = GetDQ();
				}
				flag = inverseQ.b() > 0;
				if (flag)
				{
					param.InverseQ = GetInverseQ();
				}
			}
			RsaKeyTools.kT(ref param);
		}

		public void ClearAll()
		{
			exponent.X();
			modulus.X();
			primeP.X();
			primeQ.X();
			exponentP.X();
			exponentQ.X();
			inverseQ.X();
			privateExponent.X();
			extraPart1.X();
			extraPart2.X();
		}

		public bool IsEmpty()
		{
			// The key counts as empty only when all eight RSA components are empty. extraPart1 and
			// extraPart2 are ignored here.
			var flag = modulus.b() > 0 || exponent.b() > 0 || primeP.b() > 0 || primeQ.b() > 0 || exponentP.b() > 0 || exponentQ.b() > 0 || inverseQ.b() > 0 || privateExponent.b() > 0;
			bool result;
			if (flag)
			{
				result = false;
			}
			else
			{
				result = true;
			}
			return result;
		}

		private byte[] GetBytes(ByteBuffer buffer)
		{
			var result = buffer.m();
			return result;
		}

		public override object Clone()
		{
			// This is a shallow copy, so the clone shares the same ByteBuffer instances as the
			// original.
			var result = MemberwiseClone();
			return result;
		}

		private int keyFormat;
		private ByteBuffer exponent = new ByteBuffer();
		private ByteBuffer modulus = new ByteBuffer();
		private ByteBuffer primeP = new ByteBuffer();
		private ByteBuffer primeQ = new ByteBuffer();
		private ByteBuffer exponentP = new ByteBuffer();
		private ByteBuffer exponentQ = new ByteBuffer();
		private ByteBuffer inverseQ = new ByteBuffer();
		private ByteBuffer privateExponent = new ByteBuffer();
		private ByteBuffer extraPart1 = new ByteBuffer();
		private ByteBuffer extraPart2 = new ByteBuffer();
	}
}
