namespace nsoftware.Sys.Internal.Public {
using System;

using System.ComponentModel;
/// <summary>
/// Hidden from editor completion because this class is plumbing for the connector's secure-channel
/// code rather than public surface.
/// </summary>
[EditorBrowsable(EditorBrowsableState.Never)]
sealed class WinSSL {
    public WinSSL() {}

    /// <summary>
    /// Signature must match the native system-store enumeration callback, since the delegate is
    /// marshalled to unmanaged code; the caller has to keep the delegate instance alive for the
    /// whole enumeration or the garbage collector may collect it while native code still calls it.
    /// </summary>
    public delegate bool StoreEnumCallbackDelegate(
        nint pvSystemStore,
        uint dwFlags,
        nint pStoreInfo,
        nint pvReserved,
        nint pArg);

    // ASC = Accept Security Context

	public const int ASC_REQ_DELEGATE = 0x000000001;
	/// <summary>
	/// These are single-bit flags meant to be OR'ed together, so each value must stay a distinct
	/// power of two.
	/// </summary>
	public const int ASC_REQ_MUTUAL_AUTH = 0x000000002;
	public const int ASC_REQ_REPLAY_DETECT = 0x000000004;
	public const int ASC_REQ_SEQUENCE_DETECT = 0x000000008;
	public const int ASC_REQ_CONFIDENTIALITY = 0x000000010;
	public const int ASC_REQ_USE_SESSION_KEY = 0x000000020;
	public const int ASC_REQ_ALLOCATE_MEMORY = 0x000000100;
	public const int ASC_REQ_USE_DCE_STYLE = 0x000000200;
	public const int ASC_REQ_DATAGRAM = 0x000000400;
	public const int ASC_REQ_CONNECTION = 0x000000800;
	public const int ASC_REQ_EXTENDED_ERROR = 0x000008000;
	public const int ASC_REQ_STREAM = 0x000010000;
	public const int ASC_REQ_INTEGRITY = 0x000020000;

	//DotCrypt Constants //
	// --------------------------//
    
	// Key Types //
	// ----------------------//
	public const int AT_KEYEXCHANGE = 1;
	/// <summary>
	/// Key spec values as returned through pdwKeySpec by CryptAcquireCertificatePrivateKey.
	/// </summary>
	public const int AT_SIGNATURE = 2;

    #region CertCloseStore

	//Certificate Storemanagement
	//Win32 Certificate Store Methods
	//----------------------
    // This function closes a Windows version 2.0 certificate store handle.
    public static bool CertCloseStore(
        nint hCertStore,
        int dwFlags
        )
    {
        // Returns false on failure; the cause is then available through the last-error wrappers in
        // NSSystem or RtlLib.
        return GoogleSheets.NativeMethods.CertCloseStore(hCertStore, dwFlags);
    }
    #endregion

    #region CertCreateCertificateContext

    //Win32 Native Certificate Methods
	//------------
    // This function creates a certificate context from an encoded certificate.
    public static nint CertCreateCertificateContext(
        int dwCertEncodingType,
        byte[] pbCertEncoded,
        int cbCertEncoded
        )
    {
        // cbCertEncoded must not exceed pbCertEncoded.Length, because the native side reads that
        // many bytes. A zero return means failure, and a non-zero context must later be released
        // with CertFreeCertificateContext.
        return GoogleSheets.NativeMethods.CertCreateCertificateContext(dwCertEncodingType, pbCertEncoded, cbCertEncoded);
    }
    #endregion

    #region CertDecodeObject
    //This function is used to decode encoded certificate structures
    public static bool CryptDecodeObject(
        int dwCertEncodingType,
        int lpszStructType,
        byte[] pbEncoded,
        int cbEncoded,
        int dwFlags,
        byte[] pvStructInfo,
        ref int pcbStructInfo
        )
    {
        // Typical use is two calls: first with pvStructInfo null to read the required size into
        // pcbStructInfo, then again with a buffer of that size.
        return GoogleSheets.NativeMethods.CryptDecodeObject(dwCertEncodingType, lpszStructType, pbEncoded, cbEncoded, dwFlags, pvStructInfo, ref pcbStructInfo);
    }
    #endregion

    #region CertAddCertificateContextToStore
    //This function adds a copy of a certificate context to a certificate store.
    public static unsafe bool CertAddCertificateContextToStore(
        nint hCertStore,
        nint pCertContext,
        int dwAddDisposition
        )
    {
        // The last argument is null, so no copy of the added context is returned; the caller keeps
        // ownership of pCertContext and must free it itself.
        return GoogleSheets.NativeMethods.CertAddCertificateContextToStore(hCertStore, (CERT_CONTEXT*)pCertContext, dwAddDisposition, null);
    }
    #endregion

