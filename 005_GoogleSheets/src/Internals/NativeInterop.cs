/*
 * Declares native structures laid out to match their Windows counterparts and the P/Invoke entry
 * points for SSPI message encryption, CryptoAPI key containers, CNG key properties, the
 * certificate store, qWAVE QoS flows and kernel32 time and error calls, with thin managed helpers
 * over some of them. The structures are passed through NativeMethods, while ExternalUtilities,
 * SystemUtilities and CryptBlobBuffer call their own private imports. Most helpers keep no state:
 * UpdateQOS keeps its QoS handle and flow id in the caller's ref arguments, and CryptBlobBuffer
 * owns one block of unmanaged memory. Calls declared with SetLastError have their failures read
 * through Marshal.GetLastWin32Error and turned into Win32Exception or its message.
 */
using System;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;

// Windows only: the system calls behind the Windows secure channel, certificate store and QoS
// wrappers (WinSSL, NSSystem, RtlLib, CAPIBlob, CSystemException, QosHelper). They are declared
// here as the wrappers call them; nothing in this program calls the wrappers, and under Mono on
// Linux a call would fail to find the Windows DLL.

/// <summary>A security context or credentials handle (passed by reference, as SSPI takes it).</summary>
[StructLayout(LayoutKind.Sequential)]
internal sealed class SecHandle {
	/// <summary>
	/// The two pointer-sized halves of the handle; a zeroed pair is how SSPI marks a handle not yet
	/// set. Because SecHandle is a class with sequential layout, it is marshalled as a pointer to
	/// these fields.
	/// </summary>
	public IntPtr dwLower;
	public IntPtr dwUpper;
}

/// <summary>A list of security buffers (SSPI).</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct SecBufferDesc {
	/// <summary>
	/// SECBUFFER_VERSION goes here; cBuffers counts the SecBuffer entries that pBuffers points to.
	/// </summary>
	public uint ulVersion;
	public uint cBuffers;
	public IntPtr pBuffers;
}

/// <summary>A certificate as the certificate store gives it.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct CERT_CONTEXT {
	/// <summary>
	/// The encoded certificate (pbCertEncoded, cbCertEncoded bytes long) and the store holding it
	/// stay owned by the native side; the context must be released with CertFreeCertificateContext.
	/// </summary>
	public uint dwCertEncodingType;
	public IntPtr pbCertEncoded;
	public uint cbCertEncoded;
	public IntPtr pCertInfo;
	public IntPtr hCertStore;
}

/// <summary>Bytes held in native memory: count and address.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct CRYPT_BLOB {
	/// <summary>
	/// cbData comes before pbData, as in the native blob; CryptBlobBuffer fills both from its own
	/// allocation.
	/// </summary>
	public int cbData;
	public IntPtr pbData;
}

[StructLayout(LayoutKind.Sequential)]
internal struct SYSTEMTIME {
	/// <summary>
	/// Eight 16-bit fields in the native order; GetSystemTime fills them in UTC.
	/// </summary>
	public ushort wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
}

[StructLayout(LayoutKind.Sequential)]
internal struct MYFILETIME {
	/// <summary>
	/// The two 32-bit halves of a count of 100-nanosecond intervals since 1 January 1601 (UTC), low
	/// half first.
	/// </summary>
	public uint dwLowDateTime;
	public uint dwHighDateTime;
}

namespace GoogleSheets {
	/// <summary>The Windows system calls the wrappers name (secur32/security, advapi32, crypt32, ncrypt; coredll on Windows CE).</summary>
	internal static unsafe class NativeMethods {
		/// <summary>
		/// The SSPI calls are declared once for each prefix (Nt32, W32, Ce30), and the CryptoAPI
		/// calls once for advapi32 and once for coredll, so each variant binds to its own library.
		/// </summary>
		private const string Sspi = "secur32.dll", Sspi9x = "security.dll", Ce = "coredll.dll", Advapi = "advapi32.dll", Crypt = "crypt32.dll", NCrypt = "ncrypt.dll";

