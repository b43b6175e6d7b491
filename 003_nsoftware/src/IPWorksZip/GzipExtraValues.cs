/*
 * Supplies license objects to the .NET LicenseProvider mechanism. At runtime it wraps a saved or
 * looked-up key and passes the result to ipz72c32h.a. Otherwise it looks up a key, stores it in
 * the context, and returns an object built from null.
 */
namespace nsoftware.IPWorksZip {
	using nsoftware.core;
	using System;
	using System.Reflection;
	using System.ComponentModel;
	using System.ComponentModel.Design;
	
	class GzipExtraValues : LicenseProvider {
		public override License GetLicense(LicenseContext context, Type type, Object instance, bool allowExceptions) {
			int flags = 0;
			nsoftware.core.ipz72c32v license = null;

			// A null context returns null without any lookup.
			if ( context == null ) {
				return license;
			}

			if ( context.UsageMode == LicenseUsageMode.Runtime ) {
				String lic = context.GetSavedLicenseKey(type, null);
				if ( Assembly.GetEntryAssembly() == null ) {
					if ( lic == null ) {
						lic = ipz72c32h.a(32, type, ref flags);
					}
				}
				if ( lic != null ) {
				  // The key gets a trailing NUL character before it is wrapped.
				  license =
				    new nsoftware.core.ipz72c32v(nsoftware.core.ipz72c32e.b(nsoftware.core.j2cs.JString.Wrap(lic + "\u0000")));
				}

				ipz72c32h.a(32, type, license);

				if ( license != null ) {
					return license;
				}
			}

			if ( license == null ) {
				String key = null;

				// Lookup failures are swallowed, so nothing is saved.
				try {
					key = ipz72c32h.a(32, type, ref flags);
				}
				catch (System.Exception) {
				}

				if ( key != null ) {
					context.SetSavedLicenseKey(type, key);
				}
			}

			return new ipz72c32v(null);
		}
	}
}