    #region CertDeleteCertificateFromStore
    //This function deletes a certificate context from its certificate store.
    public static bool CertDeleteCertificateFromStore(
        nint CertContext
        )
    {
        // This call consumes the passed context, even when it fails, so it must not be freed again
        // afterwards.
        return GoogleSheets.NativeMethods.CertDeleteCertificateFromStore(CertContext);
    }
    #endregion

    #region CertDuplicateCertificateContext

    //This function creates a duplicate certificate context by
    //increasing the reference count on an existing context
    public static unsafe nint CertDuplicateCertificateContext(
        nint certContext
        )
    {
        // The returned pointer is the same context with one more reference, so each duplicate
        // needs its own CertFreeCertificateContext.
        return (nint)GoogleSheets.NativeMethods.CertDuplicateCertificateContext((CERT_CONTEXT*)certContext);
    }
    #endregion

    #region CertEnumSystemStore

    //This loops through all the available system stores and calls the call-back method
    //	for each pass.
    public static bool CertEnumSystemStore(
        int dwFlags,
        nint pvSystemStoreLocationPara,
        nint pvArg,
        StoreEnumCallbackDelegate pfnEnum
        )
    {
        // pfnEnum is invoked synchronously during this call; returning false from it stops the
        // enumeration.
        return GoogleSheets.NativeMethods.CertEnumSystemStore(dwFlags, pvSystemStoreLocationPara, pvArg, pfnEnum);
    }
    #endregion

    #region CertFindCertificateInStore
    //This function finds the first/next certificate context in a certificate store
    public static unsafe nint CertFindCertificateInStore(
        nint hCertStore,
        int dwCertEncodingType,
        int dwFindFlags,
        int dwFindType,
        nint pvFindPara,
        nint pPrevCertContext
        )
    {
        // pPrevCertContext is consumed by the search, so pass zero to start and the previous
        // result to continue, and don't free it separately. A zero return means no further match.
        return (nint)GoogleSheets.NativeMethods.CertFindCertificateInStore(hCertStore, dwCertEncodingType, dwFindFlags, dwFindType, pvFindPara, (CERT_CONTEXT*)pPrevCertContext);
    }
    #endregion

    //This function frees a certificate chain.
    #region CertFreeCertificateChain
    //This function frees a certificate chain, as returned by the
    // CertGetCertificateChain function.
    public static void CertFreeCertificateChain(
        nint pChainContext
        )
    {
        // Only chain contexts obtained from the chain-building API belong here, and each one must
        // be freed exactly once.
        GoogleSheets.NativeMethods.CertFreeCertificateChain(pChainContext);
    }
    #endregion

    #region CertFreeCertificateContext

    //This function frees a certificate context by decreasing its reference count.
    //When the reference count goes to zero, the context is freed.
    public static unsafe int CertFreeCertificateContext(
        nint certContext)
    {
        // Releases one reference; calls must balance the creations and duplications, otherwise the
        // context is leaked or freed early.
        return GoogleSheets.NativeMethods.CertFreeCertificateContext((CERT_CONTEXT*)certContext);
    }
    #endregion

    #region CertGetCertificateContextProperty

    //This function retrieves a property of the defined certificate context.
    public static unsafe bool CertGetCertificateContextProperty(
        nint pCertContext,
        int dwPropId,
        nint pvData,
        ref int pcbData)
    {
        // With pvData zero, only the required size is written to pcbData, so callers usually call
        // twice to size and then fill a buffer.
        return GoogleSheets.NativeMethods.CertGetCertificateContextProperty((CERT_CONTEXT*)pCertContext, dwPropId, pvData, ref pcbData);
    }
    #endregion

	#region CertOpenStore
    //New certificate store methods
    //---------
    // This function opens a certificate store by using a specified store provider type.
    public static nint CertOpenStore(
        int lpszStoreProvider,
        int dwEncodingType,
        nint hCryptProv,
        int dwFlags,
        string pvPara
        )
    {
        // lpszStoreProvider takes a small integer such as CERT_STORE_PROV_MEMORY in place of a
        // provider string; a zero return means failure.
        return GoogleSheets.NativeMethods.CertOpenStore(lpszStoreProvider, dwEncodingType, hCryptProv, dwFlags, pvPara);
    }