		/// <summary>
		/// SecHandle is passed as a class, so it goes in as a pointer; the SSPI calls return a
		/// SECURITY_STATUS, 0 meaning success.
		/// </summary>
		[DllImport(Sspi, EntryPoint = "DeleteSecurityContext")] public static extern int Nt32DeleteSecurityContext(SecHandle handle);
		/// <summary>
		/// pMessage points to a SecBufferDesc whose buffers are decrypted in place; pfQOP receives
		/// the quality of protection.
		/// </summary>
		[DllImport(Sspi, EntryPoint = "DecryptMessage")] public static extern int Nt32DecryptMessage(SecHandle phContext, void* pMessage, uint MessageSeqNo, int* pfQOP);
		[DllImport(Sspi, EntryPoint = "EncryptMessage")] public static extern int Nt32EncryptMessage(SecHandle phContext, uint pfQOP, void* pMessage, uint MessageSeqNo);
		[DllImport(Sspi, EntryPoint = "ApplyControlToken")] public static extern int Nt32ApplyControlToken(SecHandle PCtxtHandle, ref SecBufferDesc PSecBufferDesc);
		[DllImport(Sspi9x, EntryPoint = "DeleteSecurityContext")] public static extern int W32DeleteSecurityContext(SecHandle handle);
		[DllImport(Sspi9x, EntryPoint = "DecryptMessage")] public static extern int W32DecryptMessage(SecHandle phContext, void* pMessage, uint MessageSeqNo, int* pfQOP);
		[DllImport(Sspi9x, EntryPoint = "EncryptMessage")] public static extern int W32EncryptMessage(SecHandle phContext, uint pfQOP, void* pMessage, uint MessageSeqNo);
		[DllImport(Sspi9x, EntryPoint = "ApplyControlToken")] public static extern int W32ApplyControlToken(SecHandle PCtxtHandle, ref SecBufferDesc PSecBufferDesc);
		[DllImport(Sspi, EntryPoint = "DeleteSecurityContext")] public static extern int Ce30DeleteSecurityContext(SecHandle handle);
		[DllImport(Sspi, EntryPoint = "DecryptMessage")] public static extern int Ce30DecryptMessage(SecHandle phContext, void* pMessage, uint MessageSeqNo, int* pfQOP);
		[DllImport(Sspi, EntryPoint = "EncryptMessage")] public static extern int Ce30EncryptMessage(SecHandle phContext, uint pfQOP, void* pMessage, uint MessageSeqNo);
		[DllImport(Sspi, EntryPoint = "ApplyControlToken")] public static extern int Ce30ApplyControlToken(SecHandle PCtxtHandle, ref SecBufferDesc PSecBufferDesc);

