#if COREDLL || COMPACT_FRAMEWORK
#else

using nsoftware.core.j2cs;

namespace nsoftware.core {
    internal class PendingBuffer {

    protected internal byte[] bytes;

    internal int start;

    internal int end;

    internal int bitBuffer;

    internal int bitCount;

    internal int growLimit;

    /// <exclude/>
    public PendingBuffer() {
      bytes = new byte[33068];
      growLimit = 33048;
    }

    /// <exclude/>
    public void Reset() {
      start = 0;
      end = 0;
      bitCount = 0;
    }

    /// <exclude/>
    public void Grow() {
      byte[] larger = new byte[bytes.Length * 2];
      System.Array.Copy(bytes, 0, larger, 0, bytes.Length);
      bytes = larger;
      growLimit = bytes.Length - 20;
    }

    /// <exclude/>
    public void AlignToByte() {
      if (end == bytes.Length) {
        Grow();
      }
      if (bitCount > 0) {
        bytes[end++] = (byte) bitBuffer;
      }
      if (bitCount > 8) {
        bytes[end++] = (byte) (bitBuffer >> 8);
      }
      bitBuffer = 0;
      bitCount = 0;
    }

    /// <exclude/>
    public void WriteBits(int bits, int length) {
      bitBuffer |= bits << bitCount;
      bitCount += length;
      if (bitCount >= 16) {
        if (end > growLimit) {
          Grow();
        }
        bytes[end++] = (byte) bitBuffer;
        bytes[end++] = (byte) (bitBuffer >> 8);
        bitBuffer >>= 16;
        bitCount -= 16;
      }
    }

    /// <exclude/>
    public bool IsEmpty() {
      return end == 0;
    }

    /// <exclude/>
    public int ReadPending(byte[] buffer, int offset, int length) {
      int count;
      if (bitCount >= 8) {
        bytes[end++] = (byte) bitBuffer;
        bitBuffer >>= 8;
        bitCount -= 8;
      }
      if (length > end - start) {
        length = end - start;
        System.Array.Copy(bytes, start, buffer, offset, length);
        start = 0;
        end = 0;
      }
      else {
        System.Array.Copy(bytes, start, buffer, offset, length);
        start += length;
      }
      count = length;
      return count;
    }

    }

}
#endif