    /// <summary>
    /// Overload for providers whose parameter is a blob, such as the PKCS7 provider over in-memory
    /// data.
    /// </summary>
    public static nint CertOpenStore(
        int lpszStoreProvider,
        int dwEncodingType,
        nint hCryptProv,
        int dwFlags,
        CRYPT_BLOB pvPara
        )
    {
        return GoogleSheets.NativeMethods.CertOpenStore(lpszStoreProvider, dwEncodingType, hCryptProv, dwFlags, pvPara);
    }

    #endregion

    #region CertSetCertificateContextProperty

    //This function persists a property in a certificate context.
    //The CertSetCertificateContextProperty function persists
    //a property for a certificate context.
    public static bool CertSetCertificateContextProperty(
        nint storeCertificate,
        uint provType,
        uint keyFlags,
        char[] wszContainer)
    {
        // The key-provider parameters are passed straight through to the native import, which
        // links the certificate to the named key container.
        return GoogleSheets.NativeMethods.CertSetCertificateContextProperty(storeCertificate, provType, keyFlags, wszContainer);
    }
    #endregion //unmanaged CertSetCertificateContextProperty

    #region CryptAcquireCertificatePrivateKey
    //This function obtains the private key for a certificate.
    public static unsafe bool CryptAcquireCertificatePrivateKey(
        nint pCert,
        int dwFlags,
        ref nint hCryptProv,
        ref int pdwKeySpec,
        ref bool pfCallerFreeProv)
    {
        // When pfCallerFreeProv comes back true, the caller owns hCryptProv and must release it;
        // when false, the handle belongs to the certificate and must not be released.
        return GoogleSheets.NativeMethods.CryptAcquireCertificatePrivateKey((CERT_CONTEXT*)pCert, dwFlags, null, ref hCryptProv, ref pdwKeySpec, ref pfCallerFreeProv);
    }
    #endregion

    #region CryptFindOID
    //This function retrieves the first
    //predefined cryptographic object identifier (OID) information structure
    //that matches the specified key type and value.
    public static string CryptFindOIDInfoReturnString(
        uint dwKeyType,
        byte[] pvKey,
        int dwGroupId)
    {
        // Returns the name of the first matching OID entry; dwGroupId limits which group is
        // searched.
        return GoogleSheets.NativeMethods.CryptFindOIDInfoReturnString(dwKeyType, pvKey, dwGroupId);
    }
    #endregion

    #region PFXExportCertStore
    //This function exports the data from a personal information exchange certificate
    //store to a blob, subject to the semantics of the specified parameter.
    public static unsafe bool
        PFXExportCertStore(
        nint hCertStore,
        CRYPT_BLOB blob,
        string password,
        uint flags)
    {
        // The blob is passed by value and its address taken, so any size written back by the
        // native call lands in the local copy and is never seen by the caller. Its data pointer
        // has to already point to a buffer big enough for the export.
        return GoogleSheets.NativeMethods.PFXExportCertStore(hCertStore, &blob, password, null, flags);
    }
    #endregion //unmanaged PFXExportCertStore

	/// <summary>
	/// Find types are built as (compare function &lt;&lt; 16) | info flag. For example,
	/// CERT_FIND_SUBJECT_STR_W = (8 &lt;&lt; 16) | 7 = 0x80007.
	/// </summary>
	public const int CERT_COMPARE_SHIFT = 16;
	public const int CERT_COMPARE_ANY = 0;
	public const int CERT_COMPARE_NAME = 2;
	public const int CERT_COMPARE_NAME_STR_A = 7;
	public const int CERT_COMPARE_NAME_STR_W = 8;
	//FindType
	public const int CERT_FIND_ANY = 0;
	/// <summary>
	/// (2 &lt;&lt; 16) | 7 = 0x20007.
	/// </summary>
	public const int CERT_FIND_SUBJECT_NAME =
		(CERT_COMPARE_NAME << CERT_COMPARE_SHIFT) | 
		CERT_INFO_SUBJECT_FLAG;
	/// <summary>
	/// (7 &lt;&lt; 16) | 7 = 0x70007.
	/// </summary>
	public const int CERT_FIND_SUBJECT_STR_A =
		(CERT_COMPARE_NAME_STR_A << CERT_COMPARE_SHIFT) | 
		CERT_INFO_SUBJECT_FLAG;
	/// <summary>
	/// (8 &lt;&lt; 16) | 7 = 0x80007; wide-string form, matching .NET string marshalling.
	/// </summary>
	public const int CERT_FIND_SUBJECT_STR_W =
		(CERT_COMPARE_NAME_STR_W << CERT_COMPARE_SHIFT) | 
		CERT_INFO_SUBJECT_FLAG;
	//Find Flags
	public const int CERT_INFO_SUBJECT_FLAG = 7;
	//Property ID's
	public const int CERT_KEY_PROV_INFO_PROP_ID = 2;
	/// <summary>
	/// Property ids are passed as dwPropId to CertGetCertificateContextProperty.
	/// </summary>
	public const int CERT_KEY_SPEC_PROP_ID = 6;
	public const int CERT_FRIENDLY_NAME_PROP_ID = 11;