		/// <summary>
		/// phProv receives the provider handle, which must be released with CryptReleaseContext; a
		/// false return leaves the reason in the last Win32 error.
		/// </summary>
		[DllImport(Advapi, EntryPoint = "CryptAcquireContextW", CharSet = CharSet.Unicode, SetLastError = true)] public static extern bool CryptAcquireContext(ref nint phProv, string pszContainer, string pszProvider, uint dwProvType, uint dwFlags);
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptReleaseContext(nint phProv, uint dwFlags);
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptGenKey(nint hProv, int Algid, uint dwFlags, ref nint phKey);
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptDestroyKey(nint phKey);
		/// <summary>
		/// The usual two-call pattern: with pbData null, dwDataLen receives the size needed; the
		/// second call fills a buffer of that size.
		/// </summary>
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptGetProvParam(nint hProv, uint dwParam, byte[] pbData, ref int dwDataLen, uint dwFlags);
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptGetKeyParam(nint hProv, uint dwParam, byte[] pbData, ref int dwDataLen, uint dwFlags);
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptGetUserKey(nint hProv, int dwKeySpec, ref nint phUserKey);
		/// <summary>
		/// With pbData null, pdwDataLen receives the size of the key blob; hExpKey zero exports
		/// without wrapping the key.
		/// </summary>
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptExportKey(nint hKey, nint hExpKey, int dwBlobType, int dwFlags, byte[] pbData, ref int pdwDataLen);
		[DllImport(Advapi, SetLastError = true)] public static extern bool CryptImportKey(nint hProv, byte[] pbData, int dwDataLen, nint hPubKey, uint dwFlags, ref nint phKey);
		[DllImport(Ce, EntryPoint = "CryptAcquireContextW", CharSet = CharSet.Unicode, SetLastError = true)] public static extern bool Ce30CryptAcquireContext(ref nint phProv, string pszContainer, string pszProvider, uint dwProvType, uint dwFlags);
		[DllImport(Ce, EntryPoint = "CryptReleaseContext", SetLastError = true)] public static extern bool Ce30CryptReleaseContext(nint phProv, uint dwFlags);
		[DllImport(Ce, EntryPoint = "CryptGenKey", SetLastError = true)] public static extern bool Ce30CryptGenKey(nint hProv, int Algid, uint dwFlags, ref nint phKey);
		[DllImport(Ce, EntryPoint = "CryptDestroyKey", SetLastError = true)] public static extern bool Ce30CryptDestroyKey(nint phKey);
		[DllImport(Ce, EntryPoint = "CryptGetProvParam", SetLastError = true)] public static extern bool Ce30CryptGetProvParam(nint hProv, uint dwParam, byte[] pbData, ref int dwDataLen, uint dwFlags);
		[DllImport(Ce, EntryPoint = "CryptGetKeyParam", SetLastError = true)] public static extern bool Ce30CryptGetKeyParam(nint hProv, uint dwParam, byte[] pbData, ref int dwDataLen, uint dwFlags);
		[DllImport(Ce, EntryPoint = "CryptGetUserKey", SetLastError = true)] public static extern bool Ce30CryptGetUserKey(nint hProv, int dwKeySpec, ref nint phUserKey);
		[DllImport(Ce, EntryPoint = "CryptExportKey", SetLastError = true)] public static extern bool Ce30CryptExportKey(nint hKey, nint hExpKey, int dwBlobType, int dwFlags, byte[] pbData, ref int pdwDataLen);
		[DllImport(Ce, EntryPoint = "CryptImportKey", SetLastError = true)] public static extern bool Ce30CryptImportKey(nint hProv, byte[] pbData, int dwDataLen, nint hPubKey, uint dwFlags, ref nint phKey);
		/// <summary>
		/// CNG calls return their status directly (0 on success) instead of setting the last error,
		/// so no SetLastError is declared.
		/// </summary>
		[DllImport(NCrypt, CharSet = CharSet.Unicode)] public static extern uint NCryptExportKey(nint hKey, nint hExportKey, string pszBlobType, nint pParameterList, byte[] pbOutput, int cbOutput, out int pcbResult, int dwFlags);
		[DllImport(NCrypt, CharSet = CharSet.Unicode)] public static extern uint NCryptSetProperty(nint hObject, string pszProperty, byte[] pbInput, int cbInput, uint dwFlags);

