/*
 * Declares the Windows CryptoAPI calls used for certificate stores and key containers, plus
 * helpers that read the system error afterwards. The key container functions are private externs
 * exposed through readonly delegate fields, so callers invoke CryptAcquireContext and the others
 * as delegates with identical signatures. Each import sets SetLastError, which is what lets
 * NSSystem report the error of the call that failed.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.Sys.Internal.Public
{
	/// <summary>
	/// The Windows CryptoAPI entry points the certificate store and key container helpers call.
	/// They are Windows system libraries: elsewhere the calls fail with DllNotFoundException.
	/// </summary>
	internal static class WinSSL
	{
		/// <summary>
		/// CharSet Unicode marshals para as a UTF-16 string. The returned handle is IntPtr.Zero
		/// when the store cannot be opened.
		/// </summary>
		[DllImport("crypt32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		internal static extern IntPtr CertOpenStore(int storeProvider, int encodingType, IntPtr cryptProv, int flags, string para);

		internal delegate bool CryptAcquireContextDelegate(ref IntPtr provider, string container, string providerName, uint providerType, uint flags);
		internal delegate bool CryptReleaseContextDelegate(IntPtr provider, int flags);
		internal delegate bool CryptDestroyKeyDelegate(IntPtr key);
		internal delegate bool CryptGenKeyDelegate(IntPtr provider, int algId, uint flags, ref IntPtr key);
		internal delegate bool CryptImportKeyDelegate(IntPtr provider, byte[] data, int dataLength, IntPtr pubKey, uint flags, ref IntPtr key);

		/// <summary>
		/// The W entry point is named explicitly to match the Unicode marshaling of the container
		/// and provider names.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "CryptAcquireContextW", CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern bool AcquireContext(ref IntPtr provider, string container, string providerName, uint providerType, uint flags);

		[DllImport("advapi32.dll", EntryPoint = "CryptReleaseContext", SetLastError = true)]
		private static extern bool ReleaseContext(IntPtr provider, int flags);

		[DllImport("advapi32.dll", EntryPoint = "CryptDestroyKey", SetLastError = true)]
		private static extern bool DestroyKey(IntPtr key);

		[DllImport("advapi32.dll", EntryPoint = "CryptGenKey", SetLastError = true)]
		private static extern bool GenKey(IntPtr provider, int algId, uint flags, ref IntPtr key);

		[DllImport("advapi32.dll", EntryPoint = "CryptImportKey", SetLastError = true)]
		private static extern bool ImportKey(IntPtr provider, byte[] data, int dataLength, IntPtr pubKey, uint flags, ref IntPtr key);

		/// <summary>
		/// Bound once when the class initializes; being readonly, each field always calls its
		/// matching advapi32 import.
		/// </summary>
		internal static readonly CryptAcquireContextDelegate CryptAcquireContext = AcquireContext;
		internal static readonly CryptReleaseContextDelegate CryptReleaseContext = ReleaseContext;
		internal static readonly CryptDestroyKeyDelegate CryptDestroyKey = DestroyKey;
		internal static readonly CryptGenKeyDelegate CryptGenKey = GenKey;
		internal static readonly CryptImportKeyDelegate CryptImportKey = ImportKey;
	}

	/// <summary>The last system error of a platform call, as a code and as text.</summary>
	internal static class NSSystem
	{
		/// <summary>
		/// Marshal.GetLastWin32Error returns the code saved after the most recent SetLastError
		/// import on this thread. It must be read before any other such call is made.
		/// </summary>
		internal static int GetLastError() { return Marshal.GetLastWin32Error(); }

		/// <summary>
		/// Win32Exception turns the code into the system's message text for it.
		/// </summary>
		internal static string FormatLastError() { return new System.ComponentModel.Win32Exception(GetLastError()).Message; }
	}

	/// <summary>The callback type of the CryptoAPI message verification.</summary>
	internal static class SystemCrypto
	{
		/// <summary>
		/// A delegate of this type passed to native code must stay referenced for as long as native
		/// code may call it, or the garbage collector can reclaim it.
		/// </summary>
		internal delegate IntPtr CryptGetSignerCertificateCallbackDelegate(IntPtr arg, int certEncodingType, IntPtr signerId, IntPtr certStore);
	}

	/// <summary>The last eight bytes of a GUID.</summary>
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	internal unsafe struct GUIDData
	{
		/// <summary>
		/// A fixed buffer needs an unsafe context. With Pack = 1 the struct is exactly eight bytes.
		/// </summary>
		public fixed byte Data[8];
	}
}