	/// <summary>
	/// Disposition values for dwAddDisposition; they are an enumeration, not bit flags, so they
	/// must not be combined.
	/// </summary>
	public const int CERT_STORE_ADD_NEW = 1;
	public const int CERT_STORE_ADD_USE_EXISTING = 2;
	public const int CERT_STORE_ADD_REPLACE_EXISTING = 3;
	public const int CERT_STORE_ADD_ALWAYS = 4;
	public const int CERT_STORE_ADD_REPLACE_EXISTING_INHERIT_PROPERTIES = 5;
	public const int CERT_STORE_ADD_NEWER = 6;
	public const int CERT_STORE_ADD_NEWER_INHERIT_PROPERTIES = 7;
	/// <summary>
	/// Provider ids passed as lpszStoreProvider to CertOpenStore.
	/// </summary>
	public const int CERT_STORE_PROV_MSG = 1;
	public const int CERT_STORE_PROV_MEMORY = 2;
	public const int CERT_STORE_PROV_FILE = 3;
	public const int CERT_STORE_PROV_REG = 4;
	public const int CERT_STORE_PROV_PKCS7 = 5;
	public const int CERT_V1 = 0;
	public const int CERT_V2 = 1;
	public const int CERT_V3 = 2;
	/// <summary>
	/// Flags for dwFlags of CryptAcquireCertificatePrivateKey. The NCRYPT bits fall under
	/// CRYPT_ACQUIRE_NCRYPT_KEY_FLAGS_MASK, and only one of them should be set at a time.
	/// </summary>
	public const int CRYPT_ACQUIRE_CACHE_FLAG = 0x1;
	public const int CRYPT_ACQUIRE_USE_PROV_INFO_FLAG = 0x2;
	public const int CRYPT_ACQUIRE_COMPARE_KEY_FLAG = 0x4;
	public const int CRYPT_ACQUIRE_NO_HEALING = 0x8;
	public const int CRYPT_ACQUIRE_SILENT_FLAG = 0x00000040;
	public const int CRYPT_ACQUIRE_WINDOW_HANDLE_FLAG = 0x00000080;

	public const int CRYPT_ACQUIRE_NCRYPT_KEY_FLAGS_MASK = 0x00070000;
	public const int CRYPT_ACQUIRE_ALLOW_NCRYPT_KEY_FLAG = 0x00010000;
	public const int CRYPT_ACQUIRE_PREFER_NCRYPT_KEY_FLAG = 0x00020000;
	public const int CRYPT_ACQUIRE_ONLY_NCRYPT_KEY_FLAG = 0x00040000;
	/// <summary>
	/// This key spec (-1) shows that the handle returned in hCryptProv is a CNG key, not a legacy
	/// provider, so it has to be freed with the matching API.
	/// </summary>
	public const int CERT_NCRYPT_KEY_SPEC = -1;

	/// <summary>
	/// Export policy bits, set through NCryptSetProperty.
	/// </summary>
	public const int NCRYPT_ALLOW_EXPORT_FLAG = 0x00000001;
	public const int NCRYPT_ALLOW_PLAINTEXT_EXPORT_FLAG = 0x00000002;
	public const int NCRYPT_ALLOW_ARCHIVING_FLAG = 0x00000004;
	public const int NCRYPT_ALLOW_PLAINTEXT_ARCHIVING_FLAG = 0x00000008;

    /// <summary>Do not use special handling for CAPI encoding</summary>
    public const int CRYPT_ENCODE_DECODE_NONE = 0;

