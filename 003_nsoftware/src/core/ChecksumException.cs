using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// The checksum or the size stored after compressed data does not match the data.
    /// </summary>
    internal class ChecksumException : IOException {

    /// <exclude/>
    public ChecksumException(JString message) : base(JString.Unwrap(message)) {
    }
    }

}
