using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// The deflater could not complete a request.
    /// </summary>
    internal class DeflaterException : IOException {

    /// <exclude/>
    public DeflaterException(JString message) : base(JString.Unwrap(message)) {
    }
    }

}
