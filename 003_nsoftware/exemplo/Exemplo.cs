using System;
using nsoftware.IPWorksZip;

namespace nsoftware.Exemplo {
  /// <summary>
  /// Compresses the file named on the command line into file.gz with the Gzip component and prints
  /// what comes back: the archive written, or the error (without a licence, the refusal).
  /// </summary>
  static class Exemplo {
    static int Main(string[] args) {
      if (args.Length != 1) {
        Console.Error.WriteLine("usage: mono nsoftware.Exemplo.exe FILE");
        return 2;
      }
      try {
        using (Gzip gzip = new Gzip()) {
          gzip.FileDecompressedName = args[0];
          gzip.ArchiveFile = args[0] + ".gz";
          gzip.Compress();
          Console.WriteLine("Compressed " + args[0] + " into " + gzip.ArchiveFile);
        }
        return 0;
      }
      catch (Exception ex) {
        Console.WriteLine(ex.GetType().FullName + ": " + ex.Message);
        return 1;
      }
    }
  }
}
