using System.ComponentModel;

namespace nsoftware.core {
    /// <summary>
    /// Licence context used inside a web request: run time, no saved keys (the base class's answers).
    /// </summary>
    internal class ipz72c32z : LicenseContext {
    }

}
