using System.ComponentModel;

namespace nsoftware.core {
    /// <summary>
    /// Licence object holding a key; there is no licence without a key.
    /// </summary>
    internal class ipz72c32v : License {

    byte[] key;

    /// <exclude/>
    public ipz72c32v(byte[] key) {
      if (key == null) {
        throw new LicenseException(null, null, "No licence key was found.");
      }
      this.key = key;
    }

    /// <exclude/>
    public override string LicenseKey {
      get {
        string result = nsoftware.core.j2cs.JString.Unwrap(ipz72c32e.a(key));
        return result;
      }
    }

    /// <exclude/>
    public override void Dispose() {
      key = null;
    }
    }

}
