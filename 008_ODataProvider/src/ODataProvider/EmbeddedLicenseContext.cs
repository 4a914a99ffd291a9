using System;
using System.Collections;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security;
using System.Security.Permissions;

namespace ODataProvider {
  internal sealed class EmbeddedLicenseContext : LicenseContext {
    /// <summary>
    /// Null until the first GetSavedLicenseKey call; afterwards it holds the loaded table, or an
    /// empty table when no source matched, which stops any further search.
    /// </summary>
    internal Hashtable LicenseEntries;
    
    /// <summary>
    /// Returns null for a type with no entry, because the Hashtable indexer yields null for a
    /// missing key.
    /// </summary>
    public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly) {
      if (this.LicenseEntries == null) {
        Uri location = null;
        if (resourceAssembly == null) {
          // Attempt to load a license file from within the probing privilege
          // of the application.
          string licenseFile = AppDomain.CurrentDomain.SetupInformation.LicenseFile;
          // The unrestricted file I/O assertion covers only the ApplicationBase read and is
          // reverted in the finally block, so it does not outlive that one property access.
          FileIOPermission perm = new FileIOPermission(PermissionState.Unrestricted);
          perm.Assert();

          string basePath;
          try {
            basePath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
          } finally {
            # pragma warning disable
            CodeAccessPermission.RevertAssert();
            # pragma warning restore
          }

          if (!(licenseFile == null || basePath == null)) {
            location = new Uri(new Uri(basePath), licenseFile);
          }
        }

        // Entered only when the caller passed no assembly and no license file location could be
        // built; the entry assembly is tried before any other loaded assembly.
        if (location == null && resourceAssembly == null) {
          // Not found in the probing privilege of the application.  Try
          // to find the license at the entry assembly.  If that's not found,
          // try the loaded assemblies.
          resourceAssembly = Assembly.GetEntryAssembly();
          if (resourceAssembly == null) {
            Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
            for (int idx = 0; idx < assemblies.Length; idx ++) {
              Assembly assembly = assemblies[idx];
              if (assembly is System.Reflection.Emit.AssemblyBuilder) {
                // Can't call anything that accesses manifest resources on an
                // AssemblyBuilder
                continue;
              }

              string nameUri = new Uri(assembly.EscapedCodeBase, true).LocalPath;
              nameUri = new System.IO.FileInfo(nameUri).Name;
              // The exact name is tried first; FindLicenseResource then retries with a
              // case-insensitive match.
              System.IO.Stream s = assembly.GetManifestResourceStream(nameUri + ".licenses");
              
              if (s == null) {
                s = FindLicenseResource(assembly, nameUri + ".licenses");
              }

              if (s != null) {
                LoadLicenses(s, nameUri.ToUpper(System.Globalization.CultureInfo.InvariantCulture), this);
                // The loop stops at the first assembly whose resource stream exists, whether or
                // not LoadLicenses accepted its name prefix.
                break;
              }
            }
          }
          else {
            // Same naming scheme as the loop above, applied to the entry assembly alone.
            string nameUri = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
            nameUri = new System.IO.FileInfo(nameUri).Name;
            string resourceName = nameUri + ".licenses";
            System.IO.Stream licenses = resourceAssembly.GetManifestResourceStream(resourceName);

            // Inline form of FindLicenseResource: a case-insensitive invariant-culture scan of the
            // manifest resource names that takes the first match.
            if (licenses == null) {
              string match = null;
              CompareInfo compare = CultureInfo.InvariantCulture.CompareInfo;
              string[] resources = resourceAssembly.GetManifestResourceNames();
              for (int idx = 0; idx < resources.Length; idx ++) {
                string resource = resources[idx];
                if (compare.Compare(resource, resourceName, CompareOptions.IgnoreCase) == 0) {
                  match = resource;
                  break;
                }
              }

              if (match != null) {
                licenses = resourceAssembly.GetManifestResourceStream(match);
              }
            }

            if (licenses != null) {
              LoadLicenses(licenses, nameUri.ToUpper(System.Globalization.CultureInfo.InvariantCulture), this);
            }
          }
        }

        // Finally, attempt to use the license URI.
        if (location != null && this.LicenseEntries == null) {
          // The license file location is read last, and only when neither assembly search produced
          // a table.
          System.IO.Stream stream = GetAppResource(location);
          if (stream != null) {
            string[] parts = location.Segments;
            string file = parts[parts.Length - 1];
            // The expected prefix is the file name without its last extension, upper-cased:
            // "App.exe.licenses" gives "APP.EXE".
            string name = file.Substring(0, file.LastIndexOf("."));
            LoadLicenses(stream, name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), this);
          }
        }

        // Caching an empty table on failure means the search runs once per context and every later
        // lookup simply returns null.
        if (this.LicenseEntries == null) {
          this.LicenseEntries = new Hashtable();
        }
      }
      // Keys are full assembly-qualified names, so a type from an assembly with a different
      // version or key does not match an entry.
      string res = (string) this.LicenseEntries[type.AssemblyQualifiedName];
      return res;
    }
    
    /// <summary>
    /// Returns the stream for the first resource whose name equals resourceName ignoring case; with
    /// no match it asks for the original name again, which yields null when no such resource
    /// exists.
    /// </summary>
    private Stream FindLicenseResource(Assembly resourceAssembly, string resourceName) {
      CompareInfo compare = CultureInfo.InvariantCulture.CompareInfo;
      string[] resources = resourceAssembly.GetManifestResourceNames();
      for (int idx = 0; idx < resources.Length; idx ++) {
        string resource = resources[idx];
        if (compare.Compare(resource, resourceName, CompareOptions.IgnoreCase) == 0) {
          resourceName = resource;
          break;
        }
      }

      return resourceAssembly.GetManifestResourceStream(resourceName);
    }
    /// <summary>
    /// Keeps the data only when the stream deserializes to an object array whose first element
    /// equals namePrefix exactly; the second element then becomes the context's table, otherwise
    /// the context is left as it was.
    /// </summary>
    internal void LoadLicenses(System.IO.Stream stream, string namePrefix, EmbeddedLicenseContext context) {
      IFormatter formatter = new BinaryFormatter();
      // The binder below rejects every type other than strings, object arrays and non-generic
      // System.Collections types, so Deserialize throws SerializationException on anything else.
      formatter.Binder = new LicenseSerializationBinder();
      SecurityPermission perm = 
        new SecurityPermission(SecurityPermissionFlag.SerializationFormatter);
      // Both the PermitOnly and the Assert frames are removed in the finally block, whether
      // Deserialize succeeds or throws.
      perm.PermitOnly();

      # pragma warning disable
      new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).Assert();
      # pragma warning restore
      object obj;
      try {
        obj = formatter.Deserialize(stream);
      }
      finally {
        # pragma warning disable
        CodeAccessPermission.RevertAssert(); 
        CodeAccessPermission.RevertPermitOnly(); 
        # pragma warning restore
      }
      if (obj is object[]) {
        object[] fields = (object[]) obj;
        // The comparison is case-sensitive; callers pass the prefix already upper-cased with the
        // invariant culture.
        if (fields[0] is string && ((string) fields[0]== namePrefix)) {
            context.LicenseEntries = (System.Collections.Hashtable) fields[1];
        }
      }
    }

    /// <summary>
    /// Returns null if opening the location fails for any reason, since every exception from
    /// WebClient is swallowed; the assertion is reverted either way.
    /// </summary>
    private static Stream GetAppResource(Uri location) {
      Stream appResource = null;
      //
      // LicenseContext may have been created within a less trusting app domain,
      // and may be executing for some full-trust caller.  To handle this we must
      // assert all about the place.
      //
      PermissionSet permission = new PermissionSet(PermissionState.Unrestricted);
      permission.Assert();
      try {
        try {
          appResource = new System.Net.WebClient().OpenRead(location.ToString());
        }
        catch(Exception) {
          // Eat all exceptions
        }
      }
      finally {
        CodeAccessPermission.RevertAssert();
      }
      return appResource;
    }

    // A license resource holds only a name, a table of keys and the collection types they need.
    private sealed class LicenseSerializationBinder : SerializationBinder {
      /// <summary>
      /// Returning null leaves binding of an allowed type to the formatter's default;
      /// "System.Collections.Hashtable" passes, while "System.Collections.Generic.List`1[...]" is
      /// refused by the ".Generic." and backtick checks.
      /// </summary>
      public override Type BindToType(string assemblyName, string typeName) {
        if (typeName != null &&
            (typeName == typeof(string).FullName ||
             typeName == typeof(object[]).FullName ||
             (typeName.StartsWith("System.Collections.", StringComparison.Ordinal) &&
              typeName.IndexOf(".Generic.", StringComparison.Ordinal) < 0 &&
              typeName.IndexOf('`') < 0))) {
          return null;
        }
        throw new SerializationException("Unexpected type in license resource: " + typeName);
      }
    }
  }
}
