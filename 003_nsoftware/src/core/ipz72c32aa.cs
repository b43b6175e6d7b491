#if COREDLL || COMPACT_FRAMEWORK
#else
using System;
using System.IO;
using System.ComponentModel;

using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Class ipz72c32aa.
    /// </summary>
    internal class ipz72c32aa : ipz72c32g, ipz72c32ar {

    int entryIndex = 0;

    bool entryPrepared = false;

    ipz72c32t archiveStream = null;

    protected internal j2cs.JString bo = j2cs.JString.Wrap("");

    j2cs.JString entryName = j2cs.JString.Wrap("");

    j2cs.JString filePath = j2cs.JString.Wrap("");

    long entryDate = 0;

    /// <exclude/>
    public ipz72c32aa(object owner, object context) : base(context) {
      if (owner is ipz72c32r) {
        bc = (ipz72c32r) owner;
      }
    }

    /// <exclude/>
    public void n(byte[] data, int offset, int length) {
      a(data, length, bk, bi);
    }

    /// <summary>
    /// Name of the file as stored in the archive.
    /// </summary>
    public j2cs.JString i() {
      j2cs.JString name = entryName;
      return name;
    }

    /// <summary>
    /// Name of the file as stored in the archive.
    /// </summary>
    public void b(j2cs.JString name) {
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      entryName = f(name);
    }

    /// <summary>
    /// Local file that is compressed, or that receives the decompressed data.
    /// </summary>
    public j2cs.JString j() {
      j2cs.JString path = filePath;
      return path;
    }

    /// <summary>
    /// Local file that is compressed, or that receives the decompressed data.
    /// </summary>
    public void c(j2cs.JString path) {
      if (az == 2) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      filePath = i(path);
    }

    void OpenArchive() {
      if (archiveStream == null) {

        // only open the stream when an archive file name is set
        if (bk.Length() > 0) {
          try {
            archiveStream = new ipz72c32t(new j2cs.FileInputStream(j2cs.JString.Unwrap(bk)));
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
            a(new ipz72c32m(ex));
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
    public bool g() {
      OpenArchive();
      bool hasEntry = archiveStream != null ? archiveStream.b() : false;
      return hasEntry;
    }

    /// <summary>
    /// Sets the archive file name and closes any archive that is open.
    /// </summary>
    public override void o(j2cs.JString archive) {
      base.o(archive);
      if (archiveStream != null) {
        try {
          try {
            archiveStream.Close();
          }
          catch (IOException ex) {
            throw new ipz72c32m(ex);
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
    public void a(j2cs.JString path) {
      bo = i(path);
      if (!path.EqualsString("") && !d(path)) {
        bo = j2cs.JString.Wrap(j2cs.JString.Unwrap(bo) + ipz72c32g.bd);
      }
    }

    /// <summary>
    /// Directory that extracted files are written to.
    /// </summary>
    public j2cs.JString k() {
      j2cs.JString path = bo;
      return path;
    }

    /// <exclude/>
    protected internal bool d(j2cs.JString path) {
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
    public long e() {
      long time = j2cs.JavaDate.FromJavaTime(entryDate);
      return time;
    }

    /// <summary>
    /// This method compresses the file into the archive.
    /// </summary>
    public void l() {
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      j2cs.FileOutputStream output = null;
      j2cs.FileInputStream input = null;
      try {
        if (!bk.EqualsString("")) {
          j2cs.JString archiveFull = new j2cs.JFile(j2cs.JString.Unwrap(bk)).GetAbsolutePath();
          j2cs.JString sourceFull = new j2cs.JFile(j2cs.JString.Unwrap(filePath)).GetAbsolutePath();
          if (archiveFull.EqualsString(j2cs.JString.Unwrap(sourceFull))) {
            a(112, j2cs.JString.Wrap("File cannot be compressed to itself."));
          }
        }
        if (!o()) {
          return;
        }
        bj = (int) new j2cs.JFile(j2cs.JString.Unwrap(filePath)).Length();
        az = 2;
        base.c(0);
        output = bk.EqualsString("") ? null : new j2cs.FileOutputStream(j2cs.JString.Unwrap(bk));
        ipz72c32y writer = new ipz72c32y(output, ba, this);
        input = new j2cs.FileInputStream(j2cs.JString.Unwrap(filePath));
        if (entryName.EqualsString("")) {
          entryName = DefaultEntryName();
        }
        writer.a(entryName);
        writer.a(new j2cs.JFile(j2cs.JString.Unwrap(filePath)).LastModified());
        writer.b(base.l);
        byte[] buffer = new byte[ipz72c32g.bb];
        int count;
        while ((count = input.Read(buffer, 0, ipz72c32g.bb)) > 0 && !base.d) {
          bi += count;
          if (!base.m) {
            a(null, 0, bk, bi);
          }
          writer.Write(buffer, 0, count);
          e(0);
        }
        input.Close();
        writer.Close();
        if (output != null) {
          output.Close();
        }
        if (base.d) {
          new j2cs.JFile(j2cs.JString.Unwrap(bk)).Delete();
          base.d = false;
        }
        az = 1;
        base.a(0);
      }
      catch (IOException ex) {
        a(ex);
      }
      finally {
        if (input != null) {
          input.Close();
        }
        if (output != null) {
          output.Close();
        }
        az = 1;
      }
    }

    void ThrowPendingError() {
      ipz72c32ai error = t();
      try {
        if (error != null) {
          throw error;
        }
      }
      finally {
        base.a((ipz72c32ai) null);
      }
    }

    /// <summary>
    /// This method uncompresses all archived entries.
    /// </summary>
    public void m() {
      ThrowPendingError();
      OpenArchive();
      ThrowPendingError();
      while (g()) {
        f();
        h();
      }
    }

    /// <summary>
    /// This method extracts the current archive entry to its destination file.
    /// </summary>
    public void h() {
      base.d = false;
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      if (bk.EqualsString("")) {
        a(119, j2cs.JString.Wrap("A valid archive filename must be specified."));
      }
      try {
        bi = 0;
        bj = (int) new j2cs.JFile(j2cs.JString.Unwrap(bk)).Length();
        OpenArchive();
        f();
        az = 3;
        base.c(entryIndex);
        if (!bo.EqualsString("")) {
          new j2cs.JFile(j2cs.JString.Unwrap(bo)).Mkdirs();
        }
        j2cs.JString target = bo.Length() > 0 ? j2cs.JString.Concat(bo, filePath) : filePath;
        a(target, entryName, archiveStream, archiveStream.c(), 0);
        archiveStream.h();
        archiveStream.g();
        az = 1;
        entryPrepared = false;
        base.a(entryIndex++);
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
        a(ex);
      }
      finally {
        az = 0;
      }
    }

    /// <summary>
    /// This method reads the header of the next archive entry.
    /// After this method returns, entry metadata can be checked before decompressing the entry.
    /// </summary>
    public void f() {
      if (s()) {
        a(125, j2cs.JString.Wrap("Component is busy."));
      }
      if (bk.EqualsString("")) {
        a(119, j2cs.JString.Wrap("A valid archive filename must be specified."));
      }
      try {
        if (!entryPrepared) {
          OpenArchive();
          if (g()) {
            archiveStream.i();
            entryName = archiveStream.d();
            filePath = DefaultOutputName();
            entryDate = archiveStream.c();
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
        throw new ipz72c32m(ex);
      }
    }

    j2cs.JString DefaultEntryName() {
      j2cs.JString name = j2cs.JString.Concat(bk, j2cs.JString.Wrap(".zipped"));
      if (!filePath.EqualsString("")) {
        name = filePath;
      }
      else if (bk.Length() > 4 && bk.Substring(bk.Length() - 3).Equals(".gz")) {
        name = j2cs.JString.Wrap(bk.Substring(0, bk.Length() - 3));
      }
      j2cs.JString result = h(name);
      return result;
    }

    j2cs.JString DefaultOutputName() {
      j2cs.JString name = j2cs.JString.Wrap(j2cs.JString.Unwrap(j2cs.JString.Concat(bk, j2cs.JString.Wrap("."))) + entryIndex + ".unzipped");
      if (!entryName.EqualsString("")) {
        name = entryName;
      }
      else if (bk.Length() > 4 && bk.Substring(bk.Length() - 3).Equals(".gz")) {
        name = j2cs.JString.Wrap(bk.Substring(0, bk.Length() - 3) + "." + entryIndex);
      }
      name = h(name);
      j2cs.JString result = name;
      return result;
    }


    }

}
#endif
