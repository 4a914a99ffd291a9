using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Permissions;
using System.Globalization;

namespace System.Data.CData.Facebook {
#if FACEBOOK_OLDER_TRANSACTION // the older copy; FacebookTransaction.cs is built
  #region FacebookTransaction Class

  /// <summary>
  /// Transaction bound to a single connection. It can end only once, by Commit or Rollback, and
  /// both throw after that.
  /// </summary>
  public class FacebookTransaction: DbTransaction {
    #region Fields

    private FacebookConnection connection;
    private bool            open;
    private IsolationLevel  isolationLevel;
    #endregion

    #region Constructors

    /// <summary>
    /// With no isolation level given, ReadCommitted is used.
    /// </summary>
    public FacebookTransaction(FacebookConnection connection): this(connection, IsolationLevel.ReadCommitted) {
    }

    public FacebookTransaction(FacebookConnection connection, IsolationLevel isolationLevel) {
      this.connection = connection;
      // Starts open; only Commit and Rollback clear it.
      this.open = true;
      this.isolationLevel = isolationLevel;
    }
    #endregion

    #region DbTransaction Overrides

    public override IsolationLevel IsolationLevel {
      get {
        return isolationLevel;
      }
    }

    public override void Commit() {
      if (!open) {
        throw new InvalidOperationException(FacebookConnector.MessageFormatter.H("Transaction has already been committed or is not pending", new object[0]));
      }

      // A null connection still closes the transaction, so it can be ended without any connection.
      if (connection != null) {
        connection.W();
      }

      // Set only after W() returns; if it throws, the transaction stays open and Dispose will
      // attempt a rollback.
      open = false;
    }

    public override void Rollback() {
      if (!open) {
        throw new InvalidOperationException(FacebookConnector.MessageFormatter.H("Transaction has already been committed or is not pending", new object[0]));
      }

      if (connection != null) {
        connection.V();
      }

      // As with Commit, if V() throws the transaction stays open.
      open = false;
    }
    #endregion

    #region Properties

    protected override DbConnection DbConnection {
      get {
        return connection;
      }
    }

    public FacebookConnection Connection {
      get {
        return connection;
      }
    }
    #endregion

    /// <summary>
    /// Disposing a still-open transaction rolls it back, so an uncommitted using block discards its
    /// changes. Finalization does nothing.
    /// </summary>
    protected override void Dispose(bool disposing) {
      if (disposing) {
        if (open && Connection != null) {
          Rollback();
        }
      }
    }
  }
  #endregion
#endif
}
namespace FacebookConnector {

  #region Help Classes
  /// <summary>
  /// License context that loads license keys from a serialized .licenses table, either from the
  /// AppDomain's license file or from an embedded resource.
  /// </summary>
  internal sealed class EmbeddedLicenseContext: LicenseContext {
    #region Fields

    /// <summary>
    /// Maps assembly-qualified type names to keys. It stays null until the first lookup, then is
    /// always set, even if empty.
    /// </summary>
    internal Hashtable LicenseKeys;
    #endregion

    /// <summary>
    /// Returns a saved license.
    /// </summary>
    /// <param name="type">The component requesting the key. This is used to look up the key.</param>
    /// <param name="resourceAssembly">An Assembly for use if this is used in a design-time license context.</param>
    /// <returns>A string with the license key if found. Null otherwise.</returns>
    public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly) {
      // licFile will contain the uri to the license file named in the AppDomain's setup information.
      Uri licFile = null;
      // Only do these checks if the keys hashtable hasn't been created yet.
      if (LicenseKeys == null) {

        // The resourceAssembly is null if we are at Runtime so we check to see if a license file exists in the AppDomain's
        // config file.
        if (resourceAssembly == null) {
          // May be null when the AppDomain names no license file; then licFile stays null.
          string licLocation = AppDomain.CurrentDomain.SetupInformation.LicenseFile;

          FileIOPermission iop = new FileIOPermission(PermissionState.Unrestricted);
          // The assert covers only reading ApplicationBase and is reverted in finally, even if the
          // read throws.
          iop.Assert();
          string baseLoc;
          try {
            baseLoc = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
          } finally {
            CodeAccessPermission.RevertAssert();
          }

          if ((licLocation != null) && (baseLoc != null)) {
            // A relative licLocation resolves against the application base; an absolute one
            // replaces it.
            licFile = new Uri(new Uri(baseLoc), licLocation);
          }
        }

        // If no license file was found and no resource assembly was given, look for an embedded license resource.
        if ((licFile == null) && (resourceAssembly == null)) {
          // We need the entryAssembly if resourceAssembly is null and there was no
          // license file in the appdomain. Note: entryAssembly is always null
          // in non-executables.
          resourceAssembly = Assembly.GetEntryAssembly();
          // There is no entry assembly in non-executables such as hosted or design-time code, so
          // every loaded assembly is searched instead.
          if (resourceAssembly == null) {
            Assembly[] assems = AppDomain.CurrentDomain.GetAssemblies();

            for (int i = 0; i < assems.Length; i++) {
              if (assems[i] is AssemblyBuilder) {
                continue; // AssemblyBuilder's will throw an exception when calling GetManifestResourceStream
              }

              Stream licStream;
              // The resource name is the assembly's file name plus ".licenses", for example
              // "App.exe.licenses".
              string licenseName = new Uri(assems[i].EscapedCodeBase, true).LocalPath;
              licenseName = new FileInfo(licenseName).Name;
              licStream = assems[i].GetManifestResourceStream(licenseName + ".licenses");
              if (licStream == null) {
                // Exact lookup first, then a case-insensitive match over the resource names.
                licStream = GetResourceAssemblyStream(assems[i], licenseName + ".licenses");
              }
              if (licStream != null) {
                LoadLicenseTable(licStream, licenseName.ToUpper(CultureInfo.InvariantCulture), this);
                // The first assembly with a matching resource wins, even if its table name did not
                // match and LicenseKeys stays null.
                break;
              }
            }
          } else {
            Stream licStream;
            string licenseName = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
            licenseName = new FileInfo(licenseName).Name;
            string resourceName = licenseName + ".licenses";
            licStream = resourceAssembly.GetManifestResourceStream(resourceName);
            if (licStream == null) {
              string altName = null;
              CompareInfo comparer = CultureInfo.InvariantCulture.CompareInfo;
              string[] names = resourceAssembly.GetManifestResourceNames();
              for (int i = 0; i < names.Length; i++) {
                // Case-insensitive fallback; the first matching resource name is used.
                if (comparer.Compare(names[i], resourceName, CompareOptions.IgnoreCase) == 0) {
                  altName = names[i];
                  break;
                }
              }
              if (altName != null) {
                licStream = resourceAssembly.GetManifestResourceStream(altName);
              }
            }
            if (licStream != null) {
              LoadLicenseTable(licStream, licenseName.ToUpper(CultureInfo.InvariantCulture), this);
            }
          }
        }
        // Load the license file named in the AppDomain's setup information.
        if ((licFile != null) && (LicenseKeys == null)) {
          Stream licStream = GetResourceUrlStream(licFile);
          if (licStream != null) {
            string[] licFileSegments = licFile.Segments;
            string licenseName = licFileSegments[licFileSegments.Length - 1];
            // Drops the last extension: "App.exe.licenses" gives "App.exe", which is upper-cased
            // to match the table's stored name.
            string licName = licenseName.Substring(0, licenseName.LastIndexOf("."));
            LoadLicenseTable(licStream, licName.ToUpper(CultureInfo.InvariantCulture), this);
          }
        }

        if (LicenseKeys == null) {
          // Caches an empty table so later lookups skip the search and simply return null.
          LicenseKeys = new Hashtable();
        }
      }

      // Returns null for types with no key. The lookup is by exact assembly-qualified name, so a
      // version change misses.
      return (string)LicenseKeys[type.AssemblyQualifiedName];
    }

