using System;
using System.Threading;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Base of the components: configuration settings, the pending error and how exceptions
    /// thrown by event handlers are treated.
    /// </summary>
    internal abstract class ComponentBase : IDisposable {

    ComponentException pendingError = null;

    int handlerErrors = 0;

    /// <summary>
    /// owner is the component that raises the events; the base keeps no reference to it.
    /// </summary>
    public ComponentBase(object owner) {
    }

    /// <summary>
    /// Sets how an exception thrown by an event handler is treated: 0 rethrows it, any other value
    /// drops it.
    /// </summary>
    protected internal void SetHandlerErrorMode(int mode) {
      handlerErrors = mode;
    }

    /// <summary>
    /// Whether an exception thrown by an event handler is dropped.
    /// </summary>
    public bool DropsHandlerErrors() {
      return handlerErrors != 0;
    }

    /// <summary>
    /// Called inside the work loops: gives other threads the processor for the given milliseconds,
    /// so that an Abort from another thread is seen.
    /// </summary>
    protected internal void Pause(int wait) {
      Thread.Sleep(wait);
    }

    /// <summary>
    /// The error kept for the next operation, or null.
    /// </summary>
    public ComponentException GetPendingError() {
      return pendingError;
    }

    /// <summary>
    /// Keeps an error for the next operation; null clears it.
    /// </summary>
    public void SetPendingError(ComponentException error) {
      pendingError = error;
    }

    /// <summary>
    /// Config: "name=value" sets a setting and returns "", "name" returns its value.
    /// </summary>
    public JString Config(JString setting) {
      return HandleConfigSetting(new ConfigSetting(setting));
    }

    /// <summary>
    /// Answers one setting; the base knows none.
    /// </summary>
    protected internal virtual JString HandleConfigSetting(ConfigSetting option) {
      throw new OperationException(101, JString.Concat(JString.Wrap("Unsupported configuration setting: "), option.GetName()));
    }

    /// <summary>
    /// The base holds nothing to release.
    /// </summary>
    public void Dispose() {
    }
    }

}
