using System;
using System.ComponentModel;

namespace nsoftware.core {
    /// <summary>
    /// Licence keys: none is installed, so the lookup finds no key and every validation is refused
    /// with a LicenseException.
    /// </summary>
    internal class ipz72c32h {

    /// <summary>
    /// Looks up the key of a product.
    /// </summary>
    public static string a(int product, Type type, ref int flags) {
      throw new LicenseException(type, null, "No licence key was found for " + type.FullName + ".");
    }

    /// <summary>
    /// Validates a licence object.
    /// </summary>
    public static void a(int product, Type type, License license) {
      throw new LicenseException(type, null, "The licence of " + type.FullName + " is not valid.");
    }

    /// <summary>
    /// Validates a key given at construction.
    /// </summary>
    public static void a(int product, Type type, string key) {
      throw new LicenseException(type, null, "The licence key given for " + type.FullName + " is not valid.");
    }
    }

}
