/*
 * Static facade over GoogleSheets.CertUtilities for certificate stores and certificate contexts.
 * Each method forwards its arguments unchanged and returns the helper's result; nothing is
 * checked, converted or cached here, and the class keeps no state. Handles link the calls: a store
 * handle from OpenPFXStore or OpenP7BCertStore is the hCertStore of the find, add and delete
 * methods, and a certificate handle from FindCert or FindCertIssuer is the cert of the X509
 * getters. Extensions are walked with GetNextExtension, whose handles GetExtensionOid,
 * GetExtensionValue and GetExtensionCritical read. GetSubjectPublicKeyInfo yields the
 * CERT_PUBLIC_KEY_INFO that GetParamBuff and GetPublicKeyBlob take.
 */
namespace nsoftware.Sys.Internal.Public {
using System;
using System.Security.Cryptography;
using System.Management;
using System.Collections;

using System.ComponentModel;
[EditorBrowsable(EditorBrowsableState.Never)]
internal sealed class CertLib {

    /// <summary>
    /// All nine settings, including the existing credentials handle, go to
    /// CertUtilities.AcquireCredentials in the same order. The returned SecHandle is whatever that
    /// call gives back, so how the incoming handle is reused or replaced is decided there.
    /// </summary>
    public static SecHandle AcquireCredentials(
        int enabledProtocols,
        bool clientMode,
        bool authenticateClients,
        bool useDefaultCredentials,
        int cipherStrength,
        String enabledCipherSuites,
        string provider,
        nint certificate,
        SecHandle credentials)
    {
        var cred = GoogleSheets.CertUtilities.AcquireCredentials(
            enabledProtocols,
            clientMode,
            authenticateClients,
            useDefaultCredentials,
            cipherStrength,
            enabledCipherSuites,
            provider,
            certificate,
            credentials);
        return cred;
    }

    #region AddCertificateToStore
    /// <summary>
    /// Adds the specified certificate context to the store.
    /// </summary>
    /// <param name="hCertStore">receiving certificate store handle</param>
    /// <param name="cert">certificate context to be added</param>
    /// <param name="flags">flags used</param>
    public static void AddCertificateToStore(nint hCertStore,
                                             nint cert, int flags)
    {
        // The flags value is not inspected here; its meaning is set by
        // CertUtilities.AddCertificateToStore.
        GoogleSheets.CertUtilities.AddCertificateToStore(hCertStore, cert, flags);
    }
    #endregion //AddCertificateToStore

    #region AddEncodedCertToStore
    /// <summary>This function adds one encoded certificate to a specified certificate store.</summary>
    /// <param name="hCertStore">The handle of the certificate store to be searched.</param>
    /// <param name="certBuff">The encoded certificate contents</param>
    /// <param name="flags">Flags used</param>
    /// <param name="cert">Place for stored context</param>
    public static void AddEncodedCertToStore(nint hCertStore,
                                             byte[] certBuff,
                                             int flags,
                                             ref nint cert)
    {
        // The cert argument is passed by ref, so the caller's value goes in and any context handle
        // the helper writes comes back to the caller.
        GoogleSheets.CertUtilities.AddEncodedCertToStore(hCertStore, certBuff, flags, ref cert);
    }
    #endregion

    #region DeleteCertificatesFromStore
    public static void DeleteCertificatesFromStore(nint hCertStore)
    {
        // Only the store handle is passed, so which certificates are removed is decided by
        // CertUtilities rather than by any filter here.
        GoogleSheets.CertUtilities.DeleteCertificatesFromStore(hCertStore);
    }//end DeleteCertificatesFromStore
    #endregion

