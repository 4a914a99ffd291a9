/*
 * Acts as the LicenseProvider that the connection's attribute names, so LicenseManager.Validate in
 * the constructor ends up here. In runtime mode, a saved key from the context becomes both the
 * returned license and the connection's RuntimeLicense. Otherwise a status string from the trial
 * or regular validator is saved into the context, and an empty LicenseData is returned. A null
 * context returns null.
 */
#pragma warning disable 1591

using System;
using System.Text;
using System.ComponentModel;
using SshTransport;

namespace System.Data.CData.MySQL {

	//
	// CLR System.ComponentModel.LicenseProvider
	//

	sealed class MySQLConnectionExtraValues : System.ComponentModel.LicenseProvider {

        public override System.ComponentModel.License GetLicense(System.ComponentModel.LicenseContext context, Type type, object instance, bool allowExceptions) {
			int daysLeft = 0;
			LicenseData key = null;
            if(null == context) {
                return null;
            }

            if (context.UsageMode == LicenseUsageMode.Runtime)
            {
				string savedLicenseKey = context.GetSavedLicenseKey(type, null);
                if (savedLicenseKey != null)
                {
					// The saved string gets a trailing NUL character and is encoded with
					// Encoding.Default. The cast of instance to MySQLConnection throws if another
					// type is passed.
					key = new LicenseData(System.Text.Encoding.Default.GetBytes(savedLicenseKey + (char)0));
					System.Data.CData.MySQL.MySQLConnection connection = (System.Data.CData.MySQL.MySQLConnection)instance;
					connection.RuntimeLicense = savedLicenseKey;
                }
                if (key != null)
                {
                    return key;
                }
            }

            if (key == null)
            {
                string str = null;
				try {
					if (TrialLicenseValidator.IsTrialLicense()) {
						str = TrialLicenseValidator.GetLicenseStatus(1, type, ref daysLeft);
					} else {
						str = LicenseKeyValidator.GetLicenseStatus(1, type, ref daysLeft);
					}
				} catch (Exception) { }

                // The key is saved only when a status string was obtained. Validator exceptions
                // are swallowed above, which leaves str null in that case.
                if (str != null)
                {
                    context.SetSavedLicenseKey(type, str);
                }
            }

            return new LicenseData(null);
        }
	}
}

#pragma warning restore 1591
