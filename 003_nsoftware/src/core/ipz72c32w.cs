using System;
using System.Threading;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Base of the components: configuration settings, the pending error and how exceptions
    /// thrown by event handlers are treated.
    /// </summary>
    internal abstract class ipz72c32w : IDisposable {

    ipz72c32ai pendingError = null;

    int handlerErrors = 0;

    /// <summary>
    /// owner is the component that raises the events; the base keeps no reference to it.
    /// </summary>
    public ipz72c32w(object owner) {
    }

    /// <summary>
    /// Sets how an exception thrown by an event handler is treated: 0 rethrows it, any other value
    /// drops it.
    /// </summary>
    protected internal void d(int mode) {
      handlerErrors = mode;
    }

    /// <summary>
    /// Whether an exception thrown by an event handler is dropped.
    /// </summary>
    public bool z() {
      bool result = handlerErrors != 0;
      return result;
    }

    /// <summary>
    /// Called inside the work loops: gives other threads the processor for the given milliseconds,
    /// so that an Abort from another thread is seen.
    /// </summary>
    protected internal void e(int wait) {
      Thread.Sleep(wait);
    }

    /// <summary>
    /// The error kept for the next operation, or null.
    /// </summary>
    public ipz72c32ai t() {
      ipz72c32ai result = pendingError;
      return result;
    }

    /// <summary>
    /// Keeps an error for the next operation; null clears it.
    /// </summary>
    public void a(ipz72c32ai error) {
      pendingError = error;
    }

    /// <summary>
    /// Config: "name=value" sets a setting and returns "", "name" returns its value.
    /// </summary>
    public JString m(JString setting) {
      JString result = i(new ipz72c32j(setting));
      return result;
    }

    /// <summary>
    /// Answers one setting; the base knows none.
    /// </summary>
    protected internal virtual JString i(ipz72c32j option) {
      throw new ipz72c32m(101, JString.Concat(JString.Wrap("Unsupported configuration setting: "), option.b()));
    }

    /// <summary>
    /// The base holds nothing to release.
    /// </summary>
    public void Dispose() {
    }
    }

}
