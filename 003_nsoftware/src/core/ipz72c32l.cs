using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    internal class ipz72c32l {

    byte[] buffer;

    protected internal ipz72c32f d;

    protected internal ipz72c32as e;

    /// <exclude/>
    protected internal byte[] bw = new byte[0];

    /// <exclude/>
    protected internal ipz72c32i bx = null;

    /// <exclude/>
    public ipz72c32l(ipz72c32as output) {
      e = output;
      buffer = new byte[4096];
      d = new ipz72c32f();
    }

    /// <exclude/>
    public void b(int level) {
      d.b(level);
    }

    int Drain() {
      int count = d.b(buffer, 0, buffer.Length);
      int index = default;
      if (bx != null) {
        for (index = 0; index < count; index++) {
          // When bx is set, each output byte is XORed with bx's next value, and bx is then updated
          // with the byte before the XOR.
          byte value = (byte) (buffer[index] ^ bx.a());
          bx.a(buffer[index]);
          buffer[index] = value;
        }
      }
      if (count > 0) {
        e.a(buffer, 0, count);
      }
      int result = count;
      return result;
    }

    /// <exclude/>
    public virtual void a(byte[] data, int offset, int length) {
      while (length > 0) {
        int chunk = (length < 1000) ? length : 1000;
        d.a(data, offset, chunk);
        // Each chunk of at most 1000 bytes is drained fully before the next is fed, so the
        // deflater never holds more than one chunk of unread input.
        while (!d.c()) {
          // A drain that yields nothing while input remains would loop forever, so it is treated
          // as a failure.
          if (Drain() <= 0 && !d.c()) {
            throw new IOException("Failed to deflate input.");
          }
        }
        offset += chunk;
        length -= chunk;
      }
    }

    /// <exclude/>
    public virtual void c() {
      d.d();
      while (!d.g()) {
        Drain();
      }
      e.c();
    }

    /// <exclude/>
    public virtual void b() {
      d.e();
      while (!d.h()) {
        if (Drain() <= 0 && !d.h()) {
          throw new ipz72c32af(j2cs.JString.Wrap("Unable to deflate all input."));
        }
      }
      e.c();
    }

    /// <exclude/>
    protected internal void c(int value) {
      e.b((byte) value);
      e.b((byte) (value >> 8));
    }

    /// <exclude/>
    protected internal void a(int value) {
      // Writes the low 16 bits and then the high 16 bits, each low byte first, giving a
      // little-endian 32-bit value.
      c(value);
      c(value >> 16);
    }
    }

}
