using System;
using System.IO;
using System.Runtime.InteropServices;

namespace nsoftware.core {
    /// <summary>
    /// Deflater over the machine's zlib (libz.so.1), writing raw deflate data without a zlib header.
    /// Input given to SetInput() must stay unchanged until NeedsInput() says it is used up.
    /// </summary>
    internal unsafe class Zlib {

    /// <summary>
    /// zlib's z_stream; uLong fields are pointer-sized as on Linux.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct z_stream {
      public byte* next_in;
      public uint avail_in;
      public UIntPtr total_in;
      public byte* next_out;
      public uint avail_out;
      public UIntPtr total_out;
      public IntPtr msg;
      public IntPtr state;
      public IntPtr zalloc;
      public IntPtr zfree;
      public IntPtr opaque;
      public int data_type;
      public UIntPtr adler;
      public UIntPtr reserved;
    }

    const string zlib = "libz.so.1";

    [DllImport(zlib)] static extern IntPtr zlibVersion();
    [DllImport(zlib)] static extern int deflateInit2_(z_stream* strm, int level, int method, int windowBits, int memLevel, int strategy, IntPtr version, int streamSize);
    [DllImport(zlib)] static extern int deflate(z_stream* strm, int flush);
    [DllImport(zlib)] static extern int deflateEnd(z_stream* strm);
    [DllImport(zlib)] static extern int inflateInit2_(z_stream* strm, int windowBits, IntPtr version, int streamSize);
    [DllImport(zlib)] internal static extern int inflate(z_stream* strm, int flush);
    [DllImport(zlib)] static extern int inflateEnd(z_stream* strm);
    [DllImport(zlib)] static extern UIntPtr crc32(UIntPtr crc, byte* buffer, uint length);

    /// <summary>
    /// zlib keeps the stream's address, so it lives in unmanaged memory.
    /// </summary>
    static z_stream* Allocate() {
      z_stream* strm = (z_stream*) Marshal.AllocHGlobal(sizeof(z_stream));
      *strm = default(z_stream);
      return strm;
    }

    /// <summary>
    /// A stream for raw inflate (no zlib header); FreeInflateStream() releases it.
    /// </summary>
    internal static z_stream* CreateInflateStream() {
      z_stream* strm = Allocate();
      int status = inflateInit2_(strm, -15, zlibVersion(), sizeof(z_stream));
      if (status != 0) {
        Marshal.FreeHGlobal((IntPtr) strm);
        throw new IOException("zlib inflateInit2 failed: " + status);
      }
      return strm;
    }

    /// <exclude/>
    internal static void FreeInflateStream(z_stream* strm) {
      inflateEnd(strm);
      Marshal.FreeHGlobal((IntPtr) strm);
    }

    /// <summary>
    /// zlib's message for the last error of a stream.
    /// </summary>
    internal static string ErrorMessage(z_stream* strm) {
      return strm->msg != IntPtr.Zero ? Marshal.PtrToStringAnsi(strm->msg) : "invalid compressed data";
    }

    /// <summary>
    /// CRC-32 of data continued from crc.
    /// </summary>
    internal static uint UpdateCrc(uint crc, byte[] data, int offset, int length) {
      if (length <= 0) {
        return crc;
      }
      fixed (byte* start = data) {
        return (uint) crc32((UIntPtr) crc, start + offset, (uint) length);
      }
    }

    const int Z_NO_FLUSH = 0, Z_SYNC_FLUSH = 2, Z_FINISH = 4, Z_STREAM_END = 1, Z_BUF_ERROR = -5;

    z_stream* strm = null;

    int level = -1;

    byte[] input = null;

    int inputOffset, inputLength;

    int flush = Z_NO_FLUSH;

    bool finished = false;

    bool flushed = true;

    /// <summary>
    /// Compression level, used when deflating starts.
    /// </summary>
    public void SetLevel(int value) {
      level = value;
    }

    /// <summary>
    /// Input to deflate.
    /// </summary>
    public void SetInput(byte[] data, int offset, int length) {
      input = data;
      inputOffset = offset;
      inputLength = length;
    }

    /// <summary>
    /// Whether all input was taken.
    /// </summary>
    public bool NeedsInput() {
      return inputLength == 0;
    }

    /// <summary>
    /// No more input follows: the next calls end the deflate data.
    /// </summary>
    public void Finish() {
      flush = Z_FINISH;
    }

    /// <summary>
    /// Whether the deflate data is ended and all of it was returned.
    /// </summary>
    public bool IsFinished() {
      return finished;
    }

    /// <summary>
    /// The next calls return all data for the input taken so far.
    /// </summary>
    public void SyncFlush() {
      if (flush != Z_FINISH) {
        flush = Z_SYNC_FLUSH;
        flushed = false;
      }
    }

    /// <summary>
    /// Whether the flush asked by SyncFlush() is complete.
    /// </summary>
    public bool IsFlushed() {
      return flushed;
    }

    /// <summary>
    /// Deflates into buffer; returns the count of bytes written.
    /// </summary>
    public int Deflate(byte[] buffer, int offset, int length) {
      if (finished) {
        return 0;
      }
      if (strm == null) {
        strm = Allocate();
        int init = deflateInit2_(strm, level, 8, -15, 8, 0, zlibVersion(), sizeof(z_stream));
        if (init != 0) {
          Marshal.FreeHGlobal((IntPtr) strm);
          strm = null;
          throw new IOException("zlib deflateInit2 failed: " + init);
        }
      }
      int status, count;
      bool room;
      fixed (byte* source = input, target = buffer) {
        strm->next_in = source + inputOffset;
        strm->avail_in = (uint) inputLength;
        strm->next_out = target + offset;
        strm->avail_out = (uint) length;
        status = deflate(strm, flush);
        inputOffset += inputLength - (int) strm->avail_in;
        inputLength = (int) strm->avail_in;
        count = length - (int) strm->avail_out;
        room = strm->avail_out != 0;
      }
      if (status == Z_STREAM_END) {
        finished = true;
        deflateEnd(strm);
        Marshal.FreeHGlobal((IntPtr) strm);
        strm = null;
      }
      else if (status < 0 && status != Z_BUF_ERROR) {
        throw new IOException("zlib deflate failed: " + status);
      }
      if (flush == Z_SYNC_FLUSH && inputLength == 0 && room) {
        flushed = true;
        flush = Z_NO_FLUSH;
      }
      return count;
    }
    }

}
