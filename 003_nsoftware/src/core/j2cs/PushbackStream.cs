/*
 * Puts a fixed-size pushback buffer in front of another JStream's underlying stream and shares
 * that stream. Reads take bytes from the buffer while it holds any and otherwise go to the stream,
 * so data given to Unread comes back before new data. Available counts the buffered bytes plus
 * what remains in the stream.
 */
namespace nsoftware.core.j2cs {
  using System;
  using nsoftware.core;

  class PushbackStream : JStream {
    private byte[] buffer;
    private int position;
    private int count;

    internal PushbackStream(JStream source, int size) : base(JStream.GetStream(source)){
      // The checked cast to uint makes a negative size throw OverflowException instead of
      // allocating.
      buffer = new byte[checked((uint)size)]; position = 0; count = 0;
    }

    public override int Read() { int result; if(count > 0)result = this.ReadBuffered(); else result = base.Read(); return result; }
    /// <summary>
    /// While bytes are buffered, only buffered bytes are returned, even if fewer than requested:
    /// with 3 buffered and 10 asked, the call returns 3 and the next call reads the stream.
    /// </summary>
    public override int Read(byte[] data, int offset, int length) { int result; if(count > 0)result = this.ReadBuffered(data, offset, length); else result = base.Read(data, offset, length); return result; }
    public override int Available() { return count + base.Available(); }

    private int ReadBuffered() { count--; return buffer[position++]; }
    private int ReadBuffered(byte[] data, int offset, int length) {
      length = System.Math.Min(count, length);
      System.Array.Copy(buffer, position, data, offset, length);
      position += length;
      count -= length;
      return length;
    }

    /// <summary>
    /// First moves the still-unread buffered bytes to the front and then appends the new ones, so
    /// older pushed-back data is read first. For example, with position 2 and count 1, unreading 2
    /// bytes leaves count 3. The total cannot exceed the buffer size, or Array.Copy throws.
    /// </summary>
    public int Unread(byte[] data, int offset, int length) {
      System.Array.Copy(buffer, position, buffer, 0, count);
      position = 0;
      System.Array.Copy(data, offset, buffer, count, length);
      count += length;
      return length;
    }
  }
}
