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

    protected internal j2cs.ipz72c32g bo = j2cs.ipz72c32g.a("");

    j2cs.ipz72c32g entryName = j2cs.ipz72c32g.a("");

    j2cs.ipz72c32g filePath = j2cs.ipz72c32g.a("");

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
    public j2cs.ipz72c32g i() {
      j2cs.ipz72c32g name = entryName;
      return name;
    }

    /// <summary>
    /// Name of the file as stored in the archive.
    /// </summary>
    public void b(j2cs.ipz72c32g name) {
      if (s()) {
        a(125, j2cs.ipz72c32g.a("Component is busy."));
      }
      entryName = f(name);
    }

    /// <summary>
    /// Local file that is compressed, or that receives the decompressed data.
    /// </summary>
    public j2cs.ipz72c32g j() {
      j2cs.ipz72c32g path = filePath;
      return path;
    }

    /// <summary>
    /// Local file that is compressed, or that receives the decompressed data.
    /// </summary>
    public void c(j2cs.ipz72c32g path) {
      if (az == 2) {
        a(125, j2cs.ipz72c32g.a("Component is busy."));
      }
      filePath = i(path);
    }

    void OpenArchive() {
      if (archiveStream == null) {

        // only open the stream when an archive file name is set
        if (bk.b() > 0) {
          try {
            archiveStream = new ipz72c32t(new j2cs.ipz72c32b(j2cs.ipz72c32g.a(bk)));
          }
          catch (IOException ex) {
            try {
              if (archiveStream != null) {
                archiveStream.q();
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
    public override void o(j2cs.ipz72c32g archive) {
      base.o(archive);
      if (archiveStream != null) {
        try {
          try {
            archiveStream.q();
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
    public void a(j2cs.ipz72c32g path) {
      bo = i(path);
      if (!path.b("") && !d(path)) {
        bo = j2cs.ipz72c32g.a(j2cs.ipz72c32g.a(bo) + ipz72c32g.bd);
      }
    }

    /// <summary>
    /// Directory that extracted files are written to.
    /// </summary>
    public j2cs.ipz72c32g k() {
      j2cs.ipz72c32g path = bo;
      return path;
    }

    /// <exclude/>
    protected internal bool d(j2cs.ipz72c32g path) {
      char last;
      bool result;
      if (path.b() == 0) {
        result = false;
      }
      else {
        last = path.b(path.b() - 1);
        result = last == '/' || last == '\\';
      }
      return result;
    }

    /// <summary>
    /// This property gives the modification time of the current entry.
    /// </summary>
    public long e() {
      long time = j2cs.ipz72c32e.a(entryDate);
      return time;
    }

    /// <summary>
    /// This method compresses the file into the archive.
    /// </summary>
    public void l() {
      if (s()) {
        a(125, j2cs.ipz72c32g.a("Component is busy."));
      }
      try {
        if (!o()) {
          return;
        }
        if (!bk.b("")) {
          j2cs.ipz72c32g archiveFull = new j2cs.ipz72c32f(j2cs.ipz72c32g.a(bk)).h();
          j2cs.ipz72c32g sourceFull = new j2cs.ipz72c32f(j2cs.ipz72c32g.a(filePath)).h();
          if (archiveFull.b(j2cs.ipz72c32g.a(sourceFull))) {
            a(112, j2cs.ipz72c32g.a("File cannot be compressed to itself."));
          }
        }
        bj = (int) new j2cs.ipz72c32f(j2cs.ipz72c32g.a(filePath)).f();
        az = 2;
        base.c(0);
        j2cs.ipz72c32d output = bk.b("") ? null : new j2cs.ipz72c32d(j2cs.ipz72c32g.a(bk));
        ipz72c32y writer = new ipz72c32y(output, ba, this);
        j2cs.ipz72c32b input = new j2cs.ipz72c32b(j2cs.ipz72c32g.a(filePath));
        if (entryName.b("")) {
          entryName = DefaultEntryName();
        }
        writer.a(entryName);
        writer.a(new j2cs.ipz72c32f(j2cs.ipz72c32g.a(filePath)).d());
        writer.b(base.l);
        byte[] buffer = new byte[ipz72c32g.bb];
        int count;
        while ((count = input.g(buffer, 0, ipz72c32g.bb)) > 0 && !base.d) {
          bi += count;
          if (!base.m) {
            a(null, 0, bk, bi);
          }
          writer.p(buffer, 0, count);
          e(0);
        }
        input.q();
        writer.q();
        if (output != null) {
          output.q();
        }
        if (base.d) {
          new j2cs.ipz72c32f(j2cs.ipz72c32g.a(bk)).e();
          base.d = false;
        }
        az = 1;
        base.a(0);
      }
      catch (IOException ex) {
        a(ex);
      }
      finally {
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
        a(125, j2cs.ipz72c32g.a("Component is busy."));
      }
      if (bk.b("")) {
        a(119, j2cs.ipz72c32g.a("A valid archive filename must be specified."));
      }
      try {
        bi = 0;
        bj = (int) new j2cs.ipz72c32f(j2cs.ipz72c32g.a(bk)).f();
        OpenArchive();
        f();
        az = 3;
        base.c(entryIndex);
        if (!bo.b("")) {
          new j2cs.ipz72c32f(j2cs.ipz72c32g.a(bo)).g();
        }
        j2cs.ipz72c32g target = bo.b() > 0 ? j2cs.ipz72c32g.a(bo, filePath) : filePath;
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
            archiveStream.q();
          }
        }
        catch (Exception ) {
        }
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
        a(125, j2cs.ipz72c32g.a("Component is busy."));
      }
      if (bk.b("")) {
        a(119, j2cs.ipz72c32g.a("A valid archive filename must be specified."));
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
            archiveStream.q();
          }
        }
        catch (IOException ) {
        }
        archiveStream = null;
        throw new ipz72c32m(ex);
      }
    }

    j2cs.ipz72c32g DefaultEntryName() {
      j2cs.ipz72c32g name = j2cs.ipz72c32g.a(bk, j2cs.ipz72c32g.a(".zipped"));
      if (!filePath.b("")) {
        name = filePath;
      }
      else if (bk.b() > 4 && bk.a(bk.b() - 3).Equals(".gz")) {
        name = j2cs.ipz72c32g.a(bk.a(0, bk.b() - 3));
      }
      j2cs.ipz72c32g result = h(name);
      return result;
    }

    j2cs.ipz72c32g DefaultOutputName() {
      j2cs.ipz72c32g name = j2cs.ipz72c32g.a(j2cs.ipz72c32g.a(j2cs.ipz72c32g.a(bk, j2cs.ipz72c32g.a("."))) + entryIndex + ".unzipped");
      if (!entryName.b("")) {
        name = entryName;
      }
      else if (bk.b() > 4 && bk.a(bk.b() - 3).Equals(".gz")) {
        name = j2cs.ipz72c32g.a(bk.a(0, bk.b() - 3) + "." + entryIndex);
      }
      name = h(name);
      j2cs.ipz72c32g result = name;
      return result;
    }


    }

}
#endif