    #region FindCert
    /// <summary>
    /// Same lookup as the four-argument overload with preferPrivateKey fixed to false.
    /// </summary>
    public static nint FindCert(
        nint hCertStore,
        string subject,
        byte[] encoded
        )
    {
        var cert = GoogleSheets.CertUtilities.X509FindCert(hCertStore, subject, encoded, false);
        return cert;
    }
    /// <summary>
    /// Subject and encoded bytes are both handed to X509FindCert; how they combine, and what
    /// preferPrivateKey changes, is decided there.
    /// </summary>
    public static nint FindCert(
        nint hCertStore,
        string subject,
        byte[] encoded,
        bool preferPrivateKey
        )
    {
        var cert = GoogleSheets.CertUtilities.X509FindCert(hCertStore, subject, encoded, preferPrivateKey);
        return cert;
    }
    #endregion //end FindCert

    #region FindCertIssuer
    /// <summary>
    /// Looks a certificate up by issuer name and serial number, both as strings, and returns the
    /// handle from X509FindCertIssuer.
    /// </summary>
    public static nint FindCertIssuer(nint hCertStore,
        string issuer, string serialNumber)
    {
        var cert = GoogleSheets.CertUtilities.X509FindCertIssuer(hCertStore, issuer, serialNumber);
        return cert;
    }
    #endregion

    #region GetChainSubjects
    /// <summary>
    /// The result is an untyped ArrayList; the type of its elements is set by X509GetChainSubjects.
    /// </summary>
    public static ArrayList GetChainSubjects(nint storeCertificate)
    {
        var results = GoogleSheets.CertUtilities.X509GetChainSubjects(storeCertificate);
        return results;
    }
    #endregion //GetChainSubjects

    #region GetDEREncoded

    /// <summary>This function retrieves the DER encoding of a certificate.</summary>
    /// <param name="cert">pointer to a certificate context.</param>
    /// <returns>A byte array containing the DER encoding of the certificate or null.</returns>
    public static byte[] GetDEREncoded(nint cert)
    {
        byte[] pbEncoded=GoogleSheets.CertUtilities.X509GetDEREncoded(cert);
        return pbEncoded;
    }
    #endregion //end GetDEREncoded

    #region GetEffectiveDate
    /// <summary>
    /// The date comes back as a string formatted by CertUtilities; it is not parsed here.
    /// </summary>
    public static string GetEffectiveDate(nint cert)
    {
        string effectiveDate = GoogleSheets.CertUtilities.X509GetEffectiveDate(cert);
        return effectiveDate;
    }
    #endregion

    #region GetExpirationDate
    /// <summary>
    /// Like GetEffectiveDate, the value is a preformatted string.
    /// </summary>
    public static string GetExpirationDate(nint cert)
    {
        string expirationDate = GoogleSheets.CertUtilities.X509GetExpirationDate(cert);
        return expirationDate;
    }
    #endregion //end GetExpirationDate

    #region GetExtensions
    /// <summary>
    /// Gives only the number of extensions; the extensions themselves are reached through
    /// GetNextExtension.
    /// </summary>
    public static int GetExtensionCount(nint cert)
    {
        int extCount = GoogleSheets.CertUtilities.X509GetExtensionCount(cert);
        return extCount;
    }//GetExtensionCount
    #endregion //end GetExtensions

    #region GetExtensionOid
    /// <summary>
    /// The argument is an extension handle from GetNextExtension, not a certificate handle.
    /// </summary>
    public static string GetExtensionOid(nint extension)
    {
        string extOid = GoogleSheets.CertUtilities.X509GetExtensionOid(extension);
        return extOid;
    }
    public static byte[] GetExtensionValue(nint extension)
    {
        var extVal = GoogleSheets.CertUtilities.X509GetExtensionValue(extension);
        return extVal;
    }
    /// <summary>
    /// Takes an extension handle, as GetExtensionOid and GetExtensionValue do.
    /// </summary>
    public static bool GetExtensionCritical(nint extension) {
        return GoogleSheets.CertUtilities.X509GetExtensionCritical(extension);
    }
    #endregion //end GetExtensionOid

