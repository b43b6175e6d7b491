using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Error of a component operation: a code with its description, or a failed I/O operation.
    /// </summary>
    internal class ipz72c32m : ipz72c32ai {

    /// <exclude/>
    public ipz72c32m(int code, JString description) : base(code, description, null) {
    }

    /// <exclude/>
    public ipz72c32m(IOException ex) : base(-1, ipz72c32ai.a(ex), ex) {
    }
    }

}
