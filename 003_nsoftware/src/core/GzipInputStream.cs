using System.IO;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Gzip reader, one member after another: ReadHeader() reads a header, reads return the inflated
    /// data, ReadTrailer() checks the trailer, PrepareNextMember() gets ready for the next member.
    /// Input read past the end of the deflate data goes back to the PushbackStream.
    /// </summary>
    internal unsafe class GzipInputStream : JStream {

    PushbackStream input;

    byte[] buffer = new byte[4096];

    int bufferOffset = 0, bufferLength = 0;

    Zlib.z_stream* strm = null;

    /// <summary>
    /// 0 before a header, 1 inflating, 2 after the deflate data, 3 after the trailer.
    /// </summary>
    int state = 0;

    JString name = JString.Wrap("");

    long date = 0;

    uint crc = 0;

    long size = 0;

    long position = 0;

    /// <exclude/>
    public GzipInputStream(JStream source) : base(JStream.GetStream(source)) {
      input = new PushbackStream(source, buffer.Length);
    }

    int Next() {
      int value = input.Read();
      if (value == -1) {
        throw new EndOfStreamException("Unexpected end of the archive.");
      }
      position++;
      return value;
    }

    uint NextInt() {
      return (uint) (Next() | Next() << 8 | Next() << 16 | Next() << 24);
    }

    byte[] NextText() {
      MemoryStream text = new MemoryStream();
      int value;
      while ((value = Next()) != 0) {
        text.WriteByte((byte) value);
      }
      return text.ToArray();
    }

    /// <summary>
    /// Whether a member follows (or the current one is not done).
    /// </summary>
    public bool HasNextMember() {
      if (state == 1 || state == 2) {
        return true;
      }
      return input.Available() > 0;
    }

    /// <summary>
    /// Reads the header of the next member.
    /// </summary>
    public void ReadHeader() {
      if (Next() != 0x1f || Next() != 0x8b || Next() != 8) {
        throw new IOException("Not in GZIP format.");
      }
      int flags = Next();
      long seconds = NextInt();
      Next();
      Next();
      if ((flags & 4) != 0) {
        int length = Next() | Next() << 8;
        for (int index = 0; index < length; index++) {
          Next();
        }
      }
      name = (flags & 8) != 0 ? ipz72c32e.a(NextText()) : JString.Wrap("");
      if ((flags & 16) != 0) {
        NextText();
      }
      if ((flags & 2) != 0) {
        Next();
        Next();
      }
      date = seconds * 1000;
      crc = 0;
      size = 0;
      strm = Zlib.CreateInflateStream();
      state = 1;
    }

    /// <summary>
    /// Date of the member, in milliseconds since 1970.
    /// </summary>
    public long GetFileDate() {
      if (state == 0) {
        throw new EndOfStreamException("No more entries in the archive.");
      }
      return date;
    }

    /// <summary>
    /// File name of the member.
    /// </summary>
    public JString GetFileName() {
      return name;
    }

    /// <summary>
    /// Count of archive bytes read so far.
    /// </summary>
    public long GetPosition() {
      return position;
    }

    /// <summary>
    /// Inflated data of the member; -1 at its end.
    /// </summary>
    public override int Read(byte[] data, int offset, int length) {
      while (state == 1) {
        if (bufferLength == 0) {
          bufferOffset = 0;
          bufferLength = input.Read(buffer, 0, buffer.Length);
          if (bufferLength <= 0) {
            bufferLength = 0;
            throw new EndOfStreamException("Unexpected end of the archive.");
          }
        }
        int status, count;
        fixed (byte* source = buffer, target = data) {
          strm->next_in = source + bufferOffset;
          strm->avail_in = (uint) bufferLength;
          strm->next_out = target + offset;
          strm->avail_out = (uint) length;
          status = Zlib.inflate(strm, 0);
          position += bufferLength - (int) strm->avail_in;
          bufferOffset += bufferLength - (int) strm->avail_in;
          bufferLength = (int) strm->avail_in;
          count = length - (int) strm->avail_out;
        }
        crc = Zlib.UpdateCrc(crc, data, offset, count);
        size += count;
        if (status == 1) {
          Zlib.FreeInflateStream(strm);
          strm = null;
          input.Unread(buffer, bufferOffset, bufferLength);
          bufferLength = 0;
          state = 2;
        }
        else if (status != 0 && status != -5) {
          throw new IOException(Zlib.ErrorMessage(strm));
        }
        if (count > 0) {
          return count;
        }
      }
      return -1;
    }

    /// <summary>
    /// Reads what is left of the member's data and checks its trailer.
    /// </summary>
    public void ReadTrailer() {
      byte[] rest = new byte[buffer.Length];
      while (state == 1) {
        Read(rest, 0, rest.Length);
      }
      if (state == 2) {
        uint storedCrc = NextInt();
        uint storedSize = NextInt();
        state = 3;
        if (storedCrc != crc || storedSize != (uint) size) {
          throw new ChecksumException(JString.Wrap("The CRC checksum is incorrect."));
        }
      }
    }

    /// <summary>
    /// Gets ready for the header of the next member.
    /// </summary>
    public void PrepareNextMember() {
      state = 0;
    }

    /// <exclude/>
    public override void Close() {
      if (strm != null) {
        Zlib.FreeInflateStream(strm);
        strm = null;
      }
      base.Close();
    }
    }

}
