/*
 * Reads and writes the public part of an ECDSA key in SshBuffer form: a curve name followed by the
 * encoded point. The constructor maps the name to an OID, decodes the point and builds a
 * public-only key. WriteEcdsaPublicKey emits the key type string, the curve name and the point.
 */
using System;

namespace RssDataProvider
{
	internal sealed class EcdsaSshPublicKey : EcKeyBase
	{
		public EcdsaSshPublicKey(SshBuffer buffer, string provider)
		{
			string curveOid = null;
			try
			{
				curveOid = EcKeyBase.CurveNameToOid(buffer.pu());
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			CurveIdentifier = EcCurveUtilities.T(curveOid);
			try
			{
				// The point is decoded against the OID mapped from the name, so an unknown name
				// fails here with the password error.
				SetPublicPoint(buffer.pQ(), curveOid);
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			Initialize(provider);
		}

		/// <summary>
		/// Does nothing if either argument is null. The type string is "ecdsa-sha2-" plus the curve
		/// name, such as "ecdsa-sha2-nistp256" for nistp256, and the point is 0x04-prefixed with
		/// padded coordinates.
		/// </summary>
		public static void WriteEcdsaPublicKey(IEcPublicKey publicKey, SshBuffer buffer)
		{
			if (publicKey != null && buffer != null)
			{
				int curveSize = EcKeyBase.GetCurveSize(publicKey.GetCurve());
				string curveName = EcKeyBase.OidToCurveName(EcCurveUtilities.f(curveSize));
				buffer.Qe("ecdsa-sha2-" + curveName);
				buffer.Qe(curveName);
				buffer.QQ(EcKeyBase.EncodePoint(EcKeyBase.ToByteArray(publicKey.GetPublicPoint().GetX()), EcKeyBase.ToByteArray(publicKey.GetPublicPoint().GetY()), curveSize));
			}
		}
	}
}
