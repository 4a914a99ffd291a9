/*
 * Holds the parts of an RSA key, each in its own ByteBuffer, and copies the parts that hold data
 * into an RSAParameters for RsaCipher.LoadParameters. RsaProcessor.LoadKey checks IsEmpty to
 * choose between these parts and a certificate.
 */
using System.Security.Cryptography;

namespace ODataProvider
{
	internal sealed class RsaKeyParts : KeyParameterBase
	{
		public RsaKeyParts()
		{
			ClearAll();
			keyFormat = 0;
		}

		public byte[] GetExponent()
		{
			return GetBytes(exponent);
		}

		public byte[] GetModulus()
		{
			return GetBytes(modulus);
		}

		public byte[] GetQ()
		{
			return GetBytes(primeQ);
		}

		public byte[] GetP()
		{
			return GetBytes(primeP);
		}

		public byte[] GetDP()
		{
			return GetBytes(exponentP);
		}

		public byte[] GetDQ()
		{
			return GetBytes(exponentQ);
		}

		public byte[] GetInverseQ()
		{
			return GetBytes(inverseQ);
		}

		public byte[] GetD()
		{
			return GetBytes(privateExponent);
		}

		/// <summary>
		/// Returns keyFormat, which SetKeySize stores and RsaProcessor's KeyFormat option reads and
		/// writes; it is not computed from the modulus.
		/// </summary>
		public int GetKeySize()
		{
			return keyFormat;
		}

		public void SetKeySize(int option)
		{
			keyFormat = option;
		}

		public void ApplyTo(ref RSAParameters param)
		{
			FillParameters(ref param, true);
		}

		/// <summary>
		/// A part is copied only when its buffer's b() is above zero, so unset fields keep their
		/// earlier value in param. With privateKey false only Exponent and Modulus are filled, and
		/// RsaKeyTools.kT runs on param in both cases.
		/// </summary>
		public void FillParameters(ref RSAParameters param, bool privateKey)
		{
			var flag = exponent.b() > 0;
			if (flag)
			{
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
			// extraPart1 and extraPart2 are not checked, so an object holding data only there
			// still counts as empty.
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
			return buffer.m();
		}

		public override object Clone()
		{
			// MemberwiseClone is shallow: the clone shares every ByteBuffer with this object, so
			// changes made through one object's buffers show in the other.
			return MemberwiseClone();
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
