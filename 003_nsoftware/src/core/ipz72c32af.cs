using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// The deflater could not complete a request.
    /// </summary>
    internal class ipz72c32af : IOException {

    /// <exclude/>
    public ipz72c32af(JString message) : base(JString.Unwrap(message)) {
    }
    }

}
