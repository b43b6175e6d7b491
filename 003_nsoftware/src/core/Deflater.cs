/*
 * Compresses bytes through a Zlib deflate stream and passes each block, up to 4096 bytes, to an
 * IDeflaterOutput. Write feeds input and drains zlib until it asks for more; Flush and Finish
 * drain until zlib reports flushed or finished, then flush the destination. When cipher is set,
 * every drained block is XORed before it is passed on.
 */
using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    internal class Deflater {

    byte[] buffer;

    protected internal Zlib zlib;

    protected internal IDeflaterOutput destination;

    /// <exclude/>
    protected internal byte[] bw = new byte[0];

    /// <exclude/>
    protected internal IByteCipher cipher = null;

    /// <exclude/>
    public Deflater(IDeflaterOutput output) {
      destination = output;
      buffer = new byte[4096];
      zlib = new Zlib();
    }

    /// <exclude/>
    public void SetLevel(int level) {
      zlib.SetLevel(level);
    }

    int Drain() {
      int count = zlib.Deflate(buffer, 0, buffer.Length);
      int index = default;
      if (cipher != null) {
        for (index = 0; index < count; index++) {
          // When cipher is set, each output byte is XORed with cipher's next value, and cipher is
          // then updated with the byte before the XOR.
          byte value = (byte) (buffer[index] ^ cipher.NextKeyByte());
          cipher.UpdateKeys(buffer[index]);
          buffer[index] = value;
        }
      }
      if (count > 0) {
        destination.WriteOutput(buffer, 0, count);
      }
      return count;
    }

    /// <exclude/>
    public virtual void Write(byte[] data, int offset, int length) {
      while (length > 0) {
        // Input goes to zlib at most 1000 bytes at a time: 2500 bytes are fed as 1000, 1000 and
        // 500.
        int chunk = (length < 1000) ? length : 1000;
        zlib.SetInput(data, offset, chunk);
        while (!zlib.NeedsInput()) {
          // A drain that yields no bytes while zlib still holds input means no progress, so this
          // throws instead of looping forever.
          if (Drain() <= 0 && !zlib.NeedsInput()) {
            throw new IOException("Failed to deflate input.");
          }
        }
        offset += chunk;
        length -= chunk;
      }
    }

    /// <exclude/>
    public virtual void Finish() {
      zlib.Finish();
      while (!zlib.IsFinished()) {
        Drain();
      }
      destination.FlushOutput();
    }

    /// <exclude/>
    public virtual void Flush() {
      zlib.SyncFlush();
      while (!zlib.IsFlushed()) {
        if (Drain() <= 0 && !zlib.IsFlushed()) {
          throw new DeflaterException(j2cs.JString.Wrap("Unable to deflate all input."));
        }
      }
      destination.FlushOutput();
    }

    /// <exclude/>
    protected internal void WriteShort(int value) {
      // Little-endian and written straight to the destination, bypassing zlib and cipher: 0x1234
      // becomes 0x34 then 0x12.
      destination.WriteOutputByte((byte) value);
      destination.WriteOutputByte((byte) (value >> 8));
    }

    /// <exclude/>
    protected internal void WriteInt(int value) {
      WriteShort(value);
      WriteShort(value >> 16);
    }
    }

}
