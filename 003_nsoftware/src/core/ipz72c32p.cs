using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// The checksum or the size stored after compressed data does not match the data.
    /// </summary>
    internal class ipz72c32p : IOException {

    /// <exclude/>
    public ipz72c32p(JString message) : base(JString.Unwrap(message)) {
    }
    }

}
