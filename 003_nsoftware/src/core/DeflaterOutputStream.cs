#if COREDLL || COMPACT_FRAMEWORK
#else
using System;
using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    internal class DeflaterOutputStream : j2cs.JStream {

    /// <exclude/>
    protected internal Deflater deflater;

    /// <exclude/>
    protected internal IDeflaterOutput compressedOutput;

    /// <exclude/>
    protected internal bool headerWritten;

    /// <exclude/>
    internal bool closed = false;

    /// <exclude/>
    internal void SetLevel(int level) {
      deflater.SetLevel(level);
    }

    /// <exclude/>
    protected internal virtual void WriteHeader() {
    }

    /// <exclude/>
    protected internal virtual void WriteTrailer() {
    }


    /// <exclude/>
    public override void Write(byte[] data, int offset, int length) {
      if (closed) {
        throw new IOException("Output stream was already closed.");
      }
      if (offset < 0 || offset + length > data.Length) {
        throw new System.Exception("Array index out of bounds.");
      }
      if (!headerWritten) {
        WriteHeader();
        headerWritten = true;
      }
      deflater.Write(data, offset, length);
    }

    /// <exclude/>
    public override void Close() {
      if (closed) {
        return;
      }
      if (!headerWritten) {
        WriteHeader();
      }
      deflater.Finish();
      WriteTrailer();
      compressedOutput.FlushOutput();
      compressedOutput.CloseOutput();
      closed = true;
    }

    /// <exclude/>
    public override void Flush() {
      if (closed) {
        throw new IOException("Output stream was already closed.");
      }
      deflater.Flush();
      compressedOutput.FlushOutput();
    }

    /// <exclude/>
    protected internal void WriteInt(int value) {
      deflater.WriteInt(value);
    }
    }

}
#endif
