/*
 * A license provider that returns null for a null context. At runtime it builds a license from the
 * key saved in the context and copies that key onto the instance. Otherwise it fetches a key from
 * LicenseStore, saves it into the context, and returns a license built from null.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Runtime.Remoting.Lifetime;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	    internal sealed class AzurerequestExtraValues : LicenseProvider {
		public override License GetLicense(LicenseContext context,
		                                   Type type, object instance, bool allowExceptions) {
			int stage = 0;
			ByteLicense lic = null;
			string val;
			if (context == null) {
				return null;
			}
			if (context.UsageMode == LicenseUsageMode.Runtime) {
				val = null;
				try {
					val = context.GetSavedLicenseKey(type, null);
				}
				catch (System.Security.SecurityException) {
					/* Some versions of VB crash on the above call, so we must catch SecurityException */
				}
				if (val != null) {
					// Appends a NUL terminator before encoding with Encoding.Default, so the
					// license bytes always end in a zero byte.
					lic = new ByteLicense(Encoding.Default.GetBytes(val + "\0"));
					Azurerequest c = (Azurerequest)instance;
					c.RuntimeLicense = val;
				}
				if (lic != null) {
					return lic;
				}
				
			}
			if (lic == null) {
				val = null;
				try {
					// Any exception here is swallowed and leaves val null, so nothing is saved
					// into the context.
					val = LicenseStore.GetLicenseKey(14, type, ref stage);
				} catch (Exception) {}
				if (val != null) {
					context.SetSavedLicenseKey(type, val);
				}
			}
			// Reached at design time or when no runtime key was saved; this license is built from
			// null whether or not a key was found above.
			return new ByteLicense(null);
		} /* GetLicense */
	} /* AzurerequestExtraValues */
}