		[DllImport(Crypt, SetLastError = true)] public static extern bool CertCloseStore(nint hCertStore, int dwFlags);
		/// <summary>
		/// Returns the new context as a pointer, zero on failure; it must be freed with
		/// CertFreeCertificateContext.
		/// </summary>
		[DllImport(Crypt, SetLastError = true)] public static extern nint CertCreateCertificateContext(int dwCertEncodingType, byte[] pbCertEncoded, int cbCertEncoded);
		[DllImport(Crypt, SetLastError = true)] public static extern bool CertAddCertificateContextToStore(nint hCertStore, CERT_CONTEXT* pCertContext, int dwAddDisposition, CERT_CONTEXT** ppStoreContext);
		[DllImport(Crypt, SetLastError = true)] public static extern bool CertDeleteCertificateFromStore(nint pCertContext);
		/// <summary>
		/// Adds a reference to the same context; each duplicate needs its own
		/// CertFreeCertificateContext.
		/// </summary>
		[DllImport(Crypt)] public static extern CERT_CONTEXT* CertDuplicateCertificateContext(CERT_CONTEXT* pCertContext);
		/// <summary>The callback is the wrappers' store enumeration delegate, passed as a function pointer.</summary>
		[DllImport(Crypt, SetLastError = true)] public static extern bool CertEnumSystemStore(int dwFlags, nint pvSystemStoreLocationPara, nint pvArg, Delegate pfnEnum);
		/// <summary>
		/// Passing null as pPrevCertContext starts the search; passing the last match continues it
		/// and releases that match.
		/// </summary>
		[DllImport(Crypt, SetLastError = true)] public static extern CERT_CONTEXT* CertFindCertificateInStore(nint hCertStore, int dwCertEncodingType, int dwFindFlags, int dwFindType, nint pvFindPara, CERT_CONTEXT* pPrevCertContext);
		[DllImport(Crypt)] public static extern void CertFreeCertificateChain(nint pChainContext);
		[DllImport(Crypt)] public static extern int CertFreeCertificateContext(CERT_CONTEXT* pCertContext);
		/// <summary>
		/// pvData zero asks only for the size in pcbData; a second call with a buffer of that size
		/// reads the property.
		/// </summary>
		[DllImport(Crypt, SetLastError = true)] public static extern bool CertGetCertificateContextProperty(CERT_CONTEXT* pCertContext, int dwPropId, nint pvData, ref int pcbData);
		/// <summary>dwPropId, dwFlags and the property data (a key container name) as the wrapper passes them.</summary>
		[DllImport(Crypt, CharSet = CharSet.Unicode, SetLastError = true)] public static extern bool CertSetCertificateContextProperty(nint pCertContext, uint dwPropId, uint dwFlags, char[] pvData);
		/// <summary>
		/// pfCallerFreeProvOrNCryptKey tells whether the caller must release the returned handle;
		/// pdwKeySpec tells whether it is a CryptoAPI or a CNG key.
		/// </summary>
		[DllImport(Crypt, SetLastError = true)] public static extern bool CryptAcquireCertificatePrivateKey(CERT_CONTEXT* pCert, int dwFlags, void* pvParameters, ref nint phCryptProvOrNCryptKey, ref int pdwKeySpec, ref bool pfCallerFreeProvOrNCryptKey);
		/// <summary>
		/// Called first with pbData zero so that cbData receives the PFX size, then again with a
		/// buffer of that size.
		/// </summary>
		[DllImport(Crypt, CharSet = CharSet.Unicode, SetLastError = true)] public static extern bool PFXExportCertStore(nint hStore, CRYPT_BLOB* pPFX, string szPassword, void* pvReserved, uint dwFlags);

		/// <summary>
		/// These private imports take the structure type and store provider as IntPtr, because the
		/// native parameter is a string pointer that may also hold a small predefined number.
		/// </summary>
		[DllImport(Crypt, EntryPoint = "CryptDecodeObject", SetLastError = true)] private static extern bool DecodeObject(int dwCertEncodingType, IntPtr lpszStructType, byte[] pbEncoded, int cbEncoded, int dwFlags, byte[] pvStructInfo, ref int pcbStructInfo);
		[DllImport(Crypt, EntryPoint = "CertOpenStore", CharSet = CharSet.Unicode, SetLastError = true)] private static extern nint OpenStore(IntPtr lpszStoreProvider, int dwEncodingType, nint hCryptProv, int dwFlags, string pvPara);
		[DllImport(Crypt, EntryPoint = "CertOpenStore", SetLastError = true)] private static extern nint OpenStore(IntPtr lpszStoreProvider, int dwEncodingType, nint hCryptProv, int dwFlags, ref CRYPT_BLOB pvPara);
		[DllImport(Crypt, EntryPoint = "CryptFindOIDInfo")] private static extern IntPtr FindOidInfo(uint dwKeyType, byte[] pvKey, int dwGroupId);

		/// <summary>The structure type is one of the predefined numbers, passed where the call takes a name.</summary>
		public static bool CryptDecodeObject(int dwCertEncodingType, int lpszStructType, byte[] pbEncoded, int cbEncoded, int dwFlags, byte[] pvStructInfo, ref int pcbStructInfo) {
			// new IntPtr turns the number into the pointer value the native call compares against
			// its predefined types.
			return DecodeObject(dwCertEncodingType, new IntPtr(lpszStructType), pbEncoded, cbEncoded, dwFlags, pvStructInfo, ref pcbStructInfo);
		}

