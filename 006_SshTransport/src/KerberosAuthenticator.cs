/*
 * Forwards Kerberos operations to a library Kerberos object. Each instance method passes its
 * arguments to the one object the constructor creates and returns that object's result unchanged.
 * The static methods read or change settings on the Kerberos class itself, so the caching and
 * expiration settings are shared by all instances. Close disposes the wrapped object, and the
 * instance methods keep forwarding to that same object afterwards.
 */
using System.Security;
using nsoftware.Sys.Internal.Public;

namespace SshTransport {
internal sealed class KerberosAuthenticator {
  private nsoftware.Sys.Internal.Public.Kerberos kerberos = null;
  public KerberosAuthenticator() {
    this.kerberos = new nsoftware.Sys.Internal.Public.Kerberos();
  }
  public void Close() {
    this.kerberos.Dispose();
  }
  /// <summary>
  /// This is static, so the setting goes through the Kerberos class rather than this instance's
  /// object.
  /// </summary>
  public static void SetCredentialCaching(bool cache) {
    nsoftware.Sys.Internal.Public.Kerberos.SetCacheCredentials(cache);
  }
  public static bool GetCredentialCaching() {
    bool cache = nsoftware.Sys.Internal.Public.Kerberos.GetCacheCredentials();
    return cache;
  }
  public static void ClearCachedCredentials() {
    nsoftware.Sys.Internal.Public.Kerberos.ReleaseCachedCredentials();
  }
  public static int GetCredentialExpiration() {
    int expiration = nsoftware.Sys.Internal.Public.Kerberos.GetCredentialExpiration();
    return expiration;
  }
  public static void SetCredentialExpiration(int expiration) {
    nsoftware.Sys.Internal.Public.Kerberos.SetCredentialExpiration(expiration);
  }
  public bool IsKerberos() {
    bool result = this.kerberos.IsKerberos();
    return result;
  }
  public void SetProtocol(string protocol) {
    this.kerberos.SetProtocol(protocol);
  }
  public void SetCredentials(string user, string password, string domain) {
    this.kerberos.SetCredentials(user, password, domain);
  }
  public void AcquireCredentials(string target, bool useDefault) {
    this.kerberos.AcquireCredentials(target, useDefault);
  }
  public string GetUserName() {
    string userName = this.kerberos.GetUserName();
    return userName;
  }
  /// <summary>
  /// The flags and input token are passed on as given. outputToken is whatever the wrapped
  /// Authenticate writes, and its bool result comes back unchanged.
  /// </summary>
  public bool Authenticate(string target, bool delegate_, bool mutual, byte[] inputToken, out byte[] outputToken) {
    bool result = this.kerberos.Authenticate(target, delegate_, mutual, inputToken, out outputToken);
    return result;
  }
  public byte[] SignData(byte[] data) {
    byte[] signature = this.kerberos.Sign(data);
    return signature;
  }
  public string GetDefaultRealm(string host) {
    string realm = this.kerberos.GetDefaultRealm(host);
    return realm;
  }
}
}
