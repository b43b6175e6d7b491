#if COREDLL || COMPACT_FRAMEWORK
#else
using System;
using System.IO;
using System.ComponentModel;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Abstract Class ArchiveEngine.
    /// </summary>
    internal abstract class ArchiveEngine : ComponentBase {

    protected internal static int bufferSize = 4096;
    protected internal static char pathSeparator = j2cs.JFile.SeparatorChar();
    protected internal static bool separatorIsSlash = '/' == pathSeparator;

    protected internal long ay = 0;

    protected internal int state = 0;

    protected internal j2cs.JString fileNameEncoding = j2cs.JString.Wrap("");

    protected internal bool aborted = false;

    internal IArchiveEvents eventSink = null;

    protected internal bool IsBusy() {
      return state == 2 || state == 3;
    }

    protected internal bool overwriteExisting = true;

    protected internal bool ignoreErrors = false;

    protected internal bool overwriteReadonlyFiles = false;

    /// <summary>
    /// This property specifies the compression level to use in compression operations.
    /// </summary>
    protected internal int compressionLevel = 4;
    protected internal bool enableStreaming = false;

    protected internal long bytesProcessed = 0;

    protected internal long totalBytes = 0;

    protected internal j2cs.JString archiveFile = j2cs.JString.Wrap("");

    public ArchiveEngine(Object owner) : base(owner) {
      base.SetHandlerErrorMode(0);
    }

    /// <summary>
    /// Throw an OperationException.
    /// </summary>
    /// <param name="code">Exception code.</param>
    /// <param name="description">Exception description.</param>

    protected internal void ThrowError(int code, j2cs.JString description) {
      Cleanup();
      throw new OperationException(code, description);
    }

    /// <summary>
    /// Throw an OperationException.
    /// </summary>
    /// <param name="ex">The exception to throw.</param>

    protected internal void ThrowError(IOException ex) {
      Cleanup();
      throw new OperationException(ex);
    }

    /// <summary>
    /// Raises the error event for a file and throws unless the event marks the error as handled.
    /// </summary>
    /// <param name="message">The error message.</param>
    /// <param name="code">The error code.</param>
    /// <param name="index">The index of the file.</param>
    /// <param name="file">The file in question.</param>

    protected internal void ReportFileError(j2cs.JString message, int code, int index, j2cs.JString file) {
      bool[] handled = new bool[]{ignoreErrors};
      RaiseError(message, code, index, file, handled);
      if (!handled[0]) {
        throw new OperationException(code, message);
      }
    }


    void Cleanup() {
    }


    /// <summary>
    /// This property specifies the compression level to use in compression operations.
    /// </summary>
    /// <remarks>
    /// This property specifies the compression level to use in compression operations.
    /// </remarks>
    public int GetCompressionLevel() {
      return compressionLevel;
    }

    /// <summary>
    /// This property specifies the compression level to use in compression operations.
    /// </summary>
    /// <remarks>
    /// This property specifies the compression level to use in compression operations.
    /// </remarks>
    public void SetCompressionLevel(int level) {
      compressionLevel = level;
      if (compressionLevel < 0) {
        compressionLevel = 0;
      }
      if (compressionLevel > 6) {
        compressionLevel = 6;
      }
    }

    /// <summary>
    /// This property determines whether data is passed to the progress event as it is processed.
    /// </summary>
    public void SetEnableStreaming(bool enable) {
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      enableStreaming = enable;
    }

    /// <summary>
    /// This property determines whether data is passed to the progress event as it is processed.
    /// </summary>
    public bool GetEnableStreaming() {
      return enableStreaming;
    }

    /// <summary>
    /// This property specifies the character encoding used for file names in the archive.
    /// </summary>
    protected internal void SetFileNameEncoding(j2cs.JString encoding) {
      fileNameEncoding = encoding;
    }

    /// <summary>
    /// This property specifies the name of the archive file.
    /// </summary>
    public virtual void SetArchiveFile(j2cs.JString archive) {
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      archiveFile = archive;
    }

    /// <summary>
    /// This property specifies the name of the archive file.
    /// </summary>
    public j2cs.JString GetArchiveFile() {
      return archiveFile;
    }

    /// <summary>
    /// This method interrupts the current processing in order to allow the application to respond.
    /// </summary>
    public virtual void Abort() {
      aborted = true;
    }



    internal bool PrepareTargetFile(j2cs.JString[] paths, int index) {
      bool overwrite = false;
      j2cs.JString original = paths[0];
      j2cs.JFile file = new j2cs.JFile(j2cs.JString.Unwrap(paths[0]));
      if (!file.Exists()) {
        overwrite = true;
      }
      else {
        bool[] allow = new bool[]{overwriteExisting};
        RaiseOverwrite(paths, allow);
        overwrite = !original.EqualsString(j2cs.JString.Unwrap(paths[0])) || allow[0];
      }
      file = new j2cs.JFile(j2cs.JString.Unwrap(paths[0]));
      if (file.Exists()) {
        if (overwrite && ((System.IO.File.GetAttributes(j2cs.JString.Unwrap(paths[0])) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)) {
          if (overwriteReadonlyFiles) {
            System.IO.File.SetAttributes(j2cs.JString.Unwrap(paths[0]), System.IO.File.GetAttributes(j2cs.JString.Unwrap(paths[0])) & ~(FileAttributes.ReadOnly));
            file.Delete();
          }
          else {
            overwrite = false;
            ReportFileError(j2cs.JString.Concat(j2cs.JString.Concat(j2cs.JString.Wrap("File "), paths[0]), j2cs.JString.Wrap(" exists and is readonly.")), 112, index, paths[0]);
          }
        }
      }
      bool result = overwrite;
      if (overwrite) {
        try {
          j2cs.FileOutputStream stream = new j2cs.FileOutputStream(j2cs.JString.Unwrap(paths[0]));
          stream.Close();
        }
        catch (IOException ex) {
          ReportFileError(j2cs.JString.Concat(j2cs.JString.Wrap("Unable to write file: "), ComponentException.GetMessage(ex)), 112, index, paths[0]);
          result = false;
        }
      }
      return result;
    }

    protected internal virtual bool PrepareOutput() {
      if (IsBusy()) {
        ThrowError(125, j2cs.JString.Wrap("Component is busy."));
      }
      bytesProcessed = 0;
      aborted = false;
      bool created, result;
      if (archiveFile.EqualsString("")) {
        if (!enableStreaming) {
          ThrowError(119, j2cs.JString.Wrap("No output would be produced. Specify an archive or enable streaming."));
        }
        result = true;
      }
      else {
        try {
          j2cs.JString[] paths = new j2cs.JString[]{archiveFile};
          created = PrepareTargetFile(paths, 0);
          archiveFile = paths[0];
          if (created) {
            CreateParentDirectories(archiveFile);
          }
          result = created;
        }
        catch (IOException ex) {
          ThrowError(ex);
          result = false;
        }
      }
      return result;
    }



    /// <exclude/>
    protected internal void CreateParentDirectories(j2cs.JString path) {
      j2cs.JString directory = GetDirectoryName(path);
      if (directory == null || directory.Length() == 0) {
        return;
      }
      j2cs.JFile folder = new j2cs.JFile(j2cs.JString.Unwrap(directory));
      if (!folder.Exists()) {
        bool created = new j2cs.JFile(j2cs.JString.Unwrap(directory)).Mkdirs();
        if (!created) {
          ThrowError(113, j2cs.JString.Wrap("Failed to create necessary directories."));
        }
      }
    }



    internal bool ExtractToFile(j2cs.JString target, j2cs.JString entryName, j2cs.JStream source, long time, int index) {
      bool result;
      if (target.EqualsString("") && !enableStreaming) {
        result = false;
      }
      else {
        j2cs.FileOutputStream output = null;
        if (!target.EqualsString("")) {
          if (!archiveFile.EqualsString("") && new j2cs.JFile(j2cs.JString.Unwrap(target)).GetAbsolutePath().EqualsString(j2cs.JString.Unwrap(new j2cs.JFile(j2cs.JString.Unwrap(archiveFile)).GetAbsolutePath()))) {
            throw new IOException("Archive may not be overwritten when decompressing.");
          }
          j2cs.JString[] paths = new j2cs.JString[]{target};
          if (!PrepareTargetFile(paths, index)) {
            return false;
          }
          target = paths[0];
          output = new j2cs.FileOutputStream(j2cs.JString.Unwrap(target));
        }
        byte[] buffer = new byte[bufferSize];
        int count;
        bool dated;
        try {
          while ((count = source.Read(buffer, 0, buffer.Length)) > 0 && !aborted) {
            if (source is GzipInputStream) {
              bytesProcessed = ((GzipInputStream) source).GetPosition();
            }
            else {
              bytesProcessed += count;
            }
            if (enableStreaming) {
              ReportProgress(buffer, count, entryName, bytesProcessed);
            }
            else {
              ReportProgress(null, 0, entryName, bytesProcessed);
            }
            if (output != null) {
              output.Write(buffer, 0, count);
            }
            Pause(0);
          }
          try {
            if (!(source is GzipInputStream)) {
              source.Close();
            }
          }
          catch (ChecksumException) {
            if (!aborted) {
              ReportFileError(j2cs.JString.Wrap("The CRC checksum is incorrect."), 1, index, target);
            }
          }
        }
        finally {
          if (output != null) {
            output.Close();
          }
        }
        if (!target.EqualsString("")) {
          output.Close();
          if (aborted) {
            try {
              new j2cs.JFile(j2cs.JString.Unwrap(target)).Delete();
            }
            catch (Exception) {
            }
          }
          else {
            dated = new j2cs.JFile(j2cs.JString.Unwrap(target)).SetLastModified(time);
            if (!dated) {
              ReportFileError(j2cs.JString.Wrap("Unable to set file date."), 2, index, target);
            }
          }
        }
        result = true;
      }
      return result;
    }

    /// <exclude/>
    protected internal override j2cs.JString HandleConfigSetting(ConfigSetting option) {
      j2cs.JString value;
      if (option.HasName(j2cs.JString.Wrap("encoding"))) {
        if (option.IsRead()) {
          value = fileNameEncoding;
        }
        else {
          SetFileNameEncoding(option.GetValue());
          value = j2cs.JString.Wrap("");
        }
      }
      else if (option.HasName(j2cs.JString.Wrap("overwritereadonlyfiles"))) {
        if (option.IsRead()) {
          value = j2cs.JString.Wrap(string.Concat("", overwriteReadonlyFiles));
        }
        else {
          overwriteReadonlyFiles = option.GetBoolValue();
          value = j2cs.JString.Wrap("");
        }
      }
      else {
        value = base.HandleConfigSetting(option);
      }
      return value;
    }

    /// <exclude/>
    public void ReportProgress(byte[] data, int length, j2cs.JString name, long position) {
      long percent = 0;
      if (totalBytes != 0) {
        percent = 100 * position / totalBytes;
      }
      if (length != 0 && length < data.Length) {
        byte[] part = new byte[length];
        System.Array.Copy(data, 0, part, 0, length);
        RaiseProgress(part, name, position, (int) percent);
      }
      else {
        RaiseProgress(data, name, position, (int) percent);
      }
    }

    /// <exclude/>
    protected internal virtual void RaiseProgress(byte[] data, j2cs.JString name, long position, int percent) {
      if (eventSink != null) {
        eventSink.FireProgress(data, name, position, percent);
      }
    }

    /// <exclude/>
    public void RaiseOverwrite(j2cs.JString[] paths, bool[] overwrite) {
      if (eventSink != null) {
        eventSink.FireOverwrite(paths, overwrite);
      }
    }

    /// <exclude/>
    public void RaiseError(j2cs.JString message, int code, int index, j2cs.JString file, bool[] handled) {
      if (eventSink != null) {
        eventSink.FireError(message, code, index, file, handled);
      }
    }

    /// <exclude/>
    public void RaiseBeginFile(int index) {
      if (eventSink != null) {
        eventSink.FireBeginFile(index);
      }
    }

    /// <exclude/>
    public void RaiseEndFile(int index) {
      if (eventSink != null) {
        eventSink.FireEndFile(index);
      }
    }


    /// <exclude/>
    protected internal j2cs.JString ToLocalPath(j2cs.JString path) {
      return path.Replace('/', pathSeparator);
    }

    /// <exclude/>
    protected internal j2cs.JString ToArchivePath(j2cs.JString path) {
      int colon = path.LastIndexOf(Convert.ToChar(':'));
      if (colon != -1) {
        path = j2cs.JString.Wrap(path.Substring(colon + 1));
      }
      return path.Replace(pathSeparator, '/');
    }

    /// <exclude/>
    protected internal j2cs.JString GetDirectoryName(j2cs.JString path) {
      int separator = LastSeparatorIndex(path);
      j2cs.JString result;
      if (separator == 0) {
        result = j2cs.JString.Wrap(path.Substring(0, 1));
      }
      else if (separator == -1) {
        result = j2cs.JString.Wrap("");
      }
      else if (separator > 1 && path.CharAt(separator - 1) == ':') {
        result = j2cs.JString.Wrap(path.Substring(0, separator + 1));
      }
      else {
        result = j2cs.JString.Wrap(path.Substring(0, separator));
      }
      return result;
    }

    /// <exclude/>
    protected internal j2cs.JString GetFileName(j2cs.JString path) {
      int separator = LastSeparatorIndex(path);
      j2cs.JString result;
      if (separator == -1) {
        result = path;
      }
      else {
        result = j2cs.JString.Wrap(path.Substring(separator + 1));
      }
      return result;
    }

    /// <exclude/>
    protected internal int LastSeparatorIndex(j2cs.JString path) {
      int backslash = path.LastIndexOf('\\');
      int slash = path.LastIndexOf('/');
      if (backslash > slash) {
        slash = backslash;
      }
      return slash;
    }

    }

}
#endif