    #region GetIssuer
    /// <summary>
    /// Issuer as text; GetIssuerAsn returns the encoded form of the same issuer.
    /// </summary>
    public static string GetIssuer(nint

        cert)
    {
        string issuer = GoogleSheets.CertUtilities.X509GetIssuerString(cert);
        return issuer;
    }
    #endregion

    #region GetIssuerAsn
    /// <summary>
    /// Encoded issuer bytes, the counterpart of the string from GetIssuer.
    /// </summary>
    public static byte[] GetIssuerAsn(nint cert)
    {
        var encoded = GoogleSheets.CertUtilities.X509GetIssuerAsn(cert);
        return encoded;
    }
    #endregion

    #region GetNextExtensions
    /// <summary>
    /// One step of an extension walk: pass the certificate and the previous extension handle to get
    /// the following one. Which handle starts and ends the walk is set by X509GetNextExtension.
    /// </summary>
    public static nint GetNextExtension(nint cert, nint extension)
    {
        var nextEx = GoogleSheets.CertUtilities.X509GetNextExtension(cert, extension);
        return nextEx;
    }
    #endregion

    #region GetParamBuff
    /// <summary>
    /// The struct comes from GetSubjectPublicKeyInfo and is passed by value.
    /// </summary>
    public static byte[] GetParamBuff(CERT_PUBLIC_KEY_INFO spki)
    {
        byte[] outbuff = GoogleSheets.CertUtilities.X509GetParamBuff(spki);
        return outbuff;
    }
    #endregion //end GetParamBuff

    #region GetPrivateKeyContainer
    /// <summary>
    /// Returns the container string exactly as X509GetPrivateKeyContainer reports it.
    /// </summary>
    public static string GetPrivateKeyContainer(nint storeCertificate)
    {
        string keyContainer = GoogleSheets.CertUtilities.X509GetPrivateKeyContainer(storeCertificate);
        return keyContainer;
    }
    #endregion //end GetPrivateKeyContainer

    #region GetPublicKeyLength
    /// <summary>
    /// The length comes straight from X509GetPublicKeyLength.
    /// </summary>
    public static int GetPublicKeyLength(nint cert)
    {
        int length = GoogleSheets.CertUtilities.X509GetPublicKeyLength(cert);
        return length;
    }
    #endregion //end GetPublicKeyLength

    #region GetPublicKeyAlgorithm
    /// <summary>
    /// Returns the algorithm string from X509GetPublicKeyAlgorithm unchanged.
    /// </summary>
    public static string GetPublicKeyAlgorithm(nint cert)
    {
        string pblKeyAlg = GoogleSheets.CertUtilities.X509GetPublicKeyAlgorithm(cert);
        return pblKeyAlg;
    }
    #endregion //GetPublicKeyAlgorithm

    #region GetPublicKeyBlob
    /// <summary>
    /// Takes the same CERT_PUBLIC_KEY_INFO as GetParamBuff.
    /// </summary>
    public static byte[] GetPublicKeyBlob(CERT_PUBLIC_KEY_INFO spki)
    {
        byte[] outbuff = GoogleSheets.CertUtilities.X509GetPublicKeyBlob(spki);
        return outbuff;
    }
    #endregion //end GetPublicKeyBlob

    #region GetSignatureAlgorithm
    /// <summary>
    /// The siganture algorithm used by the certificate
    /// </summary>
    /// <param name="cert">The certificate context.</param>
    /// <returns>return values are the OIDs of the signature algorithm</returns>
    public static string GetSignatureAlgorithm(nint cert)
    {
        // The OID string from the helper is returned as is; TransAlg can map it further.
        string sigAlg = GoogleSheets.CertUtilities.X509GetSignatureAlgorithm(cert);
        return sigAlg;
    }
    #endregion

