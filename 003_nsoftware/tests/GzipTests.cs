/*
 * Drives GzipEngine directly, with a Sink that records its events, and checks the results against
 * files in a fresh temporary directory and against the framework's GZipStream. Source files get
 * fixed content and a fixed UTC write time, so names, dates and bytes can be compared exactly
 * after a round trip. Every engine starts from the defaults set by New; each test then sets the
 * archive, source or extract path before calling Compress, Scan, Extract or ExtractAll. TwoMembers
 * joins two archives into one two-member file for the extraction tests.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using nsoftware.core;
using nsoftware.core.j2cs;
using nsoftware.IPWorksZip;
using Xunit;

namespace nsoftware.Tests {
  /// <summary>
  /// Receives the events of GzipEngine, as Gzip does.
  /// </summary>
  class Sink : IGzipEvents {
    /// <summary>
    /// Entries are "begin n", "end n", "overwrite name" and "error code", in the order the engine
    /// raises them; some tests compare the whole list.
    /// </summary>
    public List<string> Events = new List<string>();
    /// <summary>
    /// Collects every non-null buffer passed to FireProgress; with streaming on, this is the
    /// compressed output.
    /// </summary>
    public MemoryStream Data = new MemoryStream();
    /// <summary>
    /// Overwrite and Ignore are written back into the one-element arrays of FireOverwrite and
    /// FireError as the answers.
    /// </summary>
    public bool Overwrite = true;
    public bool Ignore = false;
    public void FireProgress(byte[] data, JString name, long position, int percent) {
      if (data != null) Data.Write(data, 0, data.Length);
    }
    public void FireOverwrite(JString[] names, bool[] overwrite) {
      // Only the file part of the name is kept, so assertions do not depend on the temporary
      // directory.
      Events.Add("overwrite " + Path.GetFileName(JString.Unwrap(names[0])));
      overwrite[0] = Overwrite;
    }
    public void FireError(JString description, int code, int index, JString file, bool[] ignore) {
      Events.Add("error " + code);
      ignore[0] = Ignore;
    }
    public void FireBeginFile(int index) { Events.Add("begin " + index); }
    public void FireEndFile(int index) { Events.Add("end " + index); }
  }

  public class GzipTests : IDisposable {
    /// <summary>
    /// Whole seconds, because the gzip header stores seconds; a fractional part would not survive
    /// the round trip.
    /// </summary>
    static readonly DateTime Date = new DateTime(2021, 3, 4, 5, 6, 8, DateTimeKind.Utc);
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets its own directory.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "gz" + Guid.NewGuid().ToString("N"));
    internal readonly Sink sink = new Sink();

    public GzipTests() { Directory.CreateDirectory(dir); }

    public void Dispose() {
      // Read-only attributes are cleared first so the recursive delete does not fail on files the
      // read-only test leaves behind.
      foreach (string file in Directory.GetFiles(dir, "*", SearchOption.AllDirectories))
        File.SetAttributes(file, FileAttributes.Normal);
      Directory.Delete(dir, true);
    }

    string P(string name) { return Path.Combine(dir, name); }

    static byte[] Content(int seed) {
      StringBuilder text = new StringBuilder();
      for (int i = 0; i < 3000; i++) text.Append("line ").Append(i * seed).Append(' ').Append(i % 7 == 0 ? "seven" : "x").Append('\n');
      return Encoding.ASCII.GetBytes(text.ToString());
    }

    string Source(string name, int seed) {
      File.WriteAllBytes(P(name), Content(seed));
      // Set after writing, since writing the file updates its write time.
      File.SetLastWriteTimeUtc(P(name), Date);
      return P(name);
    }

    // Set up as the Gzip constructor does.
    internal GzipEngine New() {
      GzipEngine gz = new GzipEngine(sink, sink);
      gz.SetArchiveFile(JString.Wrap(""));
      gz.SetCompressionLevel(4);
      gz.SetEnableStreaming(false);
      gz.SetExtractToPath(JString.Wrap(""));
      gz.SetFileCompressedName(JString.Wrap(""));
      gz.SetFileDecompressedName(JString.Wrap(""));
      return gz;
    }

    internal string Compress(string source, string archive) {
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(archive));
      gz.SetFileDecompressedName(JString.Wrap(source));
      gz.Compress();
      return archive;
    }

    static byte[] Gunzip(byte[] data) {
      MemoryStream result = new MemoryStream();
      // Decoding with the framework's GZipStream shows the output is standard gzip, independently
      // of this library's reader.
      using (GZipStream unzip = new GZipStream(new MemoryStream(data), CompressionMode.Decompress)) unzip.CopyTo(result);
      return result.ToArray();
    }

    // Two members: a.txt then b.txt.
    string TwoMembers() {
      byte[] first = File.ReadAllBytes(Compress(Source("a.txt", 1), P("a.gz")));
      byte[] second = File.ReadAllBytes(Compress(Source("b.txt", 3), P("b.gz")));
      // Concatenated members form one multi-member gzip file; events are cleared so tests see only
      // those of extraction.
      File.WriteAllBytes(P("two.gz"), first.Concat(second).ToArray());
      sink.Events.Clear();
      Directory.CreateDirectory(P("out"));
      return P("two.gz");
    }

    [Fact]
    public void CompressWritesGzipWithNameAndDate() {
      byte[] archive = File.ReadAllBytes(Compress(Source("src.txt", 1), P("src.txt.gz")));
      Assert.Equal(Content(1), Gunzip(archive));
      // Byte 3 is the flag byte; 8 means a zero-terminated file name follows the header.
      Assert.Equal(8, archive[3] & 8);
      // The name starts after the 10-byte fixed header and ends at the first zero byte.
      Assert.Equal("src.txt", Encoding.ASCII.GetString(archive, 10, Array.IndexOf(archive, (byte) 0, 10) - 10));
      // Bytes 4 to 7 hold the little-endian seconds since 1970.
      Assert.Equal((long) (Date - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds, BitConverter.ToUInt32(archive, 4));
      Assert.Equal(new[] {"begin 0", "end 0"}, sink.Events);
    }

    [Fact]
    public void ScanReadsNameAndDate() {
      Compress(Source("src.txt", 1), P("x.gz"));
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(P("x.gz")));
      gz.Scan();
      Assert.Equal("src.txt", JString.Unwrap(gz.GetFileCompressedName()));
      // The returned value is used as DateTime ticks and converted to UTC before comparing.
      Assert.Equal(Date, new DateTime(gz.GetFileCompressedDate()).ToUniversalTime());
      Assert.True(gz.HasMoreData());
    }

    [Fact]
    public void ExtractTakesOneMemberAtATime() {
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(TwoMembers()));
      gz.SetExtractToPath(JString.Wrap(P("out")));
      gz.Extract();
      Assert.Equal(Content(1), File.ReadAllBytes(P("out/a.txt")));
      // One Extract writes only the first member.
      Assert.False(File.Exists(P("out/b.txt")));
      Assert.True(gz.HasMoreData());
      gz.Extract();
      Assert.Equal(Content(3), File.ReadAllBytes(P("out/b.txt")));
      Assert.Equal(Date, File.GetLastWriteTimeUtc(P("out/b.txt")));
      Assert.False(gz.HasMoreData());
      // Past the last member, Extract throws and leaves the extracted file unchanged.
      Assert.Throws<OperationException>(() => gz.Extract());
      Assert.Equal(Content(3), File.ReadAllBytes(P("out/b.txt")));
    }

    [Fact]
    public void ExtractAllWritesEveryMember() {
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(TwoMembers()));
      gz.SetExtractToPath(JString.Wrap(P("out")));
      gz.ExtractAll();
      Assert.Equal(Content(1), File.ReadAllBytes(P("out/a.txt")));
      Assert.Equal(Content(3), File.ReadAllBytes(P("out/b.txt")));
      Assert.Equal(new[] {"begin 0", "end 0", "begin 1", "end 1"}, sink.Events);
    }

    [Fact]
    public void StreamingPassesCompressedDataToProgress() {
      GzipEngine gz = New();
      gz.SetEnableStreaming(true);
      gz.SetFileDecompressedName(JString.Wrap(Source("src.txt", 5)));
      gz.Compress();
      // With streaming on and no archive file, the compressed bytes reach the sink through
      // FireProgress.
      Assert.Equal(Content(5), Gunzip(sink.Data.ToArray()));
    }

    [Fact]
    public void ConfigSetsAndReads() {
      GzipEngine gz = New();
      // Setting returns an empty string; the later lowercase reads show names match regardless of
      // case.
      Assert.Equal("", JString.Unwrap(gz.Config(JString.Wrap("Encoding=utf-8"))));
      Assert.Equal("utf-8", JString.Unwrap(gz.Config(JString.Wrap("encoding"))));
      Assert.Equal("False", JString.Unwrap(gz.Config(JString.Wrap("OverwriteReadonlyFiles"))));
      gz.Config(JString.Wrap("overwritereadonlyfiles=true"));
      Assert.Equal("True", JString.Unwrap(gz.Config(JString.Wrap("overwritereadonlyfiles"))));
      // An unknown setting name throws.
      Assert.Throws<OperationException>(() => gz.Config(JString.Wrap("nosuchsetting")));
    }

    [Fact]
    public void CorruptedCrcIsReported() {
      byte[] archive = File.ReadAllBytes(Compress(Source("src.txt", 1), P("x.gz")));
      // The trailer is the CRC-32 then the size, 4 bytes each, so Length - 8 is the CRC's first
      // byte; flipping it makes the stored CRC differ from the computed one.
      archive[archive.Length - 8] ^= 0xff;
      File.WriteAllBytes(P("x.gz"), archive);
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(P("x.gz")));
      gz.SetExtractToPath(JString.Wrap(P("out")));
      OperationException error = Assert.Throws<OperationException>(() => gz.Extract());
      Assert.Contains("CRC", error.Message);
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void ReadOnlyTargetNeedsOverwriteReadonlyFiles(bool allow) {
      string archive = Compress(Source("src.txt", 1), P("x.gz"));
      Directory.CreateDirectory(P("out"));
      File.WriteAllText(P("out/src.txt"), "old");
      File.SetAttributes(P("out/src.txt"), FileAttributes.ReadOnly);
      GzipEngine gz = New();
      // bool's ToString gives "False" or "True" as the value.
      gz.Config(JString.Wrap("overwritereadonlyfiles=" + allow));
      gz.SetArchiveFile(JString.Wrap(archive));
      gz.SetExtractToPath(JString.Wrap(P("out")));
      if (allow) {
        gz.Extract();
        Assert.Equal(Content(1), File.ReadAllBytes(P("out/src.txt")));
      } else {
        // Code 112 is both raised through FireError and thrown, and the read-only file keeps its
        // old content.
        Assert.Equal(112, Assert.Throws<OperationException>(() => gz.Extract()).errorCode);
        Assert.Contains("error 112", sink.Events);
        Assert.Equal("old", File.ReadAllText(P("out/src.txt")));
      }
    }

    [Fact]
    public void RefusedOverwriteKeepsTheFile() {
      string archive = Compress(Source("src.txt", 1), P("x.gz"));
      Directory.CreateDirectory(P("out"));
      File.WriteAllText(P("out/src.txt"), "old");
      // Refusing in FireOverwrite makes Extract return without an error and keep the existing
      // file.
      sink.Overwrite = false;
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(archive));
      gz.SetExtractToPath(JString.Wrap(P("out")));
      gz.Extract();
      Assert.Equal("old", File.ReadAllText(P("out/src.txt")));
      Assert.Contains("overwrite src.txt", sink.Events);
    }

    [Fact]
    public void CompressOntoItselfIsRefused() {
      string source = Source("src.txt", 1);
      GzipEngine gz = New();
      gz.SetArchiveFile(JString.Wrap(source));
      gz.SetFileDecompressedName(JString.Wrap(source));
      // Using the source as its own archive is refused with code 112 before the source is changed.
      Assert.Equal(112, Assert.Throws<OperationException>(() => gz.Compress()).errorCode);
      Assert.Equal(Content(1), File.ReadAllBytes(source));
    }

    [Fact]
    public void CompressWithoutArchiveOrStreamingIsRefused() {
      GzipEngine gz = New();
      gz.SetFileDecompressedName(JString.Wrap(Source("src.txt", 1)));
      // Code 119 when there is neither an archive file nor streaming.
      Assert.Equal(119, Assert.Throws<OperationException>(() => gz.Compress()).errorCode);
    }

    [Fact]
    public void GzipRefusesWithoutLicence() {
      // No licence key is installed here, so constructing Gzip throws a LicenseException.
      Assert.Throws<LicenseException>(() => new Gzip());
    }
  }
}
