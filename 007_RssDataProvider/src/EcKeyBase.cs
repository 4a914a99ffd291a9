/*
 * Holds an EC key as a curve identifier, public point coordinates and a private scalar. Format
 * subclasses fill these fields, usually through SetPublicPoint and CurveIdentifier, and then call
 * Initialize. Initialize builds EcPublicKey and EcPrivateKey objects from domain parameters looked
 * up in the curve table. Static helpers map the three NIST curve names to and from OIDs, encode
 * and decode uncompressed points, build domain parameters from a curve id, and derive a curve size
 * from explicit parameters.
 */
using System;

namespace RssDataProvider
{
	internal class EcKeyBase : AsymmetricKeyBase
	{
		public KeyInteger PublicX = null;

		public KeyInteger PublicY = null;

		public KeyInteger PrivateScalar = null;

		/// <summary>
		/// -1 means that no curve was determined, and Initialize rejects it.
		/// </summary>
		public int CurveIdentifier = -1;

		public EcKeyBase()
		{
			AlgorithmId = 3;
		}

		public void Initialize(string provider)
		{
			if (CurveIdentifier == -1)
			{
				string text = "EC key data contained no EC parameter.";
				throw new FtpException2(280, text);
			}
			// A private scalar alone is enough; a public key needs both coordinates.
			if ((PublicX == null || PublicY == null) && PrivateScalar == null)
			{
				string text = "EC key data contained no public or private values.";
				throw new FtpException2(280, text);
			}
			try
			{
				// Both the OID and the domain parameters derive from the curve identifier. A
				// failure inside this try, including the unsupported-curve error from
				// GetCurveParameters, reaches the caller as the generic validation error.
				string curveOid = EcCurveUtilities.f(CurveIdentifier);
				EcDomainParameters curveParameters = GetCurveParameters(CurveIdentifier);
				if (PublicX != null && PublicY != null)
				{
					PublicKey = new EcPublicKey(PublicX, PublicY, curveParameters, curveOid);
				}
				if (PrivateScalar != null)
				{
					// The private key object also receives the public coordinates, which are null
					// when only the scalar was decoded.
					PrivateKey = new EcPrivateKey(PrivateScalar, PublicX, PublicY, curveParameters, curveOid);
				}
			}
			catch (Exception)
			{
				string text = "Could not validate EC key data.";
				throw new FtpException2(280, text);
			}
		}

		/// <summary>
		/// Decoding needs the curve OID to know the coordinate size. The decoded point is split
		/// into PublicX and PublicY.
		/// </summary>
		protected internal void SetPublicPoint(byte[] data, string curveOid)
		{
			EcPoint point = DecodePoint(data, curveOid);
			PublicX = point.GetX();
			PublicY = point.GetY();
		}

		public override int GetKeySize()
		{
			// Uses the bit length of the scalar if present, else that of X, and 0 when neither is
			// set.
			return (PrivateScalar != null) ? PrivateScalar.GetBitLength() : ((PublicX != null) ? PublicX.GetBitLength() : 0);
		}

		/// <summary>
		/// Builds an uncompressed point: a 0x04 byte followed by X and then Y, each passed through
		/// KeyComponents.D with the size derived from curveBits.
		/// </summary>
		public static byte[] EncodePoint(byte[] x, byte[] y, int curveBits)
		{
			ByteBufferWriter writer = new ByteBufferWriter();
			writer.WriteByte((byte)4);
			writer.Write(KeyComponents.D(x, EcCurveUtilities.Q(curveBits)));
			writer.Write(KeyComponents.D(y, EcCurveUtilities.Q(curveBits)));
			return writer.o();
		}

