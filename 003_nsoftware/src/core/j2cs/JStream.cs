/*
 * Wraps a Stream with read conventions where the end of data is -1 instead of 0. The parameterless
 * constructor uses an in-memory stream. GetStream exposes the underlying stream, so wrappers such
 * as PushbackStream can share it.
 */
namespace nsoftware.core.j2cs {
  using System.IO;
  using nsoftware.core;

  internal class JStream {
    protected internal Stream stream;

    internal JStream(Stream source) { stream = source; }

    internal JStream() { stream = new MemoryStream(); }

    public static System.IO.Stream GetStream(JStream source) { return source.stream; }

    /// <summary>
    /// Needs a seekable stream, since it uses Length and Position; the remaining byte count is cast
    /// to int.
    /// </summary>
    public virtual int Available() { return (int)(stream.Length - stream.Position); }

    public virtual int Read() { return stream.ReadByte(); }

    /// <summary>
    /// A zero-byte read becomes -1, so callers stop at -1; a request with count 0 also returns -1.
    /// </summary>
    public virtual int Read(byte[] buffer, int offset, int count) { int read = stream.Read(buffer, offset, count); return (read == 0 ? -1 : read); }

    public virtual void Write(byte[] buffer, int offset, int count) { stream.Write(buffer, offset, count); }

    public virtual void Close() { if(stream != null)stream.Close(); }

    public virtual void Flush() { stream.Flush(); }
  }
}
