// Stand-in for the Windows security helpers the SSH layer calls (nsoftware.Sys.Internal.Public:
// Kerberos over SSPI, SystemCrypto over CryptoAPI). Neither can be had under Mono: the settings
// are kept, and every sign-in or signing step refuses with an error. SshConstants.L (GSSAPI
// available) is false, so the SSH session offers no gssapi-with-mic sign-in.
using System;

namespace nsoftware.Sys.Internal.Public
{
	/// <summary>Kerberos sign-in through Windows SSPI: not available here.</summary>
	internal sealed class Kerberos : IDisposable
	{
		private static bool cacheCredentials;
		private static int credentialExpiration;

		public static void SetCacheCredentials(bool value) { cacheCredentials = value; }
		public static bool GetCacheCredentials() { return cacheCredentials; }
		public static void ReleaseCachedCredentials() { }
		public static int GetCredentialExpiration() { return credentialExpiration; }
		public static void SetCredentialExpiration(int value) { credentialExpiration = value; }

		private static Exception NotAvailable() { return new PlatformNotSupportedException("Kerberos (Windows SSPI) is not available on this platform."); }

		public bool IsKerberos() { return false; }
		public void SetProtocol(string protocol) { }
		public void SetCredentials(string user, string password, string domain) { }
		public void AcquireCredentials(string target, bool useDefault) { throw NotAvailable(); }
		public string GetUserName() { return ""; }
		public bool Authenticate(string target, bool delegate_, bool mutual, byte[] inputToken, out byte[] outputToken) { throw NotAvailable(); }
		public byte[] Sign(byte[] data) { throw NotAvailable(); }
		public string GetDefaultRealm(string host) { return ""; }
		public void Dispose() { }
	}

	/// <summary>Signing with a key held by the Windows certificate store: not available here.</summary>
	internal static class SystemCrypto
	{
		public static byte[] SignHash(byte[] data, IntPtr key, int algorithm)
		{
			throw new PlatformNotSupportedException("Windows CryptoAPI keys are not available on this platform.");
		}
	}
}
