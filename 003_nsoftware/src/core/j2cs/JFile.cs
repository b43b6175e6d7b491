/*
 * Wraps a path in a FileInfo. An empty or unparsable path leaves info null, which makes Exists and
 * IsDirectory false and makes GetAbsolutePath throw the prebuilt FileNotFoundException. Operations
 * that return bool report failure as false instead of throwing. Times are exchanged through
 * JavaDate as milliseconds since the Unix epoch.
 */
namespace nsoftware.core.j2cs {
  using System;
  using System.IO;
  using nsoftware.core;

  internal class JFile {
    private FileInfo info;
    private String path;
    private FileNotFoundException notFound = null;

    internal JFile(String fileName) {
      path = fileName;
      if (fileName.Equals("")) {
        info = null;
      } else {
        try {
          info = new FileInfo(fileName);
        } catch(System.Exception) {
          info = null;
        }
      }
      notFound = new FileNotFoundException("File " + fileName + " not found.");
    }

    /// <summary>
    /// Also checks IsDirectory because FileInfo.Exists is false for a directory path.
    /// </summary>
    internal bool Exists() { bool result; if((Object)info == null) result = false; else result = ((info.Exists) || (IsDirectory())); return result; }

    /// <summary>
    /// A non-empty directory makes Directory.Delete throw, and that is reported as false.
    /// </summary>
    internal bool Delete() {
      try {
        if(IsDirectory()) {
          Directory.Delete(info.FullName);
        } else {
          info.Delete();
        }
        return true;
      } catch(System.Exception) {
        return false;
      }
    }

    /// <summary>
    /// FileInfo.Length throws for a missing file or a directory, and both cases give 0.
    /// </summary>
    internal long Length() {
      try {
        return info.Length;
      } catch(System.Exception) {
        return 0L;
      }
    }

    /// <summary>
    /// Converts the local LastWriteTime ticks to epoch milliseconds through JavaDate.ToJavaTime.
    /// </summary>
    internal long LastModified() { return JavaDate.ToJavaTime(info.LastWriteTime.Ticks); }

    /// <summary>
    /// Takes epoch milliseconds, turns them back into local ticks, and sets them through
    /// DirectoryInfo when the path is a directory.
    /// </summary>
    internal bool SetLastModified(long time ) {
      try {
        if(IsDirectory()) {
          DirectoryInfo dir = new DirectoryInfo(info.FullName);
          dir.LastWriteTime = new DateTime(JavaDate.FromJavaTime(time));
        } else {
          info.LastWriteTime = new DateTime(JavaDate.FromJavaTime(time));
        }
        return true;
      }
      catch(IOException) {
        return false;
      }

    }

    internal JString GetAbsolutePath() {
      if((Object)info == null)
      throw notFound;
      return JString.Wrap(info.FullName);
    }

    internal bool IsDirectory() { bool result; if((Object)info == null) result = false; else result = Directory.Exists(info.FullName);  return result; }

    /// <summary>
    /// CreateDirectory also creates missing parent folders and succeeds if the directory already
    /// exists, so that case returns true.
    /// </summary>
    internal bool Mkdirs() {
      try {
        Directory.CreateDirectory(info.FullName);
      } catch(Exception) {
        return false;
      }
      return true;
    }

    internal static char SeparatorChar() { return Path.DirectorySeparatorChar; }

  }
}