		public static nint CertOpenStore(int lpszStoreProvider, int dwEncodingType, nint hCryptProv, int dwFlags, string pvPara) {
			// pvPara is marshalled as a Unicode string, as the store providers that take a name
			// expect.
			return OpenStore(new IntPtr(lpszStoreProvider), dwEncodingType, hCryptProv, dwFlags, pvPara);
		}

		public static nint CertOpenStore(int lpszStoreProvider, int dwEncodingType, nint hCryptProv, int dwFlags, CRYPT_BLOB pvPara) {
			// The blob arrives by value and is passed by reference from this copy, so the native
			// side reads its count and address.
			return OpenStore(new IntPtr(lpszStoreProvider), dwEncodingType, hCryptProv, dwFlags, ref pvPara);
		}

		/// <summary>The name of the OID information found (its pwszName), or null.</summary>
		public static string CryptFindOIDInfoReturnString(uint dwKeyType, byte[] pvKey, int dwGroupId) {
			// FindOidInfo returns a pointer to a structure owned by crypt32, which must not be
			// freed.
			IntPtr info = FindOidInfo(dwKeyType, pvKey, dwGroupId);
			if (info == IntPtr.Zero) return null;
			// pwszName follows the 4-byte cbSize and the pszOID pointer. Padding puts it two
			// pointer sizes in: 8 bytes on 32-bit, 16 bytes on 64-bit.
			return Marshal.PtrToStringUni(Marshal.ReadIntPtr(info, IntPtr.Size * 2));
		}
	}

	/// <summary>Process helpers: native memory, the last error and its text, the performance counter, QoS flows (qWAVE).</summary>
	internal static class ExternalUtilities {
		/// <summary>
		/// qWAVE values: traffic type 0 is best effort, flag 2 asks for a non-adaptive flow, and
		/// operation 2 sets the outgoing DSCP value.
		/// </summary>
		private const int QOSTrafficTypeBestEffort = 0, QOSNonAdaptiveFlow = 2, QOSSetOutgoingDSCPValue = 2;

		[StructLayout(LayoutKind.Sequential)]
		private struct QOS_VERSION {
			/// <summary>
			/// QOSCreateHandle takes version 1.0.
			/// </summary>
			public ushort MajorVersion;
			public ushort MinorVersion;
		}

		[DllImport("kernel32.dll")] private static extern void SetLastError(int error);
		[DllImport("kernel32.dll")] private static extern bool QueryPerformanceCounter(ref long count);
		[DllImport("kernel32.dll")] private static extern bool QueryPerformanceFrequency(ref long frequency);
		[DllImport("qwave.dll", SetLastError = true)] private static extern bool QOSCreateHandle(ref QOS_VERSION version, out IntPtr handle);
		[DllImport("qwave.dll", SetLastError = true, EntryPoint = "QOSCloseHandle")] private static extern bool CloseQos(IntPtr handle);
		[DllImport("qwave.dll", SetLastError = true)] private static extern bool QOSAddSocketToFlow(IntPtr handle, IntPtr socket, byte[] destination, int trafficType, int flags, ref int flowId);
		[DllImport("qwave.dll", SetLastError = true)] private static extern bool QOSRemoveSocketFromFlow(IntPtr handle, IntPtr socket, int flowId, int flags);
		[DllImport("qwave.dll", SetLastError = true)] private static extern bool QOSSetFlow(IntPtr handle, int flowId, int operation, int size, ref int buffer, int flags, IntPtr overlapped);

		public static nint AllocHGlobal(int size) { return Marshal.AllocHGlobal(size); }

		/// <summary>
		/// The ref parameter is set to zero after freeing, so a second call returns at once and no
		/// block is freed twice.
		/// </summary>
		public static void FreeHGlobal(ref nint memory) {
			if (memory == IntPtr.Zero) return;
			Marshal.FreeHGlobal(memory);
			memory = IntPtr.Zero;
		}

		public static void ClearError() { SetLastError(0); }
		public static int LastError() { return Marshal.GetLastWin32Error(); }
		public static string GetWinError(int code) { return new Win32Exception(code).Message; }
		public static string GetLibraryError() { return GetWinError(LastError()); }