    /// <summary>
    /// Falls back to the requested name when no case-insensitive match exists, which still returns
    /// null if absent.
    /// </summary>
    private Stream GetResourceAssemblyStream(Assembly linkedAssembly, string resourceName) {
      CompareInfo comparer = CultureInfo.InvariantCulture.CompareInfo;
      string[] names = linkedAssembly.GetManifestResourceNames();
      for (int i = 0; i < names.Length; i++) {
        if (comparer.Compare(names[i], resourceName, CompareOptions.IgnoreCase) == 0) {
          resourceName = names[i];
          break;
        }
      }
      Stream s = linkedAssembly.GetManifestResourceStream(resourceName);
      return s;
    }

    internal void LoadLicenseTable(Stream s, string name, EmbeddedLicenseContext lic) {
      IFormatter t = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
      // The binder limits deserialization to Hashtable, object[] and string; any other type throws
      // SerializationException.
      t.Binder = new LicenseTableBinder();

      SecurityPermission sp = new SecurityPermission(SecurityPermissionFlag.SerializationFormatter);
      sp.PermitOnly();
      // PermitOnly narrows to formatter permission while Assert allows it; both are reverted in
      // finally, in reverse order.
      sp.Assert();
      object o;
      try {
        o = t.Deserialize(s);
      } finally {
        SecurityPermission.RevertAssert();
        SecurityPermission.RevertPermitOnly();
      }
      if (o is object[]) {
        object[] l = (object[])o;
        // Expects [name, Hashtable]. The table is taken only when its stored name equals the
        // upper-cased assembly name. An empty array throws here, and a wrong element type throws
        // on the cast.
        if (l[0] is string && (string)l[0] == name) {
          lic.LicenseKeys = (Hashtable)l[1];
        }
      }
    }

    private static Stream GetResourceUrlStream(Uri licFile) {
      Stream strm = null;
      PermissionSet perms = new PermissionSet(PermissionState.Unrestricted);

      perms.Assert();
      try {
        try {
          // Any failure, such as a missing file or no access, is swallowed and yields null, so
          // license lookup falls through to the empty table.
          strm = new System.Net.WebClient().OpenRead(licFile.ToString());
        }
        catch (Exception) {
        }
      } finally {
        // Only one assert is made, so this reverts the PermissionSet assert as well.
        SecurityPermission.RevertAssert();
      }

      return strm;
    }

    private sealed class LicenseTableBinder: SerializationBinder {
      public override Type BindToType(string assemblyName, string typeName) {
        // Only core library types pass, matched by ordinal prefix on the assembly name.
        if (assemblyName != null && assemblyName.StartsWith("mscorlib,", StringComparison.Ordinal)) {
          if (typeName == "System.Collections.Hashtable") {
            return typeof(Hashtable);
          }
          if (typeName == "System.Object[]") {
            return typeof(object[]);
          }
          if (typeName == "System.String") {
            return typeof(string);
          }
        }
        throw new SerializationException("Unexpected type in license resource: " + typeName);
      }
    }
  }
  #endregion
}