		public static EcPoint DecodePoint(byte[] data, string curveOid)
		{
			EcPoint result;
			// A null input yields a null point.
			if (data == null)
			{
				result = null;
			}
			else
			{
				data = RandomBytes.o(data);
				int size = EcCurveUtilities.Q(EcCurveUtilities.T(curveOid));
				// A negative size is treated as an unknown curve.
				if (size < 0)
				{
					throw new FtpException2(280, "Error decoding key: unknown curve information.");
				}
				// The data must be 0x04 followed by two coordinates of size bytes each. With size
				// 32 it must be 65 bytes long, with X in bytes 1–32 and Y in bytes 33–64.
				if (data[0] != 4 || data.Length != 2 * size + 1)
				{
					throw new FtpException2(280, "Error decoding key: invalid EC public key.");
				}
				result = new EcPoint(new KeyInteger(1, StringUtil.CopyRange(data, 1, size)), new KeyInteger(1, StringUtil.CopyRange(data, size + 1, size)));
			}
			return result;
		}

		public static EcDomainParameters GetCurveParameters(int curveId)
		{
			EcDomainParameters domainParameters = null;
			// Builds the prime field, curve, generator, order and cofactor from the table entry
			// for curveId, and throws when the id has no entry.
			EcCurveTable entry = EcCurveTable.x(curveId);
			if (entry == null)
			{
				throw new FtpException2(280, "Error decoding key: unsupported EC curve.");
			}
			EcCurve curve = new EcCurve(new EcPrimeField(new KeyInteger(1, entry.p)), new KeyInteger(1, entry.djl), new KeyInteger(1, entry.N), null);
			domainParameters = new EcDomainParameters(curve, new EcPoint(new KeyInteger(1, entry.djm), new KeyInteger(1, entry.djn)), new KeyInteger(1, entry.e), entry.C);
			return domainParameters;
		}

		/// <summary>
		/// Matches only the exact ordinal strings nistp256, nistp384 and nistp521; any other name,
		/// including one in a different case, gives null.
		/// </summary>
		public static string CurveNameToOid(string name)
		{
			string result;
			if (name == null)
			{
				result = null;
			}
			else
			{
				string text = null;
				if (StringUtil.EqualsOrdinal(name, "nistp256"))
				{
					text = EcCurveUtilities.R;
				}
				else if (StringUtil.EqualsOrdinal(name, "nistp384"))
				{
					text = EcCurveUtilities.K;
				}
				else if (StringUtil.EqualsOrdinal(name, "nistp521"))
				{
					text = EcCurveUtilities.H;
				}
				result = text;
			}
			return result;
		}

		/// <summary>
		/// Inverse of CurveNameToOid: an unknown OID gives null.
		/// </summary>
		public static string OidToCurveName(string oid)
		{
			string result;
			if (oid == null)
			{
				result = null;
			}
			else
			{
				string text = null;
				if (StringUtil.EqualsOrdinal(oid, EcCurveUtilities.R))
				{
					text = "nistp256";
				}
				else if (StringUtil.EqualsOrdinal(oid, EcCurveUtilities.K))
				{
					text = "nistp384";
				}
				else if (StringUtil.EqualsOrdinal(oid, EcCurveUtilities.H))
				{
					text = "nistp521";
				}
				result = text;
			}
			return result;
		}

		/// <summary>
		/// Returns -1 for null parameters. Otherwise it copies the prime, a, b, generator
		/// coordinates, order and cofactor into a table entry and returns that entry's P().
		/// </summary>
		public static int GetCurveSize(EcDomainParameters parameters)
		{
			int result;
			if (parameters == null)
			{
				result = -1;
			}
			else
			{
				EcPrimeField field = parameters.GetCurve().GetField();
				EcCurveTable entry = new EcCurveTable(ToByteArray(field.GetPrime()), ToByteArray(parameters.GetCurve().GetA()), ToByteArray(parameters.GetCurve().GetB()), ToByteArray(parameters.GetGenerator().GetX()), ToByteArray(parameters.GetGenerator().GetY()), ToByteArray(parameters.GetOrder()), parameters.GetCurve().GetCofactor());
				result = entry.P();
			}
			return result;
		}

		/// <summary>
		/// Passes null through instead of throwing.
		/// </summary>
		protected internal static byte[] ToByteArray(KeyInteger value)
		{
			byte[] result;
			if (value == null)
			{
				result = null;
			}
			else
			{
				result = value.ToByteArray();
			}
			return result;
		}
	}
}