		/// <summary>
		/// A size of 0 returns an empty array without reading the pointer, so a zero pointer is
		/// accepted then; a negative size throws when the array is made.
		/// </summary>
		public static byte[] PtrToByteArray(nint pointer, int size) {
			byte[] bytes = new byte[size];
			if (size > 0) Marshal.Copy(pointer, bytes, 0, size);
			return bytes;
		}

		public static bool PerformanceCounter(ref long count) { return QueryPerformanceCounter(ref count); }
		public static bool PerformanceFrequency(ref long frequency) { return QueryPerformanceFrequency(ref frequency); }
		public static bool QOSCloseHandle(nint handle) { return CloseQos(handle); }

		public static void UpdateQOS(Socket oldSocket, Socket newSocket, ref nint handle, short trafficType, ref int flowId) {
			UpdateQOS(oldSocket, newSocket, null, ref handle, trafficType, ref flowId, 0);
		}

		public static void UpdateQOS(Socket oldSocket, Socket newSocket, EndPoint endPoint, ref nint handle, short trafficType, ref int flowId) {
			UpdateQOS(oldSocket, newSocket, endPoint, ref handle, trafficType, ref flowId, 0);
		}

		/// <summary>
		/// Moves the QoS flow from the old socket to the new one: the handle is made on first use,
		/// the old socket leaves its flow, the new one joins a flow of the traffic type (to the end
		/// point, or its connected peer), and a DSCP value other than 0 is set on the flow.
		/// </summary>
		public static void UpdateQOS(Socket oldSocket, Socket newSocket, EndPoint endPoint, ref nint handle, short trafficType, ref int flowId, int dscp) {
			// The handle is made only when the caller passes zero, and it goes back through the
			// ref argument; the caller keeps it for later calls and closes it with QOSCloseHandle.
			if (handle == IntPtr.Zero) {
				QOS_VERSION version = new QOS_VERSION { MajorVersion = 1, MinorVersion = 0 };
				IntPtr created;
				if (!QOSCreateHandle(ref version, out created)) throw new Win32Exception(Marshal.GetLastWin32Error());
				handle = created;
			}
			// flowId 0 means no flow. The remove result is not checked, and flowId is set to 0
			// either way, so the old socket is treated as out of any flow.
			if (oldSocket != null && flowId != 0) {
				QOSRemoveSocketFromFlow(handle, oldSocket.Handle, flowId, 0);
				flowId = 0;
			}
			// A null new socket only detaches the old one, and no new flow is made.
			if (newSocket == null) return;
			byte[] destination = null;
			if (endPoint != null) {
				// The end point is copied byte by byte into the sockaddr form qWAVE takes; an IPv4
				// end point gives 16 bytes. A null destination lets qWAVE use the socket's
				// connected peer.
				SocketAddress address = endPoint.Serialize();
				destination = new byte[address.Size];
				for (int i = 0; i < address.Size; i++) destination[i] = address[i];
			}
			int flow = 0;
			// trafficType 0 becomes best effort; any other value is passed on unchanged. The flow
			// id qWAVE returns is kept in flowId for the next move.
			if (!QOSAddSocketToFlow(handle, newSocket.Handle, destination, trafficType == 0 ? QOSTrafficTypeBestEffort : trafficType, QOSNonAdaptiveFlow, ref flow)) throw new Win32Exception(Marshal.GetLastWin32Error());
			flowId = flow;
			// dscp itself is passed by reference as the 4-byte buffer; 0 leaves the flow's DSCP as
			// qWAVE set it.
			if (dscp != 0 && !QOSSetFlow(handle, flowId, QOSSetOutgoingDSCPValue, sizeof(int), ref dscp, 0, IntPtr.Zero)) throw new Win32Exception(Marshal.GetLastWin32Error());
		}
	}

	/// <summary>System error text and code, the system time and its file time, the Windows version.</summary>
	internal static class SystemUtilities {
		[DllImport("kernel32.dll", EntryPoint = "GetSystemTime")] private static extern void GetSystemTime(ref SYSTEMTIME time);
		[DllImport("kernel32.dll", EntryPoint = "SystemTimeToFileTime", SetLastError = true)] private static extern bool ToFileTime(ref SYSTEMTIME time, ref MYFILETIME fileTime);

