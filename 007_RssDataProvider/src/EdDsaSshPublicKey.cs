/*
 * Builds a public-only EdDSA key from the next field of an SshBuffer, using curve id 3 unless one
 * is given. It writes such a key back as a type string followed by the key bytes.
 */
namespace RssDataProvider
{
	internal sealed class EdDsaSshPublicKey : EdDsaKeyBase
	{
		public EdDsaSshPublicKey(SshBuffer buffer, string provider)
			: this(buffer, 3, provider)
		{
		}

		public EdDsaSshPublicKey(SshBuffer buffer, int curve, string provider)
			: base(curve, buffer.pQ(), null, "", provider)
		{
		}

		public static void WriteEdDsaPublicKey(KeyComponents components, SshBuffer buffer)
		{
			if (components != null && buffer != null)
			{
				// Curve id 3 writes ssh-ed25519; any other id writes ssh-ed448.
				buffer.Qe((components.B == 3) ? "ssh-ed25519" : "ssh-ed448");
				buffer.QQ(components.r);
			}
		}
	}
}