    /// <summary>Used by X.509 certificate encoding to pass in a subset of the InfoChoice values .
    ///  Constraint - Either X509_CERT_TO_BE_SIGNED, X509_CERT_CRL_TO_BE_SIGNED or X509_CERT_REQUEST_TO_BE_SIGNED is passed in the lpszStructType.
    ///  If neither X509_EXTENSIONS nor X509_NAME_VALUE nor X509_NAME nor X509_PUBLIC_KEY_INFO is passed in, the above three InfoChoice values can be optionally OR'ed in.
    ///  Otherwise, the ToBeSigned structure encode skips over the appropriated InfoChoice parameters.</summary>
	public const int X509_CERT = 1;


    /// <summary>Used by X.509 certificate encoding.
    /// Constraint - Either X509_CERT_TO_BE_SIGNED, X509_CERT_CRL_TO_BE_SIGNED or X509_CERT_REQUEST_TO_BE_SIGNED 
    ///  is passed in the lpszStructType.
    ///  If neither X509_EXTENSIONS nor X509_NAME_VALUE nor X509_NAME nor X509_PUBLIC_KEY_INFO is passed in, 
    ///  the above three InfoChoice values can be optionally OR'ed in. 
    ///  Otherwise, the ToBeSigned structure encode skips over the appropriated InfoChoice parameters.</summary>
	public const int X509_CERT_TO_BE_SIGNED = 2;
	/// <summary>Used by X.509 certificate encoding/decording.
    ///  Constraint - Either X509_CERT_TO_BE_SIGNED, X509_CERT_CRL_TO_BE_SIGNED or X509_CERT_REQUEST_TO_BE_SIGNED
    ///  is passed in the lpszStructType.
    /// If neither X509_EXTENSIONS nor X509_NAME_VALUE nor X509_NAME nor X509_PUBLIC_KEY_INFO is passed in, 
    ///  the above three InfoChoice values can be optionally OR'ed in. 
    ///  Otherwise, the ToBeSigned structure encode skips over the appropriated InfoChoice parameters.</summary>
	public const int X509_CERT_CRL_TO_BE_SIGNED = 3;
    /// <summary>Used by X.509 certificate encoding/decoding.
    /// Constraint - Either X509_CERT_TO_BE_SIGNED, X509_CERT_CRL_TO_BE_SIGNED or X509_CERT_REQUEST_TO_BE_SIGNED
    ///  is passed in the lpszStructType.
    /// If neither X509_EXTENSIONS nor X509_NAME_VALUE nor X509_NAME nor X509_PUBLIC_KEY_INFO is passed in, 
    /// the above three InfoChoice values can be optionally OR'ed in. 
    ///  Otherwise, the ToBeSigned structure encode skips over the appropriated InfoChoice parameters.</summary>
	public const int X509_CERT_REQUEST_TO_BE_SIGNED = 4;
	/// <summary>Used by X.509 certificate encoding/decoding.
	/// Constraint - X509_CERT_TO_BE_SIGNED, X509_CERT_CRL_TO_BE_SIGNED, X509_CERT_REQUEST_TO_BE_SIGNED
    ///  can not be passed in the lpszStructType.</summary>
	public const int X509_EXTENSIONS = 5;
	/// <summary>
	/// Structure ids passed as lpszStructType to CryptDecodeObject.
	/// </summary>
	public const int X509_NAME_VALUE = 6;
	public const int X509_NAME = 7;
	public const int X509_PUBLIC_KEY_INFO = 8;

	/// <summary>
	/// Several of these share values, such as CRYPT_NO_SALT and CRYPT_RECIPIENT, or CRYPT_VOLATILE
	/// and CRYPT_USER_KEYSET, because they apply to different calls. The meaning depends on which
	/// function receives them.
	/// </summary>
	public const int CRYPT_EXPORTABLE = 0x00000001;
	public const int CRYPT_USER_PROTECTED = 0x00000002;
	public const int CRYPT_CREATE_SALT = 0x00000004;
	public const int CRYPT_UPDATE_KEY = 0x00000008;
	public const int CRYPT_NO_SALT = 0x00000010;
	public const int CRYPT_PREGEN = 0x00000040;
	public const int CRYPT_RECIPIENT = 0x00000010;
	public const int CRYPT_INITIATOR = 0x00000040;
	public const int CRYPT_ONLINE = 0x00000080;
	public const int CRYPT_SF = 0x00000100;
	public const int CRYPT_CREATE_IV = 0x00000200;
	public const int CRYPT_KEK = 0x00000400;
	public const int CRYPT_DATA_KEY = 0x00000800;
	public const int CRYPT_VOLATILE = 0x00001000;
	public const int CRYPT_SGCKEY = 0x00002000;
	public const int CRYPT_USER_KEYSET = 0x00001000;
	/// <summary>
	/// PKCS12 flags are for PFX import, not key generation.
	/// </summary>
	public const int PKCS12_PREFER_CNG_KSP = 0x00000100;
	public const int PKCS12_ALWAYS_CNG_KSP = 0x00000200;
	public const int PKCS12_ALLOW_OVERWRITE_KEY = 0x00004000;
	public const int PKCS12_NO_PERSIST_KEY = 0x00008000;
	/// <summary>
	/// The high bit is set here, so these are uint and cannot be mixed into int flag fields without
	/// a cast.
	/// </summary>
	public const uint CRYPT_VERIFYCONTEXT = 0xF0000000;
	public const uint CRYPT_NEWKEYSET = 0x00000008;
	public const uint CRYPT_DELETEKEYSET = 0x00000010;
	public const uint CRYPT_MACHINE_KEYSET = 0x00000020;
	public const uint CRYPT_SILENT = 0x00000040;