    #region GetSerialNumber
    /// <summary>
    /// The serial number comes back as a string, in the same form FindCertIssuer takes as input.
    /// </summary>
    public static string GetSerialNumber(nint cert)
    {
        string certSerialNumber = GoogleSheets.CertUtilities.X509GetSerialNumber(cert);

        return certSerialNumber;
    }
    #endregion

    #region GetSubject
    /// <summary>
    /// Subject as text; GetSubjectAsn returns the encoded form.
    /// </summary>
    public static string GetSubject(nint cert)
    {
        string certSubject = GoogleSheets.CertUtilities.X509GetSubject(cert);
        return certSubject;
    }
    #endregion

    #region GetSubjectAsn
    /// <summary>
    /// Encoded subject bytes, the counterpart of the string from GetSubject.
    /// </summary>
    public static byte[] GetSubjectAsn(nint cert)
    {
        var encoded = GoogleSheets.CertUtilities.X509GetSubjectAsn(cert);
        return encoded;
    }
    #endregion

    #region GetSubjectPublicKeyInfo
    /// <summary>
    /// The result feeds GetParamBuff and GetPublicKeyBlob.
    /// </summary>
    public static CERT_PUBLIC_KEY_INFO GetSubjectPublicKeyInfo(nint cert)
    {
        CERT_PUBLIC_KEY_INFO spki =
            GoogleSheets.CertUtilities.X509GetSubjectPublicKeyInfo(cert);
        return spki;
    }
    #endregion

    #region GetVersion
    /// <summary>
    /// The version is returned as a string, as X509GetVersion formats it.
    /// </summary>
    public static string GetVersion(nint cert)
    {
        string version = GoogleSheets.CertUtilities.X509GetVersion(cert);
        return version;
    }
    #endregion //end GetVersion

    #region OpenPFXStore
    /// <summary>
    /// Opens a store from raw PFX bytes; persistPFXKey is forwarded, while the CRYPT_BLOB overload
    /// takes no such flag.
    /// </summary>
    public static nint OpenPFXStore(byte[] pfxStore, 
        string password, bool persistPFXKey)
    {
        var certStore = GoogleSheets.CertUtilities.OpenPfxStore(pfxStore, password, persistPFXKey);
        return certStore;
    }
    /// <summary>
    /// Same operation, but the data is supplied as a CRYPT_BLOB, for example one built through
    /// CAPIBlob.GetBlob.
    /// </summary>
    public static nint OpenPFXStore(CRYPT_BLOB pfxBlob,
        string password)
    {
        return GoogleSheets.CertUtilities.OpenPfxStore(pfxBlob, password);
    }//end OpenPFXStore
    #endregion //end OpenPFXStore

    #region OpenP7BCertStore
    /// <summary>
    /// The returned store handle can be passed to FindCert and the other store methods.
    /// </summary>
    public static nint OpenP7BCertStore(byte[] store)
    {
        var hStore = GoogleSheets.CertUtilities.OpenP7bStore(store);
        return hStore;
    }
    #endregion //OpenP7BCertStore

    /// <summary>
    /// Passes an algorithm OID string to CertUtilities.TransAlg and returns its string.
    /// </summary>
    public static String TransAlg(string lpszAlgOid)
    {
        return GoogleSheets.CertUtilities.TransAlg(lpszAlgOid);
    }//end TransAlg

    /// <summary>
    /// Reads the name through CertUtilities.GetFriendlyName for a certificate handle.
    /// </summary>
    public static string GetFriendlyName(nint cert)
    {
        return GoogleSheets.CertUtilities.GetFriendlyName(cert);
    }
    /// <summary>
    /// cipherID is passed by ref so the helper can write an ID back; the bool result from
    /// TransCipherName is returned unchanged.
    /// </summary>
    public static bool TransCipherName(
        string cipherSuiteName, ref uint cipherID)
    {
        return GoogleSheets.CertUtilities.TransCipherName(cipherSuiteName, ref cipherID);
    }
}
}
