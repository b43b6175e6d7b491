using System.Text;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Gzip writer: header with the file name and date, deflate data, CRC-32 and size trailer.
    /// The output goes to the archive file, or to the streaming sink when there is none.
    /// </summary>
    internal class GzipOutputStream : DeflaterOutputStream, IDeflaterOutput {

    JStream output;

    JString encoding;

    IDataSink sink;

    JString name = JString.Wrap("");

    long date = 0;

    uint crc = 0;

    long size = 0;

    /// <exclude/>
    public GzipOutputStream(JStream output, JString encoding, IDataSink sink) {
      this.output = output;
      this.encoding = encoding;
      this.sink = sink;
      compressedOutput = this;
      deflater = new Deflater(this);
    }

    /// <summary>
    /// File name stored in the header.
    /// </summary>
    public void SetFileName(JString value) {
      name = value;
    }

    /// <summary>
    /// File date stored in the header, in milliseconds since 1970.
    /// </summary>
    public void SetFileDate(long value) {
      date = value;
    }

    /// <exclude/>
    public override void Write(byte[] data, int offset, int length) {
      base.Write(data, offset, length);
      crc = Zlib.UpdateCrc(crc, data, offset, length);
      size += length;
    }

    /// <exclude/>
    protected internal override void WriteHeader() {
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
    protected internal override void WriteTrailer() {
      base.WriteInt((int) crc);
      base.WriteInt((int) size);
    }

    void Put(byte[] data, int count) {
      if (output != null) {
        output.Write(data, 0, count);
      }
      else {
        sink.Write(data, 0, count);
      }
    }

    void IDeflaterOutput.WriteOutput(byte[] buffer, int offset, int count) {
      if (offset != 0) {
        byte[] part = new byte[count];
        System.Array.Copy(buffer, offset, part, 0, count);
        buffer = part;
      }
      Put(buffer, count);
    }

    void IDeflaterOutput.WriteOutputByte(int value) {
      Put(new byte[] {(byte) value}, 1);
    }

    void IDeflaterOutput.FlushOutput() {
      if (output != null) {
        output.Flush();
      }
    }

    void IDeflaterOutput.CloseOutput() {
      if (output != null) {
        output.Close();
      }
    }
    }

}