	/// <summary>
	/// Flags for initiating a security context on the client side, the counterpart of the ASC_
	/// flags on the server side.
	/// </summary>
	public const int ISC_REQ_REPLAY_DETECT = 0x00000004;
	public const int ISC_REQ_SEQUENCE_DETECT = 0x00000008;
	public const int ISC_REQ_CONFIDENTIALITY = 0x00000010;
	public const int ISC_REQ_ALLOCATE_MEMORY = 0x00000100;
	public const int ISC_RET_EXTENDED_ERROR = 0x00004000;
	public const int ISC_REQ_STREAM = 0x00008000;
	// Schannel usage. (see sspi.h)
	public const int SCHANNEL_RENEGOTIATE = 0;
	/// <summary>
	/// Token types for the control token sent through ApplyControlToken.
	/// </summary>
	public const int SCHANNEL_SHUTDOWN = 1;
	public const int SCHANNEL_ALERT = 2;
	// Alert Level (see schannel.h)
	public const uint TLS1_ALERT_WARNING = 1;
	/// <summary>
	/// Alert severity that goes into an alert token.
	/// </summary>
	public const uint TLS1_ALERT_FATAL = 2;
	public const int X509_ASN_ENCODING = 0x00000001;
	public const int PKCS_7_ASN_ENCODING = 0x00010000;
	/// <summary>
	/// 0x00010001, the usual encoding for both certificate and message calls.
	/// </summary>
	public const int MY_ENCODING = X509_ASN_ENCODING | PKCS_7_ASN_ENCODING;
	/// <summary>
	/// The hash class is 4 &lt;&lt; 13 = 0x8000, so CALG_MD5 = 0x8003 and CALG_SHA1 = 0x8004.
	/// CALG_SHA and CALG_SHA1 are intentionally equal.
	/// </summary>
	public const int CALG_MD2 = (4 << 13) | 1;
	public const int CALG_MD4 = (4 << 13) | 2;
	public const int CALG_MD5 = (4 << 13) | 3;
	public const int CALG_SHA = (4 << 13) | 4;
	public const int CALG_SHA1 = (4 << 13) | 4;
	public const int CALG_MAC = (4 << 13) | 5;

	/// <summary>
	/// These delegates are assigned in the static constructor below, so they are non-null before
	/// first use. Code must call through them, never the native methods directly.
	/// </summary>
	public static DeleteSecurityContextDelegate DeleteSecurityContext = null;
	public static DecryptMessageDelegate DecryptMessage = null;
	public static EncryptMessageDelegate EncryptMessage = null;
	public static ApplyControlTokenDelegate ApplyControlToken = null;
	public static CryptAcquireContextDelegate CryptAcquireContext = null;
	public static CryptReleaseContextDelegate CryptReleaseContext = null;
	public static CryptGenKeyDelegate CryptGenKey = null;
	public static CryptDestroyKeyDelegate CryptDestroyKey = null;
	public static CryptGetProvParamDelegate CryptGetProvParam = null;
	public static CryptGetKeyParamDelegate CryptGetKeyParam = null;
	public static CryptGetUserKeyDelegate CryptGetUserKey = null;
	public static CryptExportKeyDelegate CryptExportKey = null;
	public static CryptImportKeyDelegate CryptImportKey = null;
	/// <summary>
	/// Assigned only in the default branch; on WinCE these stay null and callers must check before
	/// invoking.
	/// </summary>
	public static NCryptExportKeyDelegate NCryptExportKey = null;
	public static NCryptSetPropertyDelegate NCryptSetProperty = null;