		public static string GetSystemError() { return new Win32Exception(LastSystemError()).Message; }
		public static int LastSystemError() { return Marshal.GetLastWin32Error(); }

		/// <summary>
		/// GetSystemTime has no failure result, so this always returns true.
		/// </summary>
		public static bool SystemTime(ref SYSTEMTIME time) {
			GetSystemTime(ref time);
			return true;
		}

		public static bool SystemTimeToFiletime(ref SYSTEMTIME time, ref MYFILETIME fileTime) { return ToFileTime(ref time, ref fileTime); }

		/// <summary>The Windows NT major version (0 on another platform).</summary>
		public static int Win32NTVersion() {
			// On any platform other than Win32NT, such as Unix under Mono, this gives 0.
			return Environment.OSVersion.Platform == PlatformID.Win32NT ? Environment.OSVersion.Version.Major : 0;
		}

		/// <summary>A server edition: the product type in the registry is not WinNT.</summary>
		public static bool IsServerOS() {
			if (Environment.OSVersion.Platform != PlatformID.Win32NT) return false;
			// If the value is missing, "WinNT" is used, so such a machine counts as a workstation;
			// if the key is missing, GetValue gives null and the method returns false. Values such
			// as ServerNT or LanmanNT give true.
			object type = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\ProductOptions", "ProductType", "WinNT");
			return type != null && !"WinNT".Equals(type.ToString(), StringComparison.OrdinalIgnoreCase);
		}
	}

	/// <summary>
	/// Native memory a CRYPT_BLOB points into: Allocate sizes it, GetBlob gives the blob,
	/// EncodeName puts an X.500 name in it (CertStrToName).
	/// </summary>
	internal sealed class CryptBlobBuffer {
		/// <summary>
		/// X509_ASN_ENCODING and CERT_X500_NAME_STR, as CertStrToName takes them.
		/// </summary>
		private const int X509AsnEncoding = 1, CertX500NameStr = 3;
		private IntPtr memory = IntPtr.Zero;
		private int size;

		[DllImport("crypt32.dll", CharSet = CharSet.Unicode, SetLastError = true, EntryPoint = "CertStrToNameW")]
		private static extern bool CertStrToName(int encoding, string name, int type, IntPtr reserved, IntPtr encoded, ref int encodedSize, IntPtr error);

		/// <summary>
		/// The finalizer frees the memory if the owner never reallocated it; since the class has no
		/// Dispose, the block lives until collection.
		/// </summary>
		~CryptBlobBuffer() { Free(); }

		/// <summary>
		/// Any earlier block is freed first, so the buffer owns at most one allocation, and a blob
		/// taken from GetBlob before this call points at freed memory.
		/// </summary>
		public void Allocate(int count) {
			Free();
			memory = Marshal.AllocHGlobal(count);
			size = count;
		}

		public CRYPT_BLOB GetBlob() { return new CRYPT_BLOB { cbData = size, pbData = memory }; }

		public void EncodeName(string name) {
			// The first call passes no output buffer and only sets count to the encoded size; the
			// second call writes the name into a block of that size.
			int count = 0;
			if (!CertStrToName(X509AsnEncoding, name, CertX500NameStr, IntPtr.Zero, IntPtr.Zero, ref count, IntPtr.Zero)) throw new Win32Exception(Marshal.GetLastWin32Error());
			Allocate(count);
			if (!CertStrToName(X509AsnEncoding, name, CertX500NameStr, IntPtr.Zero, memory, ref count, IntPtr.Zero)) throw new Win32Exception(Marshal.GetLastWin32Error());
			// The second call may report fewer bytes than the first, so size is set to the count
			// actually written, and GetBlob's cbData covers only the encoded name.
			size = count;
		}

		private void Free() {
			// Zero means nothing is held, so Free is a no-op both when called again and when the
			// finalizer runs after an explicit reallocation.
			if (memory == IntPtr.Zero) return;
			Marshal.FreeHGlobal(memory);
			memory = IntPtr.Zero;
			size = 0;
		}
	}
}
