/*
 * Converts strings to byte arrays and back by passing them, wrapped as JString, through
 * ipz72c32e.b and ipz72c32e.a.
 */
using nsoftware.core;

namespace nsoftware.core.j2cs
{
  internal class ByteStrings
  {
    public static byte[] ToBytes (string value)
    {
      return nsoftware.core.ipz72c32e.b(JString.Wrap(value));
    }

    public static string FromBytes(byte[] value)
    {
      return JString.Unwrap(nsoftware.core.ipz72c32e.a(value));
    }
  }
}