	/// <summary>
	/// The static constructor binds the security-channel and crypto entry points for the current
	/// platform before any member of the class is used.
	/// </summary>
	static unsafe WinSSL() {

		//Make the OS decision for the user - use the P/Invokes that are supported
		switch(Environment.OSVersion.Platform) {
			// NT-family systems get the Nt32 bindings.
			case PlatformID.Win32NT :
				DeleteSecurityContext = new DeleteSecurityContextDelegate(
                GoogleSheets.NativeMethods.Nt32DeleteSecurityContext);
				DecryptMessage = new DecryptMessageDelegate(GoogleSheets.NativeMethods.Nt32DecryptMessage);
				EncryptMessage = new EncryptMessageDelegate(GoogleSheets.NativeMethods.Nt32EncryptMessage);
				ApplyControlToken = new ApplyControlTokenDelegate(
                GoogleSheets.NativeMethods.Nt32ApplyControlToken);
				break;
			// Win32Windows gets its own W32 entry points.
			case PlatformID.Win32Windows :
				DeleteSecurityContext = new DeleteSecurityContextDelegate(
                GoogleSheets.NativeMethods.W32DeleteSecurityContext);
				DecryptMessage = new DecryptMessageDelegate(GoogleSheets.NativeMethods.W32DecryptMessage);
				EncryptMessage = new EncryptMessageDelegate(GoogleSheets.NativeMethods.W32EncryptMessage);
				ApplyControlToken = new ApplyControlTokenDelegate(
                GoogleSheets.NativeMethods.W32ApplyControlToken);
				break;
			// WinCE uses the Ce30 bindings.
			case PlatformID.WinCE :
				DeleteSecurityContext = new DeleteSecurityContextDelegate(
                GoogleSheets.NativeMethods.Ce30DeleteSecurityContext);
				DecryptMessage = new DecryptMessageDelegate(GoogleSheets.NativeMethods.Ce30DecryptMessage);
				EncryptMessage = new EncryptMessageDelegate(GoogleSheets.NativeMethods.Ce30EncryptMessage);
				ApplyControlToken = new ApplyControlTokenDelegate(
                GoogleSheets.NativeMethods.Ce30ApplyControlToken);
				break;
			// Unknown platforms fall back to the NT bindings.
			default :
				DeleteSecurityContext = new DeleteSecurityContextDelegate(
                GoogleSheets.NativeMethods.Nt32DeleteSecurityContext);
				DecryptMessage = new DecryptMessageDelegate(GoogleSheets.NativeMethods.Nt32DecryptMessage);
				EncryptMessage = new EncryptMessageDelegate(GoogleSheets.NativeMethods.Nt32EncryptMessage);
				ApplyControlToken = new ApplyControlTokenDelegate(
                GoogleSheets.NativeMethods.Nt32ApplyControlToken);
				break;
		}

		// Crypto bindings are chosen separately because only WinCE needs different entry points
		// there.
		switch(Environment.OSVersion.Platform) {
			case PlatformID.WinCE:
				CryptAcquireContext = new CryptAcquireContextDelegate(
                GoogleSheets.NativeMethods.Ce30CryptAcquireContext);
				CryptReleaseContext = new CryptReleaseContextDelegate(
                GoogleSheets.NativeMethods.Ce30CryptReleaseContext);
				CryptGenKey = new CryptGenKeyDelegate(GoogleSheets.NativeMethods.Ce30CryptGenKey);
				CryptDestroyKey = new CryptDestroyKeyDelegate(
                GoogleSheets.NativeMethods.Ce30CryptDestroyKey);
				CryptGetProvParam = new CryptGetProvParamDelegate(
                GoogleSheets.NativeMethods.Ce30CryptGetProvParam);
				CryptGetKeyParam = new CryptGetKeyParamDelegate(
                GoogleSheets.NativeMethods.Ce30CryptGetKeyParam);
				CryptGetUserKey = new CryptGetUserKeyDelegate(
                GoogleSheets.NativeMethods.Ce30CryptGetUserKey);
				CryptExportKey = new CryptExportKeyDelegate(
                GoogleSheets.NativeMethods.Ce30CryptExportKey);
				CryptImportKey = new CryptImportKeyDelegate(
                GoogleSheets.NativeMethods.Ce30CryptImportKey);
			break;
			// Only this branch sets the NCrypt delegates.
			default:
				CryptAcquireContext = new CryptAcquireContextDelegate(
                GoogleSheets.NativeMethods.CryptAcquireContext);
				CryptReleaseContext = new CryptReleaseContextDelegate(
                GoogleSheets.NativeMethods.CryptReleaseContext);
				CryptGenKey = new CryptGenKeyDelegate(GoogleSheets.NativeMethods.CryptGenKey);
				CryptDestroyKey = new CryptDestroyKeyDelegate(
                GoogleSheets.NativeMethods.CryptDestroyKey);
				CryptGetProvParam = new CryptGetProvParamDelegate(
                GoogleSheets.NativeMethods.CryptGetProvParam);
				CryptGetKeyParam = new CryptGetKeyParamDelegate(
                GoogleSheets.NativeMethods.CryptGetKeyParam);
				CryptGetUserKey = new CryptGetUserKeyDelegate(
                GoogleSheets.NativeMethods.CryptGetUserKey);
				CryptExportKey = new CryptExportKeyDelegate(GoogleSheets.NativeMethods.CryptExportKey);
				CryptImportKey = new CryptImportKeyDelegate(GoogleSheets.NativeMethods.CryptImportKey);
				NCryptExportKey = new NCryptExportKeyDelegate(
                GoogleSheets.NativeMethods.NCryptExportKey);
				NCryptSetProperty = new NCryptSetPropertyDelegate(
                GoogleSheets.NativeMethods.NCryptSetProperty);
			break;
		}

	}

