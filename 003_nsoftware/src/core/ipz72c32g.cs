#if COREDLL || COMPACT_FRAMEWORK
#else
using System;
using System.IO;
using System.ComponentModel;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Abstract Class ipz72c32g.
    /// </summary>
    internal abstract class ipz72c32g : ipz72c32w {

    protected internal static int bb = 4096;
    protected internal static char bd = j2cs.JFile.SeparatorChar();
    protected internal static bool be = '/' == bd;

    protected internal long ay = 0;

    protected internal int az = 0;

    protected internal j2cs.JString ba = j2cs.JString.Wrap("");

    protected internal bool d = false;

    internal ipz72c32ab bc = null;

    protected internal bool s() {
      bool busy = az == 2 || az == 3;
      return busy;
    }

    protected internal bool bf = true;

    protected internal bool bg = false;

    protected internal bool bh = false;

    /// <summary>
    /// This property specifies the compression level to use in compression operations.
    /// </summary>
    protected internal int l = 4;
    protected internal bool m = false;

    protected internal long bi = 0;

    protected internal long bj = 0;

    protected internal j2cs.JString bk = j2cs.JString.Wrap("");

    public ipz72c32g(Object owner) : base(owner) {
      base.d(0);
    }

    /// <summary>
    /// Throw a ipz72c32m exception.
    /// </summary>
    /// <param name="code">Exception code.</param>
    /// <param name="description">Exception description.</param>

    protected internal void a(int code, j2cs.JString description) {
      Cleanup();
      throw new ipz72c32m(code, description);
    }

    /// <summary>
    /// Throw a ipz72c32m exception.
    /// </summary>
    /// <param name="ex">The exception to throw.</param>

    protected internal void a(IOException ex) {
      Cleanup();
      throw new ipz72c32m(ex);
    }

    /// <summary>
    /// Raises the error event for a file and throws unless the event marks the error as handled.
    /// </summary>
    /// <param name="message">The error message.</param>
    /// <param name="code">The error code.</param>
    /// <param name="index">The index of the file.</param>
    /// <param name="file">The file in question.</param>

    protected internal void a(j2cs.JString message, int code, int index, j2cs.JString file) {
      bool[] handled = new bool[]{bg};
      a(message, code, index, file, handled);
      if (!handled[0]) {
        throw new ipz72c32m(code, message);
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
    public int p() {
      int level = l;
      return level;
    }

    /// <summary>
    /// This property specifies the compression level to use in compression operations.
    /// </summary>
    /// <remarks>
    /// This property specifies the compression level to use in compression operations.
    /// </remarks>
    public void b(int level) {
      l = level;
      if (l < 0) {
        l = 0;
      }
      if (l > 6) {
        l = 6;
      }
    }

    /// <summary>
    /// This property determines whether data is passed to the progress event as it is processed.
    /// </summary>
    public void a(bool enable) {
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      m = enable;
    }

    /// <summary>
    /// This property determines whether data is passed to the progress event as it is processed.
    /// </summary>
    public bool n() {
      bool enabled = m;
      return enabled;
    }

    /// <summary>
    /// This property specifies the character encoding used for file names in the archive.
    /// </summary>
    protected internal void k(j2cs.JString encoding) {
      ba = encoding;
    }

    /// <summary>
    /// This property specifies the name of the archive file.
    /// </summary>
    public virtual void o(j2cs.JString archive) {
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      bk = archive;
    }

    /// <summary>
    /// This property specifies the name of the archive file.
    /// </summary>
    public j2cs.JString q() {
      j2cs.JString archive = bk;
      return archive;
    }

    /// <summary>
    /// This method interrupts the current processing in order to allow the application to respond.
    /// </summary>
    public virtual void r() {
      d = true;
    }



    internal bool a(j2cs.JString[] paths, int index) {
      bool overwrite = false;
      j2cs.JString original = paths[0];
      j2cs.JFile file = new j2cs.JFile(j2cs.JString.Unwrap(paths[0]));
      if (!file.Exists()) {
        overwrite = true;
      }
      else {
        bool[] allow = new bool[]{bf};
        a(paths, allow);
        overwrite = !original.EqualsString(j2cs.JString.Unwrap(paths[0])) || allow[0];
      }
      file = new j2cs.JFile(j2cs.JString.Unwrap(paths[0]));
      if (file.Exists()) {
        if (overwrite && ((System.IO.File.GetAttributes(j2cs.JString.Unwrap(paths[0])) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)) {
          if (bh) {
            System.IO.File.SetAttributes(j2cs.JString.Unwrap(paths[0]), System.IO.File.GetAttributes(j2cs.JString.Unwrap(paths[0])) & ~(FileAttributes.ReadOnly));
            file.Delete();
          }
          else {
            overwrite = false;
            a(j2cs.JString.Concat(j2cs.JString.Concat(j2cs.JString.Wrap("File "), paths[0]), j2cs.JString.Wrap(" exists and is readonly.")), 112, index, paths[0]);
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
          a(j2cs.JString.Concat(j2cs.JString.Wrap("Unable to write file: "), ipz72c32ai.a(ex)), 112, index, paths[0]);
          result = false;
        }
      }
      return result;
    }

    protected internal virtual bool o() {
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      bi = 0;
      d = false;
      bool created, result;
      if (bk.EqualsString("")) {
        if (!m) {
          a(119, j2cs.JString.Wrap("No output would be produced. Specify an archive or enable streaming."));
        }
        result = true;
      }
      else {
        try {
          j2cs.JString[] paths = new j2cs.JString[]{bk};
          created = a(paths, 0);
          bk = paths[0];
          if (created) {
            e(bk);
          }
          result = created;
        }
        catch (IOException ex) {
          a(ex);
          result = false;
        }
      }
      return result;
    }



    /// <exclude/>
    protected internal void e(j2cs.JString path) {
      j2cs.JString directory = g(path);
      if (directory == null || directory.Length() == 0) {
        return;
      }
      j2cs.JFile folder = new j2cs.JFile(j2cs.JString.Unwrap(directory));
      if (!folder.Exists()) {
        bool created = new j2cs.JFile(j2cs.JString.Unwrap(directory)).Mkdirs();
        if (!created) {
          a(113, j2cs.JString.Wrap("Failed to create necessary directories."));
        }
      }
    }



    internal bool a(j2cs.JString target, j2cs.JString entryName, j2cs.JStream source, long time, int index) {
      bool result;
      if (target.EqualsString("") && !m) {
        result = false;
      }
      else {
        j2cs.FileOutputStream output = null;
        if (!target.EqualsString("")) {
          if (!bk.EqualsString("") && new j2cs.JFile(j2cs.JString.Unwrap(target)).GetAbsolutePath().EqualsString(j2cs.JString.Unwrap(new j2cs.JFile(j2cs.JString.Unwrap(bk)).GetAbsolutePath()))) {
            throw new IOException("Archive may not be overwritten when decompressing.");
          }
          j2cs.JString[] paths = new j2cs.JString[]{target};
          if (!a(paths, index)) {
            return false;
          }
          target = paths[0];
          output = new j2cs.FileOutputStream(j2cs.JString.Unwrap(target));
        }
        byte[] buffer = new byte[bb];
        int count;
        bool dated;
        try {
          while ((count = source.Read(buffer, 0, buffer.Length)) > 0 && !d) {
            if (source is ipz72c32t) {
              bi = ((ipz72c32t) source).m();
            }
            else {
              bi += count;
            }
            if (m) {
              a(buffer, count, entryName, bi);
            }
            else {
              a(null, 0, entryName, bi);
            }
            if (output != null) {
              output.Write(buffer, 0, count);
            }
            e(0);
          }
          try {
            if (!(source is ipz72c32t)) {
              source.Close();
            }
          }
          catch (ipz72c32p) {
            if (!d) {
              a(j2cs.JString.Wrap("The CRC checksum is incorrect."), 1, index, target);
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
          if (d) {
            try {
              new j2cs.JFile(j2cs.JString.Unwrap(target)).Delete();
            }
            catch (Exception) {
            }
          }
          else {
            dated = new j2cs.JFile(j2cs.JString.Unwrap(target)).SetLastModified(time);
            if (!dated) {
              a(j2cs.JString.Wrap("Unable to set file date."), 2, index, target);
            }
          }
        }
        result = true;
      }
      return result;
    }

    /// <exclude/>
    protected internal override j2cs.JString i(ipz72c32j option) {
      j2cs.JString value;
      if (option.a(j2cs.JString.Wrap("encoding"))) {
        if (option.a()) {
          value = ba;
        }
        else {
          k(option.c());
          value = j2cs.JString.Wrap("");
        }
      }
      else if (option.a(j2cs.JString.Wrap("overwritereadonlyfiles"))) {
        if (option.a()) {
          value = j2cs.JString.Wrap(string.Concat("", bh));
        }
        else {
          bh = option.d();
          value = j2cs.JString.Wrap("");
        }
      }
      else {
        value = base.i(option);
      }
      return value;
    }

    /// <exclude/>
    public void a(byte[] data, int length, j2cs.JString name, long position) {
      long percent = 0;
      if (bj != 0) {
        percent = 100 * position / bj;
      }
      if (length != 0 && length < data.Length) {
        byte[] part = new byte[length];
        System.Array.Copy(data, 0, part, 0, length);
        a(part, name, position, (int) percent);
      }
      else {
        a(data, name, position, (int) percent);
      }
    }

    /// <exclude/>
    protected internal virtual void a(byte[] data, j2cs.JString name, long position, int percent) {
      if (bc != null) {
        bc.a(data, name, position, percent);
      }
    }

    /// <exclude/>
    public void a(j2cs.JString[] paths, bool[] overwrite) {
      if (bc != null) {
        bc.a(paths, overwrite);
      }
    }

    /// <exclude/>
    public void a(j2cs.JString message, int code, int index, j2cs.JString file, bool[] handled) {
      if (bc != null) {
        bc.a(message, code, index, file, handled);
      }
    }

    /// <exclude/>
    public void c(int index) {
      if (bc != null) {
        bc.a(index);
      }
    }

    /// <exclude/>
    public void a(int index) {
      if (bc != null) {
        bc.b(index);
      }
    }


    /// <exclude/>
    protected internal j2cs.JString i(j2cs.JString path) {
      j2cs.JString result = path.Replace('/', bd);
      return result;
    }

    /// <exclude/>
    protected internal j2cs.JString f(j2cs.JString path) {
      int colon = path.LastIndexOf(Convert.ToChar(':'));
      if (colon != -1) {
        path = j2cs.JString.Wrap(path.Substring(colon + 1));
      }
      j2cs.JString result = path.Replace(bd, '/');
      return result;
    }

    /// <exclude/>
    protected internal j2cs.JString g(j2cs.JString path) {
      int separator = j(path);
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
    protected internal j2cs.JString h(j2cs.JString path) {
      int separator = j(path);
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
    protected internal int j(j2cs.JString path) {
      int backslash = path.LastIndexOf('\\');
      int slash = path.LastIndexOf('/');
      if (backslash > slash) {
        slash = backslash;
      }
      int result = slash;
      return result;
    }

    }

}
#endif
