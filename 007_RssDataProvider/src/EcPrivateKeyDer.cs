/*
 * Parses a DER EC private key into the EcKeyBase fields and calls Initialize. The structure is a
 * version, the private scalar, optional [0] curve parameters and an optional [1] public key. The
 * curve comes from a named OID, from explicit domain parameters turned into a size and then an
 * OID, or from the OID a caller such as EcPrivateKeyPkcs8 passes in. ParseCurveParameters is
 * shared with the PKCS#8 and public-key parsers for explicit parameters.
 */
using System;

namespace RssDataProvider
{
	internal class EcPrivateKeyDer : EcKeyBase
	{
		/// <summary>
		/// Lets subclasses do their own unwrapping before calling ParseEcKey.
		/// </summary>
		protected internal EcPrivateKeyDer()
		{
		}

		public EcPrivateKeyDer(byte[] data, string provider)
		{
			ParseEcKey(data, provider, null);
		}

		/// <summary>
		/// Reads explicit domain parameters in this order: version, field sequence ending in the
		/// prime, curve sequence (a, b, optional seed BIT STRING), base point, order and optional
		/// cofactor.
		/// </summary>
		protected internal static EcDomainParameters ParseCurveParameters(byte[] data)
		{
			EcDomainParameters domainParameters = null;
			Asn1Writer reader = new Asn1Writer(data);
			reader.ReadInt();
			Asn1Writer fieldReader = new Asn1Writer(reader.ReadContent());
			fieldReader.pr();
			KeyInteger prime = new KeyInteger(1, fieldReader.ReadContent());
			EcPrimeField field = new EcPrimeField(prime);
			Asn1Writer curveReader = new Asn1Writer(reader.ReadContent());
			KeyInteger a = new KeyInteger(1, curveReader.ReadContent());
			KeyInteger b = new KeyInteger(1, curveReader.ReadContent());
			byte[] seed = null;
			if (!curveReader.IsAtEnd())
			{
				seed = curveReader.ReadBitString();
			}
			EcCurve curve = new EcCurve(field, a, b, seed);
			byte[] array = reader.ReadContent();
			// The base point is one prefix byte plus two equal halves; a 65-byte point gives
			// 32-byte coordinates.
			int size = (array.Length - 1) / 2;
			byte[] x = new byte[size];
			byte[] y = new byte[size];
			EcCurveUtilities.a(array, ref x, ref y);
			EcPoint generator = new EcPoint(new KeyInteger(1, x), new KeyInteger(1, y));
			KeyInteger order = new KeyInteger(1, reader.ReadContent());
			// The cofactor defaults to 1 when it is absent.
			int cofactor = 1;
			if (!reader.IsAtEnd())
			{
				cofactor = reader.ReadInt();
			}
			domainParameters = new EcDomainParameters(curve, generator, order, cofactor);
			return domainParameters;
		}

		/// <summary>
		/// curveOid is the fallback used when the structure has no [0] element.
		/// </summary>
		protected internal void ParseEcKey(byte[] data, string provider, string curveOid)
		{
			Asn1Writer reader = new Asn1Writer(data);
			try
			{
				reader.EnterSequence();
				reader.ReadInt();
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			try
			{
				PrivateScalar = new KeyInteger(1, reader.ReadContent());
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			byte[] array = null;
			if (!reader.IsAtEnd())
			{
				array = reader.ReadContent();
			}
			// A tag with the constructed bit 0x20 and low bits 0 is the context [0] parameters
			// element. The next element is then read so that the [1] check below can see it.
			if (array != null && (reader.GetTag() & 0x20) == 32 && (reader.GetTag() & 0xF) == 0)
			{
				Asn1Writer parameterReader = new Asn1Writer(array);
				// A SEQUENCE means explicit parameters; anything else is read as a named-curve
				// OID.
				if ((parameterReader.PeekTag() & 0x10) == 16)
				{
					EcDomainParameters curveParameters = ParseCurveParameters(parameterReader.ReadContent());
					curveOid = EcCurveUtilities.f(GetCurveSize(curveParameters));
				}
				else
				{
					curveOid = parameterReader.ReadOid();
				}
				if (!reader.IsAtEnd())
				{
					array = reader.ReadContent();
				}
			}
			// Context [1] carries the public point as a BIT STRING.
			if (array != null && (reader.GetTag() & 0x20) == 32 && (reader.GetTag() & 0xF) == 1)
			{
				Asn1Writer publicKeyReader = new Asn1Writer(array);
				SetPublicPoint(publicKeyReader.ReadBitString(), curveOid);
			}
			// Set only after both optional elements, because the [0] branch may replace curveOid.
			CurveIdentifier = EcCurveUtilities.T(curveOid);
			Initialize(provider);
		}
	}
}