	//---DELEGATES----------------------
    public delegate int DeleteSecurityContextDelegate(SecHandle handle);
    /// <summary>
    /// The pointer parameters let callers pass pinned or stack SecBufferDesc structures without
    /// marshalling copies; the buffers are decrypted in place.
    /// </summary>
    public unsafe delegate int DecryptMessageDelegate(
        SecHandle phContext,
        void *pMessage,
        uint MessageSeqNo,
        int *pfQOP
        );
    /// <summary>
    /// The message buffers are encrypted in place, so each buffer must be sized for header, data
    /// and trailer.
    /// </summary>
    public unsafe delegate int EncryptMessageDelegate(
        SecHandle phContext,
        uint pfQOP,
        void *pMessage,
        uint MessageSeqNo
        );
	public delegate int ApplyControlTokenDelegate(
        SecHandle PCtxtHandle, 
        ref SecBufferDesc PSecBufferDesc);
    /// <summary>
    /// phProv receives the provider handle on success; it must be released with
    /// CryptReleaseContext.
    /// </summary>
    public delegate bool CryptAcquireContextDelegate(ref nint phProv,
												 string pszContainer,
												 string pszProvider,
												 uint dwProvType,
												 uint dwFlags);
	public delegate bool CryptReleaseContextDelegate(nint phProv,
								   uint dwFlags);
	public delegate bool CryptGenKeyDelegate(nint hProv,
						   int Algid,
						   uint dwFlags,
						   ref nint phKey);
	public delegate bool CryptDestroyKeyDelegate(nint phKey);
	public delegate bool CryptGetProvParamDelegate(nint hProv,
							 uint dwParam,
							 byte[] pbData,
							 ref int dwDataLen,
							 uint dwFlags);
	public delegate bool CryptGetKeyParamDelegate(nint hProv,
							uint dwParam,
							byte[] pbData,
							ref int dwDataLen,
							uint dwFlags);
	public delegate bool CryptGetUserKeyDelegate(nint hProv,
						   int dwKeySpec,
						   ref nint phUserKey);
	public delegate bool CryptExportKeyDelegate(
		nint hKey,
		nint hExpKey,
		int dwBlobType,
		int dwFlags,
		byte[] pbData,
		ref int pdwDataLen
		);
	public delegate bool CryptImportKeyDelegate(
		nint hProv,
		byte[] pbData,
		int dwDataLen,
		nint hPubKey,
		uint dwFlags,
		ref nint phKey
		);
	/// <summary>
	/// Returns an NCrypt status code (0 on success), not a bool like the CAPI delegates. Calling
	/// with pbOutput null yields the needed size in pcbResult.
	/// </summary>
	public delegate uint NCryptExportKeyDelegate(
		nint hKey,
		nint hExportKey,
		string pszBlobType,
		nint pParameterList,
		byte[] pbOutput,
		int cbOutput,
		out int pcbResult,
		int dwFlags
		);
	public delegate uint NCryptSetPropertyDelegate(
		nint hObject,
		string pszProperty,
		byte[] pbInput,
		int cbInput,
		uint dwFlags
		);

}}
