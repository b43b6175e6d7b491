/*
 * Wraps an internal GzipEngine as a Component. The constructor creates the engine and gives it
 * defaults that match the DefaultValue attributes (empty paths, compression level 4, streaming
 * off), then validates a license. Properties and methods forward to the engine, and setters and
 * methods turn any ComponentException into IPWorksZipGzipException. The engine calls back through
 * the IArchiveEvents Fire methods. Each one builds an event-args object, runs the subscribed
 * handlers (on the InvokeThrough control's thread when needed) and copies writable fields back
 * into the engine's one-element arrays. Dispose releases the license and then the engine.
 */
namespace nsoftware.IPWorksZip {
  using System;
  using System.Net;
  using System.ComponentModel;
  using System.Runtime.CompilerServices;
  using System.Web;
  using nsoftware.core;
  using nsoftware.core.j2cs;
  using System.Runtime.Serialization;
  using System.Security.Permissions;

  /// <summary>
  /// Base public exception: carries an integer Code next to the message and cause, and keeps it
  /// across serialization.
  /// </summary>
  [System.Serializable()]
  public class IPWorksZipException : System.SystemException {
    /// <summary>
    /// -1 stays as the code whenever the exception is not built from an ComponentException.
    /// </summary>
    private int code = -1;

    /// <summary>
    /// Reads the "code" entry written by GetObjectData; if that entry is missing,
    /// SerializationInfo.GetValue throws instead of leaving -1.
    /// </summary>
    protected IPWorksZipException(SerializationInfo si, StreamingContext sc) : base (si, sc) {
      code = (int) si.GetValue("code", typeof(int));
    }

    [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
    public override void GetObjectData(SerializationInfo info, StreamingContext context) {
      base.GetObjectData(info, context);
      // The key must stay "code" to match what the deserialization constructor reads back.
      info.AddValue("code", code);
    }


    public IPWorksZipException() { }
    public IPWorksZipException(string msg) : base(msg) { }
    /// <summary>
    /// When e is a ComponentException, its inner exception becomes the cause and its errorCode becomes
    /// Code, so callers see the underlying fault rather than the internal wrapper.
    /// </summary>
    public IPWorksZipException(string msg, Exception e) : base(msg, e is ComponentException ? e.InnerException : e) {
      if (e is ComponentException)
        code = ((ComponentException) e).errorCode;
    }

    /// <summary>
    /// Message and cause both come from the internal exception, and Code takes its errorCode.
    /// </summary>
    internal IPWorksZipException(ComponentException e) : base(JString.Unwrap(e.GetMessage()), e.GetCause()) {
      code = e.errorCode;
    }

    public int Code { get {
      int result = code;
      return (result);
    }
 }
  }

  /// <summary>
  /// Gzip-specific subtype so callers can catch this component's failures apart from others; it
  /// adds no state of its own.
  /// </summary>
  [System.Serializable()]
  public class IPWorksZipGzipException : IPWorksZipException {
    public IPWorksZipGzipException() { }
    public IPWorksZipGzipException(string msg) : base(msg) { }
    public IPWorksZipGzipException(string msg, Exception e) : base(msg, e) { }

    /// <summary>
    /// Restoring Code is left to the base constructor, which reads the "code" entry.
    /// </summary>
    protected IPWorksZipGzipException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
    public override void GetObjectData(SerializationInfo info, StreamingContext context) {
      base.GetObjectData(info, context);
    }

    /// <summary>
    /// Used by every property and method of Gzip to turn an internal ComponentException into the public
    /// exception type.
    /// </summary>
    internal IPWorksZipGzipException(ComponentException e) : base (e) { }
  }

  /// <summary>
  /// Index comes from the engine's index argument in FireBeginFile and is read-only to handlers.
  /// </summary>
  public class GzipBeginFileEventArgs : EventArgs {
internal int _Index;
public int Index { get {
int result = _Index;
return (result);
 } }
public GzipBeginFileEventArgs(){}
  }

  public class GzipEndFileEventArgs : EventArgs {
internal int _Index;
public int Index { get {
int result = _Index;
return (result);
 } }
public GzipEndFileEventArgs(){}
  }

  /// <summary>
  /// Only Ignore is writable; its value after the handlers run is copied back into the engine's
  /// ignore flag.
  /// </summary>
  public class GzipErrorEventArgs : EventArgs {
internal string _Description;
public string Description { get {
string result = _Description;
return (result);
 } }
internal int _ErrorCode;
public int ErrorCode { get {
int result = _ErrorCode;
return (result);
 } }
internal int _Index;
public int Index { get {
int result = _Index;
return (result);
 } }
internal string _Filename;
public string Filename { get {
string result = _Filename;
return (result);
 } }
internal bool _Ignore;
public bool Ignore {
get {
bool result = _Ignore;
return (result);
}
set {
_Ignore = value;
}
}
public GzipErrorEventArgs(){}
  }

