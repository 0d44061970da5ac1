/*
 * Supplies Blob component licenses through the .NET LicenseProvider mechanism: at runtime it
 * reuses a key saved in the context and copies it onto the control; otherwise it fetches a key
 * from the store and saves it to the context.
 */
using System;
using System.ComponentModel;
using System.Text;

#region LicenseProvider
namespace nsoftware.InAzure {//Licenses
    internal sealed class BlobExtraValues : LicenseProvider
    {
        #region Public Methods
        public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
            int faultCode = 0;
            License license = null;
            if (null == context) return null;

            if (context.UsageMode == LicenseUsageMode.Runtime) {
                string savedLicenseKey = null;
                try {
                    savedLicenseKey = context.GetSavedLicenseKey(type, null);
                } catch (System.Security.SecurityException) {}
                if (null != savedLicenseKey) {
                    // The key gets a trailing NUL before byte encoding, and the cast requires
                    // instance to be a Blob.
                    license = new App.Caching.Responses.ByteLicense(System.Text.Encoding.Default.GetBytes(savedLicenseKey + "\0"));
                    Blob control = (Blob)instance;
                    control.RuntimeLicense = savedLicenseKey;
                }

                if (null != license)
                    return license;
            }

            if (null == license) {
                string key = null;
                try {
                    // Any lookup exception is swallowed, so a failed lookup leaves key null and
                    // nothing is saved.
                    key = App.Caching.Responses.LicenseStore.GetLicenseKey(11, type, ref faultCode);
                } catch (System.Exception) { }
                if (null != key) {
                    context.SetSavedLicenseKey(type, key);
                }
            }

            return new App.Caching.Responses.ByteLicense(null);
        }
        #endregion //Public Methods
    }
}
#endregion //LicenseProvider
