using System;
using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Error raised by the engine: a code (ab), a message and the exception that caused it.
    /// </summary>
    internal class ipz72c32ai : Exception {

    /// <summary>
    /// -1 when the error has no code of its own.
    /// </summary>
    internal int ab = -1;

    /// <exclude/>
    public ipz72c32ai(Exception cause) : base(cause.Message, cause) {
    }

    /// <exclude/>
    public ipz72c32ai(int code, JString message, Exception cause) : base(JString.Unwrap(message), cause) {
      ab = code;
    }

    /// <summary>
    /// The message.
    /// </summary>
    public JString a() {
      JString result = JString.Wrap(Message);
      return result;
    }

    /// <summary>
    /// The exception that caused this one, or null.
    /// </summary>
    public Exception b() {
      Exception result = InnerException;
      return result;
    }

    /// <summary>
    /// The message of an I/O error.
    /// </summary>
    public static JString a(IOException ex) {
      JString result = JString.Wrap(ex.Message);
      return result;
    }
    }

}