  /// <summary>
  /// Both Filename and Overwrite are writable, and both are copied back to the engine when the
  /// handlers return.
  /// </summary>
  public class GzipOverwriteEventArgs : EventArgs {
internal string _Filename;
public string Filename {
get {
string result = _Filename;
return (result);
}
set {
_Filename = value;
}
}
internal bool _Overwrite;
public bool Overwrite {
get {
bool result = _Overwrite;
return (result);
}
set {
_Overwrite = value;
}
}
public GzipOverwriteEventArgs(){}
  }

  public class GzipProgressEventArgs : EventArgs {
/// <summary>
/// Holds the very array the engine passed to FireProgress, not a copy.
/// </summary>
internal byte[] _DataB;
public byte[] DataB { get {
byte[] result = _DataB;
return (result);
 } }
    /// <summary>
    /// Converts DataB again through ByteStrings.FromBytes on every read.
    /// </summary>
    public string Data { get {
    return nsoftware.core.j2cs.ByteStrings.FromBytes(DataB);
  } }
internal string _Filename;
public string Filename { get {
string result = _Filename;
return (result);
 } }
internal long _BytesProcessed;
public long BytesProcessed { get {
long result = _BytesProcessed;
return (result);
 } }
internal int _PercentProcessed;
public int PercentProcessed { get {
int result = _PercentProcessed;
return (result);
 } }
public GzipProgressEventArgs(){}
  }

