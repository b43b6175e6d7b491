#if COREDLL || COMPACT_FRAMEWORK
#else

using nsoftware.core.j2cs;

namespace nsoftware.core {
    internal class ipz72c32ap {

    protected internal byte[] bs;

    internal int bt;

    internal int bu;

    internal int bv;

    internal int e;

    internal int f;

    /// <exclude/>
    public ipz72c32ap() {
      bs = new byte[33068];
      f = 33048;
    }

    /// <exclude/>
    public void b() {
      bt = 0;
      bu = 0;
      e = 0;
    }

    /// <exclude/>
    public void a() {
      byte[] larger = new byte[bs.Length * 2];
      System.Array.Copy(bs, 0, larger, 0, bs.Length);
      bs = larger;
      f = bs.Length - 20;
    }

    /// <exclude/>
    public void d() {
      if (bu == bs.Length) {
        a();
      }
      if (e > 0) {
        bs[bu++] = (byte) bv;
      }
      if (e > 8) {
        bs[bu++] = (byte) (bv >> 8);
      }
      bv = 0;
      e = 0;
    }

    /// <exclude/>
    public void a(int bits, int length) {
      bv |= bits << e;
      e += length;
      if (e >= 16) {
        if (bu > f) {
          a();
        }
        bs[bu++] = (byte) bv;
        bs[bu++] = (byte) (bv >> 8);
        bv >>= 16;
        e -= 16;
      }
    }

    /// <exclude/>
    public bool c() {
      bool empty = bu == 0;
      return empty;
    }

    /// <exclude/>
    public int a(byte[] buffer, int offset, int length) {
      int count;
      if (e >= 8) {
        bs[bu++] = (byte) bv;
        bv >>= 8;
        e -= 8;
      }
      if (length > bu - bt) {
        length = bu - bt;
        System.Array.Copy(bs, bt, buffer, offset, length);
        bt = 0;
        bu = 0;
      }
      else {
        System.Array.Copy(bs, bt, buffer, offset, length);
        bt += length;
      }
      count = length;
      return count;
    }

    }

}
#endif
