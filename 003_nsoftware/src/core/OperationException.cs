using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Error of a component operation: a code with its description, or a failed I/O operation.
    /// </summary>
    internal class OperationException : ComponentException {

    /// <exclude/>
    public OperationException(int code, JString description) : base(code, description, null) {
    }

    /// <exclude/>
    public OperationException(IOException ex) : base(-1, ComponentException.GetMessage(ex), ex) {
    }
    }

}