  [LicenseProvider(typeof(GzipExtraValues))]
  public class Gzip :
    System.ComponentModel.Component, IGzipEvents
  {
    /// <summary>
    /// Created in the constructor; every property, method and Fire callback goes through this
    /// engine.
    /// </summary>
    internal GzipEngine obj;

    #region Object Lifecycle

    /// <summary>
    /// Set only by the plain LicenseManager.Validate branch of the constructor, and released in
    /// MyDispose.
    /// </summary>
    private System.ComponentModel.License lob;

private static object GetHttpContextBase() {
  return (HttpContext.Current);
}

/// <summary>
/// Returns null on any failure to reach HttpContext.Current, so callers can treat "no context" and
/// "cannot ask" the same way.
/// </summary>
private static object GetHttpContext(){
  try {
    return GetHttpContextBase();
  }
  catch {
    return null;
  }
}

/// <summary>
/// True only inside a current HTTP request whose UserHostAddress equals the first address resolved
/// for this machine's host name, or starts with "127.0.0."; any exception, including a failed DNS
/// lookup, gives false.
/// </summary>
private static bool FromLocalHostBase() {
  object obj = GetHttpContext();
  if (obj != null) {
    try {
      HttpContext context = (HttpContext)obj;
      string localhostIp = System.Net.Dns.Resolve(System.Net.Dns.GetHostName()).AddressList[0].ToString();
      if(context.Request.UserHostAddress.Equals(localhostIp) ||
        (context.Request.UserHostAddress.StartsWith("127.0.0.")))
      return true;
    }
    catch (Exception){}
  }

  return false;
}

/// <summary>
/// Second catch-all, so a failure anywhere in the local-host check is reported as "not local".
/// </summary>
private static bool FromLocalHost(){
  try{
    return FromLocalHostBase();
  }
  catch{
    return false;
  }
}

    public Gzip() : this(null, null) {}
    public Gzip(IContainer container) : this(container, null) {}
    public Gzip(String initstr) : this(null, initstr) {}
    public Gzip(IContainer container, String initstr) {
      String ins = initstr;
      // Adding to the container lets the container dispose this component along with itself.
      if (container != null)
        container.Add(this);
      try {
        obj = new GzipEngine(this, this);
        obj.SetArchiveFile(JString.Wrap(""));
        obj.SetCompressionLevel(4);
        obj.SetEnableStreaming(false);
        obj.SetExtractToPath(JString.Wrap(""));
        obj.SetFileCompressedName(JString.Wrap(""));
        obj.SetFileDecompressedName(JString.Wrap(""));

      }
      catch (ComponentException) {}
      // Three license paths: an init string goes to ipz72c32h.a; a request from the local host
      // skips validation; otherwise a runtime web request validates under a temporary license
      // context, and any other case uses LicenseManager.Validate and keeps the license in lob.
      if (ins != null) {
        ipz72c32h.a(32, typeof(Gzip), ins);

      } else if (!FromLocalHost()) {
        if(GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
          LicenseContext prevContext;
          // Locking on the LicenseManager type serializes the swap of the process-wide
          // CurrentContext, and LockContext with the private lock object stops other code from
          // changing it until UnlockContext.
          lock(typeof(LicenseManager)) {
            prevContext = LicenseManager.CurrentContext;
            try {
              LicenseManager.CurrentContext = new ipz72c32z();
              LicenseManager.LockContext(licenseManagerLock);
              LicenseManager.Validate(typeof(Gzip), this);
            }
            catch (Exception){
              int code = 0;
              // A failed validation in the web path is passed on to ipz72c32h.a with a code of 0
              // instead of escaping the constructor.
              ipz72c32h.a(32, typeof(Gzip), ref code);
            }
            finally {
              // The finally block unlocks and restores the previous context even when Validate
              // throws, so other components see the original context.
              LicenseManager.UnlockContext(licenseManagerLock);
              LicenseManager.CurrentContext = prevContext;
            }
          }

        } else {
          lob = LicenseManager.Validate(typeof(Gzip), this);

        }
      }
    }
    /// <summary>
    /// The same object must be passed to both LockContext and UnlockContext, so it is a single
    /// static instance.
    /// </summary>
    private static readonly object licenseManagerLock = new object();

    /// <summary>
    /// Releases the license before the engine; lob is cleared so a second call skips the license.
    /// </summary>
    private void MyDispose() {
    if(lob != null) {
      lob.Dispose();
      lob = null;
    }

      obj.Dispose();
    }

    protected override void Dispose(bool disposing) {
      try {
        // The finally block makes sure base.Dispose still runs when disposing the license or
        // engine throws.
        MyDispose();
      } finally {
        base.Dispose(disposing);
      }
    }
    #endregion

    #region Events

    public delegate void OnBeginFileHandler(object sender, GzipBeginFileEventArgs e);
    public delegate void OnEndFileHandler(object sender, GzipEndFileEventArgs e);
    public delegate void OnErrorHandler(object sender, GzipErrorEventArgs e);
    public delegate void OnOverwriteHandler(object sender, GzipOverwriteEventArgs e);
    public delegate void OnProgressHandler(object sender, GzipProgressEventArgs e);

    private Gzip.OnBeginFileHandler beginFileHandler;
    private Gzip.OnEndFileHandler endFileHandler;
    private Gzip.OnErrorHandler errorHandler;
    private Gzip.OnOverwriteHandler overwriteHandler;
    private Gzip.OnProgressHandler progressHandler;


    /// <summary>
    /// Always returns an empty string, and assignments are ignored.
    /// </summary>
    public string About {
      get { return "";}
      set {}
    }

    public event Gzip.OnBeginFileHandler OnBeginFile {
      // The Synchronized add and remove lock on the instance, so concurrent subscribers do not
      // lose each other's handlers.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        beginFileHandler += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        beginFileHandler -= value;
      }
    }
    public event Gzip.OnEndFileHandler OnEndFile {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        endFileHandler += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        endFileHandler -= value;
      }
    }
    public event Gzip.OnErrorHandler OnError {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        errorHandler += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        errorHandler -= value;
      }
    }
    public event Gzip.OnOverwriteHandler OnOverwrite {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        overwriteHandler += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        overwriteHandler -= value;
      }
    }
    public event Gzip.OnProgressHandler OnProgress {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        progressHandler += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        progressHandler -= value;
      }
    }

    #endregion

    #region InvokeThrough

    /// <summary>
    /// When set and InvokeRequired is true, the Fire methods run handlers on this control's thread
    /// instead of the engine's thread.
    /// </summary>
    System.Windows.Forms.Control invoker;
    [Browsable(true)]
    public System.Windows.Forms.Control InvokeThrough {
    get {
      return invoker;
    }
    set {
      invoker = value;
    }
  }

    #endregion

    #region EventSinks
    void IArchiveEvents.FireBeginFile(int index) {
      // With no subscribers nothing is built or raised.
      if (beginFileHandler != null) {
        GzipBeginFileEventArgs ee = new GzipBeginFileEventArgs();
      ee._Index = index;
        try {
          if (invoker != null && invoker.InvokeRequired) {
            // Posts the handler to the control's thread, then waits in 10 ms steps until it
            // finishes; EndInvoke surfaces any handler exception to the catch below.
            IAsyncResult ar = invoker.BeginInvoke(beginFileHandler, new object[] {this, ee});
            object syncObj = this;
            while(!ar.IsCompleted)
              System.Threading.Monitor.Wait(syncObj, 10);
            invoker.EndInvoke(ar);
          } else {
            beginFileHandler(this, ee);
          }
        } catch(Exception ee_){
        ComponentException wrapped = new ComponentException(ee_);
          // A handler exception is rethrown, wrapped, unless obj.DropsHandlerErrors() returns true, in
          // which case it is dropped and processing continues.
          if (!obj.DropsHandlerErrors()) {
          throw wrapped;
        }
      }
    }
    }

    void IArchiveEvents.FireEndFile(int index) {
      if (endFileHandler != null) {
        GzipEndFileEventArgs ee = new GzipEndFileEventArgs();
      ee._Index = index;
        try {
          if (invoker != null && invoker.InvokeRequired) {
            IAsyncResult ar = invoker.BeginInvoke(endFileHandler, new object[] {this, ee});
            object syncObj = this;
            while(!ar.IsCompleted)
              System.Threading.Monitor.Wait(syncObj, 10);
            invoker.EndInvoke(ar);
          } else {
            endFileHandler(this, ee);
          }
        } catch(Exception ee_){
        ComponentException wrapped = new ComponentException(ee_);
          if (!obj.DropsHandlerErrors()) {
          throw wrapped;
        }
      }
    }
    }

    /// <summary>
    /// The ignore array acts as an in/out parameter: it goes in as the initial Ignore value, and
    /// the handler's final choice is written back to element 0.
    /// </summary>
    void IArchiveEvents.FireError(JString description, int errorCode, int index, JString filename, bool[] ignore) {
      if (errorHandler != null) {
        GzipErrorEventArgs ee = new GzipErrorEventArgs();
      ee._Description = JString.Unwrap(description);
      ee._ErrorCode = errorCode;
      ee._Index = index;
      ee._Filename = JString.Unwrap(filename);
      ee._Ignore = ignore[0];
        try {
          if (invoker != null && invoker.InvokeRequired) {
            IAsyncResult ar = invoker.BeginInvoke(errorHandler, new object[] {this, ee});
            object syncObj = this;
            while(!ar.IsCompleted)
              System.Threading.Monitor.Wait(syncObj, 10);
            invoker.EndInvoke(ar);
          } else {
            errorHandler(this, ee);
          }
        } catch(Exception ee_){
        ComponentException wrapped = new ComponentException(ee_);
          if (!obj.DropsHandlerErrors()) {
          throw wrapped;
        }
      }
      // This runs after the try, so it is reached when the handlers succeed or their exception is
      // dropped, but not when the wrapped exception is rethrown.
      ignore[0] = ee._Ignore;
    }
    }

    /// <summary>
    /// Both arrays are in/out: a handler can change the target file name as well as decide whether
    /// to overwrite, and both are written back.
    /// </summary>
    void IArchiveEvents.FireOverwrite(JString[] filename, bool[] overwrite) {
      if (overwriteHandler != null) {
        GzipOverwriteEventArgs ee = new GzipOverwriteEventArgs();
      ee._Filename = JString.Unwrap(filename[0]);
      ee._Overwrite = overwrite[0];
        try {
          if (invoker != null && invoker.InvokeRequired) {
            IAsyncResult ar = invoker.BeginInvoke(overwriteHandler, new object[] {this, ee});
            object syncObj = this;
            while(!ar.IsCompleted)
              System.Threading.Monitor.Wait(syncObj, 10);
            invoker.EndInvoke(ar);
          } else {
            overwriteHandler(this, ee);
          }
        } catch(Exception ee_){
        ComponentException wrapped = new ComponentException(ee_);
          if (!obj.DropsHandlerErrors()) {
          throw wrapped;
        }
      }
      filename[0] = JString.Wrap(ee._Filename);
      overwrite[0] = ee._Overwrite;
    }
    }

    void IArchiveEvents.FireProgress(byte[] data, JString filename, long bytesProcessed, int percentProcessed) {
      if (progressHandler != null) {
        GzipProgressEventArgs ee = new GzipProgressEventArgs();
      ee._DataB = data;
      ee._Filename = JString.Unwrap(filename);
      ee._BytesProcessed = bytesProcessed;
      ee._PercentProcessed = percentProcessed;
        try {
          if (invoker != null && invoker.InvokeRequired) {
            IAsyncResult ar = invoker.BeginInvoke(progressHandler, new object[] {this, ee});
            object syncObj = this;
            while(!ar.IsCompleted)
              System.Threading.Monitor.Wait(syncObj, 10);
            invoker.EndInvoke(ar);
          } else {
            progressHandler(this, ee);
          }
        } catch(Exception ee_){
        ComponentException wrapped = new ComponentException(ee_);
          if (!obj.DropsHandlerErrors()) {
          throw wrapped;
        }
      }
    }
    }

    #endregion


    #region Properties

    /// <summary>
    /// Setters turn engine errors into the public exception type; getters pass the engine's values
    /// through unchanged.
    /// </summary>
    [DefaultValue("")]
    public string ArchiveFile {
      get {
        return JString.Unwrap(obj.GetArchiveFile());
      }
      set {
        try {
        obj.SetArchiveFile(JString.Wrap(value));
        }
        catch (ComponentException ex) {
          throw new IPWorksZipGzipException(ex);
        }
      }
    }

    [DefaultValue(4)]
    public int CompressionLevel {
      get {
        return obj.GetCompressionLevel();
      }
      set {
        try {
        obj.SetCompressionLevel(value);
        }
        catch (ComponentException ex) {
          throw new IPWorksZipGzipException(ex);
        }
      }
    }

    [DefaultValue(false)]
    public bool EnableStreaming {
      get {
        return obj.GetEnableStreaming();
      }
      set {
        try {
        obj.SetEnableStreaming(value);
        }
        catch (ComponentException ex) {
          throw new IPWorksZipGzipException(ex);
        }
      }
    }

    [DefaultValue("")]
    public string ExtractToPath {
      get {
        return JString.Unwrap(obj.GetExtractToPath());
      }
      set {
        try {
        obj.SetExtractToPath(JString.Wrap(value));
        }
        catch (ComponentException ex) {
          throw new IPWorksZipGzipException(ex);
        }
      }
    }

    /// <summary>
    /// Read-only; the value is whatever the engine holds, with no conversion here.
    /// </summary>
    [DefaultValue(0)]
    public long FileCompressedDate {
      get {
        return obj.GetFileCompressedDate();
      }
    }

    [DefaultValue("")]
    public string FileCompressedName {
      get {
        return JString.Unwrap(obj.GetFileCompressedName());
      }
      set {
        try {
        obj.SetFileCompressedName(JString.Wrap(value));
        }
        catch (ComponentException ex) {
          throw new IPWorksZipGzipException(ex);
        }
      }
    }

    [DefaultValue("")]
    public string FileDecompressedName {
      get {
        return JString.Unwrap(obj.GetFileDecompressedName());
      }
      set {
        try {
        obj.SetFileDecompressedName(JString.Wrap(value));
        }
        catch (ComponentException ex) {
          throw new IPWorksZipGzipException(ex);
        }
      }
    }

    /// <summary>
    /// Read-only, asked of the engine on each read.
    /// </summary>
    [DefaultValue(false)]
    public bool HasMoreData {
      get {
        return obj.HasMoreData();
      }
    }

    #endregion

    #region Methods
    /// <summary>
    /// Passes the configuration string to the engine and returns the engine's reply unwrapped to a
    /// .NET string.
    /// </summary>
    public string Config(string configurationString) {
      try {
        return JString.Unwrap(obj.Config(JString.Wrap(configurationString)));
      }
      catch (ComponentException ex) {
        throw new IPWorksZipGzipException(ex);
      }
    }
    /// <summary>
    /// Each action method forwards to the engine with no state of its own; a ComponentException
    /// becomes IPWorksZipGzipException and keeps its message, cause and errorCode.
    /// </summary>
    public void Abort() {
      try {
      obj.Abort();
      }
      catch (ComponentException ex) {
        throw new IPWorksZipGzipException(ex);
      }
    }
    public void Compress() {
      try {
      obj.Compress();
      }
      catch (ComponentException ex) {
        throw new IPWorksZipGzipException(ex);
      }
    }
    public void Extract() {
      try {
      obj.Extract();
      }
      catch (ComponentException ex) {
        throw new IPWorksZipGzipException(ex);
      }
    }
    public void ExtractAll() {
      try {
      obj.ExtractAll();
      }
      catch (ComponentException ex) {
        throw new IPWorksZipGzipException(ex);
      }
    }
    public void Scan() {
      try {
      obj.Scan();
      }
      catch (ComponentException ex) {
        throw new IPWorksZipGzipException(ex);
      }
    }

    #endregion
  }

}
