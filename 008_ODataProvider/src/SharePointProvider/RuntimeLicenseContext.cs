/*
 * Supplies license keys at run time from a table loaded once, on the first GetSavedLicenseKey
 * call, and reused by every later call whatever assembly is passed. When no assembly is passed,
 * the table comes from the app domain's license file, read through WebClient. If no license file
 * is set, it comes instead from a ".licenses" manifest resource in the entry assembly or in the
 * first loaded non-dynamic assembly that has one. ReadKeys deserializes the data through a binder
 * that admits only object[], string and Hashtable. If nothing matches, the table stays empty and
 * lookups return null.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Globalization;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Permissions;


#pragma warning disable 1591  // Ignore missing XML comment warning.
namespace SharePointProvider {
    #region RuntimeLicenseContext

    internal sealed class RuntimeLicenseContext : LicenseContext {
        /// <summary>
        /// Key table indexed by assembly-qualified type name. It is set by ReadKeys or to an empty
        /// table, and is never reloaded once it is non-null.
        /// </summary>
        internal Hashtable keys;

        /// <summary>
        /// Builds the table only while it is null. A non-null resourceAssembly skips every loading
        /// branch below, so that call ends with an empty table.
        /// </summary>
        public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly) {
            if(keys == null){
                Uri file = null;
                if(resourceAssembly == null) {
                    string licenseFileName = AppDomain.CurrentDomain.SetupInformation.LicenseFile;
                    // ApplicationBase is read under an unrestricted file permission assert, and
                    // the finally block reverts it even if the read throws.
                    FileIOPermission perm = new FileIOPermission(PermissionState.Unrestricted);
                    perm.Assert();
                    string appBasePath = null;
                    try{
                        appBasePath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
                    } finally {
                        CodeAccessPermission.RevertAssert();
                    }
                    if(licenseFileName != null && appBasePath != null) {
                        file = new Uri(new Uri(appBasePath), licenseFileName);
                    }
                }

                // Embedded resources are searched only when no assembly was passed and no license
                // file URI was built.
                if(file == null && resourceAssembly == null) {
                    resourceAssembly = Assembly.GetEntryAssembly();
                    if(resourceAssembly == null) {
                        Assembly[] asms = AppDomain.CurrentDomain.GetAssemblies();
                        for(int i = 0; i < asms.Length; i++) {
                            Assembly a = asms[i];
                            // Dynamic assemblies are skipped before their code base is read.
                            if(a is System.Reflection.Emit.AssemblyBuilder) {
                                continue;
                            }
                            string name = new Uri(a.EscapedCodeBase, true).LocalPath;
                            // The resource name comes from the code base file name, e.g.
                            // "C:\app\Foo.exe" gives "Foo.exe" and then "Foo.exe.licenses".
                            name = new FileInfo(name).Name;
                            Stream resourceStream = a.GetManifestResourceStream(name + ".licenses");
                            if (resourceStream == null) {
                                resourceStream = FindCaseInsensitive(a, name + ".licenses");
                            }
                            if (resourceStream != null) {
                                // The expected payload name is the invariant upper-case file name,
                                // e.g. "FOO.EXE". The loop stops at the first assembly that has
                                // the resource, even if ReadKeys rejects its contents.
                                ReadKeys(resourceStream, name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), this);
                                break;
                            }
                        }
                    }
                    else {
                        string name = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
                        name = new FileInfo(name).Name;

                        // Same naming rule as above, applied to the entry assembly.
                        string licFile = name + ".licenses";
                        Stream resourceStream = resourceAssembly.GetManifestResourceStream(licFile);
                        if(resourceStream == null) {
                            // When the exact-case lookup fails, the real resource name is found by
                            // an invariant case-insensitive comparison.
                            string trueName = null;
                            CompareInfo ci = CultureInfo.InvariantCulture.CompareInfo;
                            string[] resourceList = resourceAssembly.GetManifestResourceNames();
                            for(int i = 0; i < resourceList.Length; i++) {
                                string ln = resourceList[i];
                                if(ci.Compare(ln, licFile, CompareOptions.IgnoreCase) == 0) {
                                    trueName = ln;
                                    break;
                                }
                            }
                            if(trueName != null) {
                                resourceStream = resourceAssembly.GetManifestResourceStream(trueName);
                            }
                        }

                        if (resourceStream != null) {
                            ReadKeys(resourceStream, name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), this);
                        }
                    }
                }

                // Reached with a file URI only when no resource path ran, so keys is still null
                // here.
                if(file != null && keys == null) {
                    Stream serializedResourceStream = GetLicenseStream(file);
                    if(serializedResourceStream != null) {
                        string[] segs = file.Segments;
                        string licensedName = segs[segs.Length - 1];
                        // The expected name is the last URI segment without its final extension,
                        // e.g. "MyApp.exe.licenses" gives "MyApp.exe" and then "MYAPP.EXE".
                        string actualLicensedName = licensedName.Substring(0, licensedName.LastIndexOf("."));                    
                        ReadKeys(serializedResourceStream, actualLicensedName.ToUpper(System.Globalization.CultureInfo.InvariantCulture), this);
                    }
                }
                if(keys == null) {
                    // An empty table stops later calls from retrying the load, and makes every
                    // lookup return null.
                    keys = new Hashtable();
                }
            }
            return (string)keys[type.AssemblyQualifiedName];
        }

        /// <summary>
        /// Returns the stream of the first resource whose name matches case-insensitively. With no
        /// match, the name is left unchanged for the final lookup.
        /// </summary>
        private Stream FindCaseInsensitive(Assembly a, string name) {
            CompareInfo ci = CultureInfo.InvariantCulture.CompareInfo;
            string[] resourceList = a.GetManifestResourceNames();
            for(int i = 0; i < resourceList.Length; i++) {
                string ln = resourceList[i];
                if(ci.Compare(ln, name, CompareOptions.IgnoreCase) == 0) {
                    name = ln;
                    break;
                }
            }
            return a.GetManifestResourceStream(name);
        }

        /// <summary>
        /// Deserializes an object[] whose element 0 must equal typeName and whose element 1 is the
        /// key Hashtable. Any other shape or name leaves store.keys unchanged.
        /// </summary>
        internal void ReadKeys(Stream resourceStream, string typeName, RuntimeLicenseContext store) {
            IFormatter formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
            formatter.Binder = new LicenseKeysBinder();
            SecurityPermission perm = new System.Security.Permissions.SecurityPermission(SecurityPermissionFlag.SerializationFormatter);
            // PermitOnly limits this frame to the serialization formatter permission, and Assert
            // then grants that permission. The finally block reverts both.
            perm.PermitOnly();
            perm = new System.Security.Permissions.SecurityPermission(SecurityPermissionFlag.SerializationFormatter);
            perm.Assert();
            object ret = null;
            try{
                ret = formatter.Deserialize(resourceStream);
            } finally {
                CodeAccessPermission.RevertAssert();
                CodeAccessPermission.RevertPermitOnly();
            }
            if(ret is object[]) {
                object[] data = (object[])ret;
                if(data[0] is string && (string)data[0] == typeName) {
                    store.keys = ((Hashtable)data[1]);
                }
            }
        }

        /// <summary>
        /// Opens the license URI through WebClient under an unrestricted assert. Any exception is
        /// swallowed and null is returned.
        /// </summary>
        private static Stream GetLicenseStream(Uri licenseUri) {
            Stream resourceStream = null;
            PermissionSet permSet = new PermissionSet(System.Security.Permissions.PermissionState.Unrestricted);
            permSet.Assert();
            try{
                resourceStream = new WebClient().OpenRead(licenseUri.ToString());
            } catch(Exception) {
                // Ignore.  There isn't an error UI here, so if we can't load the license, just ignore.
            } finally {
                CodeAccessPermission.RevertAssert();
            }
            return resourceStream;
        }

        /// <summary>
        /// Resolves each serialized type name and accepts only object[], string and Hashtable. Any
        /// other type throws SerializationException, which aborts the deserialization.
        /// </summary>
        private sealed class LicenseKeysBinder : SerializationBinder {
            public override Type BindToType(string assemblyName, string typeName) {
                Type type = Type.GetType(typeName + ", " + assemblyName, false);
                if (type == typeof(object[]) || type == typeof(string) || type == typeof(Hashtable)) {
                    return type;
                }
                throw new SerializationException("Unexpected type in license data: " + typeName);
            }
        }
    }

    #endregion
}
#pragma warning restore 1591  // Restore missing XML comment warning.
