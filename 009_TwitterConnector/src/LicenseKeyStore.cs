using System;
using System.ComponentModel;

namespace Twitter.Connector
{
    /// <summary>
    /// The licence checks of the part. The validator of keys is not part of this build, so no key
    /// is accepted: ValidateRuntimeKey throws for every key and CheckRuntimeKey reports every key
    /// invalid. Nothing here makes a key.
    /// </summary>
    internal static class LicenseKeyStore
    {
        public static void ValidateRuntimeKey(int product, Type type, string key, ref int daysLeft)
        {
            daysLeft = -1;
            throw new LicenseException(type, null, "The license key could not be validated: no license validator is available.");
        }

        /// <summary>0 would mean valid; every key gives -1.</summary>
        public static int CheckRuntimeKey(int product, string key)
        {
            return -1;
        }
    }

    /// <summary>
    /// The licence provider of TwitterConnection: with no validator there is no licence to give,
    /// so LicenseManager.Validate refuses the connection.
    /// </summary>
    internal sealed class TwitterConnectionExtraValues : LicenseProvider
    {
        public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
        {
            if (allowExceptions)
                throw new LicenseException(type, instance, "No valid license was found for " + type.Name + ".");
            return null;
        }
    }
}
