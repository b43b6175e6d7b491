#if COREDLL || COMPACT_FRAMEWORK
#else
using System;
using System.IO;
using System.ComponentModel;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Class GzipEngine.
    /// </summary>
    internal class GzipEngine : ArchiveEngine, IDataSink {

    int entryIndex = 0;

    bool entryPrepared = false;

    GzipInputStream archiveStream = null;

    protected internal j2cs.JString extractToPath = j2cs.JString.Wrap("");

    j2cs.JString entryName = j2cs.JString.Wrap("");

    j2cs.JString filePath = j2cs.JString.Wrap("");

    long entryDate = 0;

    /// <exclude/>
    public GzipEngine(object owner, object context) : base(context) {
      if (owner is IGzipEvents) {
        eventSink = (IGzipEvents) owner;
      }
    }

    /// <exclude/>
    public void Write(byte[] data, int offset, int length) {
      ReportProgress(data, length, archiveFile, bytesProcessed);
    }

    /// <summary>
    /// Name of the file as stored in the archive.
    /// </summary>
    public j2cs.JString GetFileCompressedName() {
      return entryName;
    }

    /// <summary>
    /// Name of the file as stored in the archive.
    /// </summary>
    public void SetFileCompressedName(j2cs.JString name) {
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      entryName = ToArchivePath(name);
    }

    /// <summary>
    /// Local file that is compressed, or that receives the decompressed data.
    /// </summary>
    public j2cs.JString GetFileDecompressedName() {
      return filePath;
    }

    /// <summary>
    /// Local file that is compressed, or that receives the decompressed data.
    /// </summary>
    public void SetFileDecompressedName(j2cs.JString path) {
      if (state == 2) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      filePath = ToLocalPath(path);
    }

    void OpenArchive() {
      if (archiveStream == null) {

        // only open the stream when an archive file name is set
        if (archiveFile.Length() > 0) {
          try {
            archiveStream = new GzipInputStream(new j2cs.FileInputStream(j2cs.JString.Unwrap(archiveFile)));
          }
          catch (IOException ex) {
            try {
              if (archiveStream != null) {
                archiveStream.Close();
              }
            }
            catch (IOException ) {
            }
            archiveStream = null;
            SetPendingError(new OperationException(ex));
          }
        }
        else {
          archiveStream = null;
        }
        entryIndex = 0;
        entryPrepared = false;
      }
    }

    /// <summary>
    /// This method checks whether the archive holds another entry.
    /// The entry may then be extracted using the Unzip method.
    /// </summary>
    public bool HasMoreData() {
      OpenArchive();
      return archiveStream != null ? archiveStream.HasNextMember() : false;
    }

    /// <summary>
    /// Sets the archive file name and closes any archive that is open.
    /// </summary>
    public override void SetArchiveFile(j2cs.JString archive) {
      base.SetArchiveFile(archive);
      if (archiveStream != null) {
        try {
          try {
            archiveStream.Close();
          }
          catch (IOException ex) {
            throw new OperationException(ex);
          }
        }
        finally {
          archiveStream = null;
        }
      }
    }

    /// <summary>
    /// Directory that extracted files are written to.
    /// </summary>
    public void SetExtractToPath(j2cs.JString path) {
      extractToPath = ToLocalPath(path);
      if (!path.EqualsString("") && !EndsWithSeparator(path)) {
        extractToPath = j2cs.JString.Wrap(j2cs.JString.Unwrap(extractToPath) + ArchiveEngine.pathSeparator);
      }
    }

    /// <summary>
    /// Directory that extracted files are written to.
    /// </summary>
    public j2cs.JString GetExtractToPath() {
      return extractToPath;
    }

    /// <exclude/>
    protected internal bool EndsWithSeparator(j2cs.JString path) {
      char last;
      bool result;
      if (path.Length() == 0) {
        result = false;
      }
      else {
        last = path.CharAt(path.Length() - 1);
        result = last == '/' || last == '\\';
      }
      return result;
    }

    /// <summary>
    /// This property gives the modification time of the current entry.
    /// </summary>
    public long GetFileCompressedDate() {
      return j2cs.JavaDate.FromJavaTime(entryDate);
    }

    /// <summary>
    /// This method compresses the file into the archive.
    /// </summary>
    public void Compress() {
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      j2cs.FileOutputStream output = null;
      j2cs.FileInputStream input = null;
      try {
        if (!archiveFile.EqualsString("")) {
          j2cs.JString archiveFull = new j2cs.JFile(j2cs.JString.Unwrap(archiveFile)).GetAbsolutePath();
          j2cs.JString sourceFull = new j2cs.JFile(j2cs.JString.Unwrap(filePath)).GetAbsolutePath();
          if (archiveFull.EqualsString(j2cs.JString.Unwrap(sourceFull))) {
            ThrowError(112, j2cs.JString.Wrap("File cannot be compressed to itself."));
          }
        }
        if (!PrepareOutput()) {
          return;
        }
        totalBytes = (int) new j2cs.JFile(j2cs.JString.Unwrap(filePath)).Length();
        state = 2;
        base.RaiseBeginFile(0);
        output = archiveFile.EqualsString("") ? null : new j2cs.FileOutputStream(j2cs.JString.Unwrap(archiveFile));
        GzipOutputStream writer = new GzipOutputStream(output, fileNameEncoding, this);
        input = new j2cs.FileInputStream(j2cs.JString.Unwrap(filePath));
        if (entryName.EqualsString("")) {
          entryName = DefaultEntryName();
        }
        writer.SetFileName(entryName);
        writer.SetFileDate(new j2cs.JFile(j2cs.JString.Unwrap(filePath)).LastModified());
        writer.SetLevel(base.compressionLevel);
        byte[] buffer = new byte[ArchiveEngine.bufferSize];
        int count;
        while ((count = input.Read(buffer, 0, ArchiveEngine.bufferSize)) > 0 && !base.aborted) {
          bytesProcessed += count;
          if (!base.enableStreaming) {
            ReportProgress(null, 0, archiveFile, bytesProcessed);
          }
          writer.Write(buffer, 0, count);
          Pause(0);
        }
        input.Close();
        writer.Close();
        if (output != null) {
          output.Close();
        }
        if (base.aborted) {
          new j2cs.JFile(j2cs.JString.Unwrap(archiveFile)).Delete();
          base.aborted = false;
        }
        state = 1;
        base.RaiseEndFile(0);
      }
      catch (IOException ex) {
        ThrowError(ex);
      }
      finally {
        if (input != null) {
          input.Close();
        }
        if (output != null) {
          output.Close();
        }
        state = 1;
      }
    }

    void ThrowPendingError() {
      ComponentException error = GetPendingError();
      try {
        if (error != null) {
          throw error;
        }
      }
      finally {
        base.SetPendingError((ComponentException) null);
      }
    }

    /// <summary>
    /// This method uncompresses all archived entries.
    /// </summary>
    public void ExtractAll() {
      ThrowPendingError();
      OpenArchive();
      ThrowPendingError();
      while (HasMoreData()) {
        Scan();
        Extract();
      }
    }

    /// <summary>
    /// This method extracts the current archive entry to its destination file.
    /// </summary>
    public void Extract() {
      base.aborted = false;
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      if (archiveFile.EqualsString("")) {
        ThrowError(119, j2cs.JString.Wrap("A valid archive filename must be specified."));
      }
      try {
        bytesProcessed = 0;
        totalBytes = (int) new j2cs.JFile(j2cs.JString.Unwrap(archiveFile)).Length();
        OpenArchive();
        Scan();
        state = 3;
        base.RaiseBeginFile(entryIndex);
        if (!extractToPath.EqualsString("")) {
          new j2cs.JFile(j2cs.JString.Unwrap(extractToPath)).Mkdirs();
        }
        j2cs.JString target = extractToPath.Length() > 0 ? j2cs.JString.Concat(extractToPath, filePath) : filePath;
        ExtractToFile(target, entryName, archiveStream, archiveStream.GetFileDate(), 0);
        archiveStream.ReadTrailer();
        archiveStream.PrepareNextMember();
        state = 1;
        entryPrepared = false;
        base.RaiseEndFile(entryIndex++);
      }
      catch (IOException ex) {
        try {
          if (archiveStream != null) {
            archiveStream.Close();
          }
        }
        catch (Exception ) {
        }
        archiveStream = null;
        ThrowError(ex);
      }
      finally {
        state = 0;
      }
    }

    /// <summary>
    /// This method reads the header of the next archive entry.
    /// After this method returns, entry metadata can be checked before decompressing the entry.
    /// </summary>
    public void Scan() {
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      if (archiveFile.EqualsString("")) {
        ThrowError(119, j2cs.JString.Wrap("A valid archive filename must be specified."));
      }
      try {
        if (!entryPrepared) {
          OpenArchive();
          if (HasMoreData()) {
            archiveStream.ReadHeader();
            entryName = archiveStream.GetFileName();
            filePath = DefaultOutputName();
            entryDate = archiveStream.GetFileDate();
          }
          entryPrepared = true;
        }
      }
      catch (IOException ex) {
        try {
          if (archiveStream != null) {
            archiveStream.Close();
          }
        }
        catch (IOException ) {
        }
        archiveStream = null;
        throw new OperationException(ex);
      }
    }

    j2cs.JString DefaultEntryName() {
      j2cs.JString name = j2cs.JString.Concat(archiveFile, j2cs.JString.Wrap(".zipped"));
      if (!filePath.EqualsString("")) {
        name = filePath;
      }
      else if (archiveFile.Length() > 4 && archiveFile.Substring(archiveFile.Length() - 3).Equals(".gz")) {
        name = j2cs.JString.Wrap(archiveFile.Substring(0, archiveFile.Length() - 3));
      }
      return GetFileName(name);
    }

    j2cs.JString DefaultOutputName() {
      j2cs.JString name = j2cs.JString.Wrap(j2cs.JString.Unwrap(j2cs.JString.Concat(archiveFile, j2cs.JString.Wrap("."))) + entryIndex + ".unzipped");
      if (!entryName.EqualsString("")) {
        name = entryName;
      }
      else if (archiveFile.Length() > 4 && archiveFile.Substring(archiveFile.Length() - 3).Equals(".gz")) {
        name = j2cs.JString.Wrap(archiveFile.Substring(0, archiveFile.Length() - 3) + "." + entryIndex);
      }
      name = GetFileName(name);
      return name;
    }


    }

}
#endif
