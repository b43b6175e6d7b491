using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// Bytes to and from strings, through JString's own conversion; null stays null.
    /// </summary>
    internal class ipz72c32e {

    /// <exclude/>
    public static JString a(byte[] value) {
      JString result = value != null ? new JString(value, 0, value.Length) : null;
      return result;
    }

    /// <exclude/>
    public static byte[] b(JString value) {
      byte[] result = value != null ? value.GetBytes() : null;
      return result;
    }
    }

}
