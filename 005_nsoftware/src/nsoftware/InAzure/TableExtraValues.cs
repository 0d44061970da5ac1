/*
 * Supplies licenses for Table: at runtime a key saved in the license context is returned as a
 * ByteLicense over its zero-terminated bytes and copied to the Table instance. Otherwise a key is
 * fetched from LicenseStore, saved into the context, and a ByteLicense over null is returned.
 */
using System;
using System.ComponentModel;
using App.Caching.Responses;
namespace nsoftware.InAzure
{
	internal sealed class TableExtraValues : LicenseProvider
	{
		public override License GetLicense(LicenseContext context, Type type, Object instance, bool allowExceptions) {
			int _retcode_ = 0;
			ByteLicense lic = null;
			string licKey;
			// A null context yields no license at all.
			if (null == context) return null;
			if (context.UsageMode == LicenseUsageMode.Runtime) {
				licKey = null;
				try {
					licKey = context.GetSavedLicenseKey(type, null);
				}
				catch (System.Security.SecurityException) {}
				if (licKey != null) { //Use cached key to save time.
					lic = new ByteLicense(System.Text.Encoding.Default.GetBytes(licKey+((char)(0))));
					Table comp = (Table)instance;
					comp.RuntimeLicense = licKey;
				}
				if (lic != null) return lic;
			}
			if (lic == null) {
				licKey = null;
				try {
					licKey = LicenseStore.GetLicenseKey(13, type, ref _retcode_);
				}catch (Exception) {}
				if (licKey != null) context.SetSavedLicenseKey(type, licKey);
			}
			return new ByteLicense(null);
		}
	}
}
