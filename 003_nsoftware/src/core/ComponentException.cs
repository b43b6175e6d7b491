using System;
using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Error raised by the engine: a code (errorCode), a message and the exception that caused it.
    /// </summary>
    internal class ComponentException : Exception {

    /// <summary>
    /// -1 when the error has no code of its own.
    /// </summary>
    internal int errorCode = -1;

    /// <exclude/>
    public ComponentException(Exception cause) : base(cause.Message, cause) {
    }

    /// <exclude/>
    public ComponentException(int code, JString message, Exception cause) : base(JString.Unwrap(message), cause) {
      errorCode = code;
    }

    /// <summary>
    /// The message.
    /// </summary>
    public JString GetMessage() {
      return JString.Wrap(Message);
    }

    /// <summary>
    /// The exception that caused this one, or null.
    /// </summary>
    public Exception GetCause() {
      return InnerException;
    }

    /// <summary>
    /// The message of an I/O error.
    /// </summary>
    public static JString GetMessage(IOException ex) {
      return JString.Wrap(ex.Message);
    }
    }

}
