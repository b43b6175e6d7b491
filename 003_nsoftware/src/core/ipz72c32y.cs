using System.Text;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Gzip writer: header with the file name and date, deflate data, CRC-32 and size trailer.
    /// The output goes to the archive file, or to the streaming sink when there is none.
    /// </summary>
    internal class ipz72c32y : ipz72c32ak, ipz72c32as {

    JStream output;

    JString encoding;

    ipz72c32ar sink;

    JString name = JString.Wrap("");

    long date = 0;

    uint crc = 0;

    long size = 0;

    /// <exclude/>
    public ipz72c32y(JStream output, JString encoding, ipz72c32ar sink) {
      this.output = output;
      this.encoding = encoding;
      this.sink = sink;
      cb = this;
      ca = new ipz72c32l(this);
    }

    /// <summary>
    /// File name stored in the header.
    /// </summary>
    public void a(JString value) {
      name = value;
    }

    /// <summary>
    /// File date stored in the header, in milliseconds since 1970.
    /// </summary>
    public void a(long value) {
      date = value;
    }

    /// <exclude/>
    public override void Write(byte[] data, int offset, int length) {
      base.Write(data, offset, length);
      crc = ipz72c32f.a(crc, data, offset, length);
      size += length;
    }

    /// <exclude/>
    protected internal override void l() {
      byte[] text = JString.Unwrap(encoding) == "" ? ipz72c32e.b(name) : Encoding.GetEncoding(JString.Unwrap(encoding)).GetBytes(JString.Unwrap(name));
      long seconds = date / 1000;
      byte[] header = new byte[] {0x1f, 0x8b, 8, (byte) (text.Length > 0 ? 8 : 0), (byte) seconds, (byte) (seconds >> 8), (byte) (seconds >> 16), (byte) (seconds >> 24), 0, 0};
      Put(header, header.Length);
      if (text.Length > 0) {
        Put(text, text.Length);
        Put(new byte[1], 1);
      }
    }

    /// <exclude/>
    protected internal override void m() {
      base.a((int) crc);
      base.a((int) size);
    }

    void Put(byte[] data, int count) {
      if (output != null) {
        output.Write(data, 0, count);
      }
      else {
        sink.n(data, 0, count);
      }
    }

    void ipz72c32as.a(byte[] buffer, int offset, int count) {
      if (offset != 0) {
        byte[] part = new byte[count];
        System.Array.Copy(buffer, offset, part, 0, count);
        buffer = part;
      }
      Put(buffer, count);
    }

    void ipz72c32as.b(int value) {
      Put(new byte[] {(byte) value}, 1);
    }

    void ipz72c32as.c() {
      if (output != null) {
        output.Flush();
      }
    }

    void ipz72c32as.d() {
      if (output != null) {
        output.Close();
      }
    }
    }

}
