/*
 * Opens files as JStream objects: the input stream requires an existing file and opens it
 * read-only, while the output stream creates or truncates its file. An access denial is rethrown
 * as an IOException with the same message, so callers handle one exception type.
 */
using System;
using System.IO;

namespace nsoftware.core.j2cs
{
  class FileInputStream : JStream
  {
    internal FileInputStream(string fileName)
    {
      try
      {
        stream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
      }
      catch (UnauthorizedAccessException ex)
      {
        throw new IOException(ex.Message);
      }
    }
  }

  class FileOutputStream : JStream
  {
    internal FileOutputStream(string fileName)
    {
      try
      {
        // FileMode.Create replaces an existing file's contents instead of failing.
        stream = new FileStream(fileName, FileMode.Create);
      }
      catch (UnauthorizedAccessException ex)
      {
        throw new IOException(ex.Message);
      }
    }
  }
}
