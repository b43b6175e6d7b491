#if COREDLL || COMPACT_FRAMEWORK
#else
using System;
using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    internal class ipz72c32ak : j2cs.JStream {

    /// <exclude/>
    protected internal ipz72c32l ca;

    /// <exclude/>
    protected internal ipz72c32as cb;

    /// <exclude/>
    protected internal bool c;

    /// <exclude/>
    internal bool d = false;

    /// <exclude/>
    internal void b(int level) {
      ca.b(level);
    }

    /// <exclude/>
    protected internal virtual void l() {
    }

    /// <exclude/>
    protected internal virtual void m() {
    }


    /// <exclude/>
    public override void Write(byte[] data, int offset, int length) {
      if (d) {
        throw new IOException("Output stream was already closed.");
      }
      if (offset < 0 || offset + length > data.Length) {
        throw new System.Exception("Array index out of bounds.");
      }
      if (!c) {
        l();
        c = true;
      }
      ca.a(data, offset, length);
    }

    /// <exclude/>
    public override void Close() {
      if (d) {
        return;
      }
      if (!c) {
        l();
      }
      ca.c();
      m();
      cb.c();
      cb.d();
      d = true;
    }

    /// <exclude/>
    public override void Flush() {
      if (d) {
        throw new IOException("Output stream was already closed.");
      }
      ca.b();
      cb.c();
    }

    /// <exclude/>
    protected internal void a(int value) {
      ca.a(value);
    }
    }

}
#endif
