/*
 * Declares Win32 interop types for CryptoAPI certificates, key blobs and message signing, and for
 * Remote Access Service dial options, credentials and addresses. Structs use sequential layout
 * with explicit packing, so field order, types and packing must match the native definitions
 * exactly. Reordering or retyping one field shifts every later offset that native code reads.
 * Count and pointer fields come in pairs that native code reads together. All types are internal,
 * and EditorBrowsable(Never) hides them from editor completion.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace nsoftware.Sys.Internal.Public
{
	/// <summary>
	/// Header that precedes a CryptoAPI key blob: bType gives the blob kind, bVersion its format
	/// version, and aiKeyAlg the key algorithm id. The reserved field keeps the header at 8 bytes
	/// (1+1+2+4).
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Unicode)]
	internal struct BLOBHEADER
	{
		internal byte bType;
		internal byte bVersion;
		internal short reserved;
		internal int aiKeyAlg;
	}

	//Certificates

	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_CHAIN_POLICY_STATUS
	{
			/// <summary>
			/// By Win32 convention, cbSize holds this structure's byte size and is set before the
			/// struct is handed to native code.
			/// </summary>
			public int cbSize;
			public uint dwError;
			/// <summary>
			/// lChainIndex and lElementIndex locate the chain and the certificate element that
			/// dwError refers to.
			/// </summary>
			public uint lChainIndex;
			public uint lElementIndex;
			public void* pvExtraPolicyStatus;
	}

	/// <summary>
	/// Native certificate context: pbCertEncoded points to cbCertEncoded bytes of encoded
	/// certificate, pCertInfo to the decoded fields, and hCertStore to the owning store.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_CONTEXT
	{
			public int dwCertEncodingType;
			public byte* pbCertEncoded;
			public uint cbCertEncoded;
			[MarshalAs(UnmanagedType.Struct)] public CERT_INFO* pCertInfo;
			public void* hCertStore;
	}

	/// <summary>
	/// One certificate extension: pszObjId is zero-terminated single-byte OID text, fCritical marks
	/// an extension that a verifier must understand, and Value holds the encoded content.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_EXTENSION
	{
			public byte* pszObjId;
			public bool fCritical;
			public CRYPT_BLOB Value;
	}

	/// <summary>
	/// Decoded certificate fields. NotBefore and NotAfter bound the validity period, and
	/// rgExtension points to an array of cExtension CERT_EXTENSION entries.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_INFO
	{
			public uint dwVersion;
			public CRYPT_BLOB SerialNumber;
			public CRYPT_ALGORITHM_IDENTIFIER SignatureAlgorithm;
			public CRYPT_BLOB Issuer;
			public MYFILETIME NotBefore;
			public MYFILETIME NotAfter;
			public CRYPT_BLOB Subject;
			public CERT_PUBLIC_KEY_INFO SubjectPublicKeyInfo;
			/// <summary>
			/// The unique ids are bit strings, so each one's cUnusedBits says how many trailing
			/// bits of its last byte to ignore.
			/// </summary>
			public CRYPT_BIT_BLOB IssuerUniqueId;
			public CRYPT_BIT_BLOB SubjectUniqueId;
			public uint cExtension;
			[MarshalAs(UnmanagedType.Struct)] public CERT_EXTENSION* rgExtension;
	}

	/// <summary>
	/// Subject public key: the algorithm identifier, followed by the key itself as a bit string.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_PUBLIC_KEY_INFO
	{
			public CRYPT_ALGORITHM_IDENTIFIER Algorithm;
			public CRYPT_BIT_BLOB PublicKey;
	}

	/// <summary>
	/// Body of a certificate request: subject name, public key, and cAttribute attributes stored at
	/// rgAttribute.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_REQUEST_INFO
	{
			public int dwVersion;
			public CRYPT_BLOB Subject;
			public CERT_PUBLIC_KEY_INFO SubjectPublicKeyInfo;
			public int cAttribute;
			public void* rgAttribute;
	}

	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal unsafe struct CERT_TRUST_STATUS
	{
		/// <summary>
		/// Bit masks of trust errors and informational flags for a chain or a single element.
		/// </summary>
		public int dwErrorStatus;
		public int dwInfoStatus;
	}

//Crypto: info about the hash, signature, and message

	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal unsafe struct CRYPT_ALGORITHM_IDENTIFIER
	{
			/// <summary>
			/// Being a byte pointer, pszObjId is read as zero-terminated single-byte OID text;
			/// Parameters holds the algorithm's encoded parameters.
			/// </summary>
			public byte* pszObjId;
			public CRYPT_BLOB Parameters;
	}

	/// <summary>
	/// Bit string of cbData bytes at pbData; cUnusedBits counts unused low bits in the last byte,
	/// so 3 bytes with 4 unused hold 20 bits. With Pack=8 on 64-bit, pbData sits at offset 8 and
	/// the struct takes 24 bytes; on 32-bit it takes 12.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal unsafe struct CRYPT_BIT_BLOB
	{
			public int cbData;
			public byte* pbData;
			public int cUnusedBits;
	}

	/// <summary>
	/// Length-prefixed byte buffer: cbData bytes at pbData. On 64-bit, Pack=8 puts pbData at offset
	/// 8 in a 16-byte struct; on 32-bit it sits at offset 4 in 8 bytes.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal struct CRYPT_BLOB
	{
			public int cbData;
			public IntPtr pbData;
	}


	/// <summary>
	/// Signing options. Each count gives the length of the array after it, such as cMsgCert entries
	/// of certificate pointers in rgpMsgCert. cbSize holds this struct's byte size.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal unsafe struct CRYPT_SIGN_MESSAGE_PARA
	{
		public int cbSize;
		public int dwMsgEncodingType;
		/// <summary>
		/// pSigningCert is the certificate whose key signs, and HashAlgorithm chooses the digest.
		/// </summary>
		public CERT_CONTEXT* pSigningCert;
		public CRYPT_ALGORITHM_IDENTIFIER HashAlgorithm;
		public void* pvHashAuxInfo;
		public int cMsgCert;
		public CERT_CONTEXT** rgpMsgCert;
		public int cMsgCrl;
		public void** rgpMsgCrl;
		public int cAuthAttr;
		public void* rgAuthAttr;
		public int cUnauthAttr;
		public void* rgUnauthAttr;
		public int dwFlags;
		public int dwInnerContentType;
	}

	/// <summary>
	/// Verification options. pfnGetSignerCertificate is a delegate marshaled as a native function
	/// pointer, so the delegate must stay alive while native code may call it. pvGetArg is handed
	/// back to that callback.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal unsafe struct CRYPT_VERIFY_MESSAGE_PARA
	{
			public int cbSize;
			public int dwMsgAndCertEncodingType;
			public IntPtr hCryptProv;
			public SystemCrypto.CryptGetSignerCertificateCallbackDelegate pfnGetSignerCertificate;
			public IntPtr pvGetArg;
	}			
//remote access service

	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum EncryptionTypes : int
	{
		/// <summary>
		/// Encryption requirement levels numbered 0 to 3, with no Flags attribute, so exactly one
		/// level is chosen rather than combined.
		/// </summary>
		ET_None = 0x00,
		ET_Require = 0x01,
		ET_RequireMax = 0x02,
		ET_Optional = 0x03,
	}

	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum EntryFramingProtocols : int
	{
		/// <summary>
		/// Framing protocol bits, each a distinct power of two.
		/// </summary>
		RASFP_Ppp = 0x00000001,
		RASFP_Slip = 0x00000002,
		RASFP_Ras = 0x00000004,
	}

	/// <summary>
	/// Phone book entry option bits; each is a separate power of two, so options combine with |.
	/// For example, RASEO_SpecificIpAddr | RASEO_SpecificNameServers gives 0x6.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum EntryOptions : int
	{
		RASEO_UseCountryAndAreaCodes = 0x00000001,
		RASEO_SpecificIpAddr = 0x00000002,
		RASEO_SpecificNameServers = 0x00000004,
		RASEO_IpHeaderCompression = 0x00000008,
		RASEO_RemoteDefaultGateway = 0x00000010,
		RASEO_DisableLcpExtensions = 0x00000020,
		RASEO_TerminalBeforeDial = 0x00000040,
		RASEO_TerminalAfterDial = 0x00000080,
		RASEO_ModemLights = 0x00000100,
		RASEO_SwCompression = 0x00000200,
		RASEO_RequireEncryptedPw = 0x00000400,
		RASEO_RequireMsEncryptedPw = 0x00000800,
		RASEO_RequireDataEncryption = 0x00001000,
		RASEO_NetworkLogon = 0x00002000,
		RASEO_UseLogonCredentials = 0x00004000,
		RASEO_PromoteAlternates = 0x00008000,
		RASEO_SecureLocalFiles = 0x00010000,
	}

	/// <summary>
	/// Network protocol bits for an entry, combined with |; RASNP_Ipx | RASNP_Ip gives 0x6.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum EntryProtocols : int
	{
		RASNP_NetBEUI = 0x00000001,
		RASNP_Ipx = 0x00000002,
		RASNP_Ip = 0x00000004,
	}

	/// <summary>
	/// Entry kinds numbered 1 to 4. These are single values, not bits: 1 | 2 would equal
	/// RASET_Direct.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum EntryTypes : int
	{
		RASET_Phone = 1,
		RASET_Vpn = 2,
		RASET_Direct = 3,
		RASET_Internet = 4,
	}

	/// <summary>
	/// Data1, Data2 and Data3 take 4, 2 and 2 bytes, in that order, ahead of Data8.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal struct GUID
	{
		public int Data1;
		public short Data2;
		public short Data3;
		public GUIDData Data8;
	}
	/// <summary>
	/// A 64-bit locally unique id split into two 32-bit halves, low half first.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal struct LUID
	{
		private int LowPart;
		private int HighPart;
	}
	/// <summary>
	/// A 64-bit FILETIME tick count split in two. The full value is ((ulong)dwHighDateTime &lt;&lt;
	/// 32) | dwLowDateTime, so high 1 and low 0 give 4294967296.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal struct MYFILETIME
	{
		public uint dwLowDateTime;
		public uint dwHighDateTime;
	}

	/// <summary>
	/// Dial dialog settings: dwSize holds the struct's byte size, xDlg and yDlg place the dialog,
	/// and dwError receives an error code.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal struct MY_RASDIALDLG
	{
		public int dwSize;
		public int hwndOwnder;
		public int dwFlags;
		public int xDlg;
		public int yDlg;
		public int dwSubEntry;
		public int dwError;
		public IntPtr reserved1;
		public IntPtr reserved2;
	}

	/// <summary>
	/// NetBIOS node type bits, each a distinct power of two.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum NodeTypes : int
	{
		BROADCAST_NODETYPE = 0x00000001,
		PEER_TO_PEER_NODETYPE = 0x00000002,
		MIXED_NODETYPE = 0x00000004,
		HYBRID_NODETYPE = 0x00000008,
	}

	/// <summary>
	/// Marks which credential fields are valid; RASCM_UserName | RASCM_Password gives 0x3.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum RASCREDMASK : int
	{
		RASCM_UserName	= 0x00000001,
		RASCM_Password	= 0x00000002,
		RASCM_Domain	= 0x00000004,
	}

	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)]
	internal struct RASIPADDR
	{
		public byte Octet1;
		public byte Octet2;
		public byte Octet3;
		public byte Octet4;
	}


	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum RASNOTIFICATION : int
	{
		RASCN_Connection = 0x00000001,
		RASCN_Disconnection = 0x00000002,
		RASCN_BandwidthAdded = 0x00000004,
		RASCN_BandwidthRemoved = 0x00000008,
		/// <summary>
		/// RASCN_All ORs the four bits, 0x1 | 0x2 | 0x4 | 0x8 = 0xF. Any new notification bit must
		/// also be added here to be included.
		/// </summary>
		RASCN_All = RASCN_Connection | RASCN_Disconnection | RASCN_BandwidthAdded | RASCN_BandwidthRemoved,
	}

	/// <summary>
	/// Option bits, each a separate power of two from 0x1 to 0x2000, combined with |.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal enum RDEOptions : int
	{
		RDEOPT_UsePrefixSuffix = 0x00000001,
		RDEOPT_PausedStates = 0x00000002,
		RDEOPT_IgnoreModemSpeaker = 0x00000004,
		RDEOPT_SetModemSpeaker = 0x00000008,
		RDEOPT_IgnoreSoftwareCompression = 0x00000010,
		RDEOPT_SetSoftwareCompression = 0x00000020,
		RDEOPT_DisableConnectedUI = 0x00000040,
		RDEOPT_DisableReconnectUI = 0x00000080,
		RDEOPT_DisableReconnect = 0x00000100,
		RDEOPT_NoUser = 0x00000200,
		RDEOPT_PauseOnScript = 0x00000400,
		RDEOPT_Router = 0x00000800,
		RDEOPT_CustomDial = 0x00001000,
		RDEOPT_UseCustomScripting = 0x00002000,
	}
	/// <summary>
	/// Follows BLOBHEADER in an RSA public key blob. bitlen is the modulus length in bits, so 2048
	/// means a 256-byte modulus, and pubexp is the public exponent.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Unicode)] 
	internal struct RSAPUBKEY
	{
		public int magic;
		public int bitlen;
		public int pubexp;
	}
	/// <summary>
	/// Callback during RAS dialing that receives the message, the current connection state and an
	/// error code; all parameters are input-only.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	internal delegate void RasDialFunc([InAttribute()] int unMsg, [InAttribute()] int rasconnstate, [InAttribute()] int dwError);	
}
