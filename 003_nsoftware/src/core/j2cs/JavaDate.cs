/*
 * Converts between .NET DateTime ticks (100 ns units counted from year 1) and milliseconds since
 * the Unix epoch in UTC. It uses an epoch offset in milliseconds that is computed once in the
 * static constructor.
 */
namespace nsoftware.core.j2cs
{
  using System;
  using nsoftware.core;

  internal class JavaDate
  {
    private static long epochMillis;

    static JavaDate()
    {
      DateTime epoch = new DateTime(1970, 1, 1);
      DateTime start = new DateTime(1, 1, 1);
      // The span from year 1 to the epoch is 719162 days, so the offset is 719162 × 86400000 =
      // 62135596800000 ms.
      epochMillis = (epoch - start).Ticks / 10000;
    }
    /// <summary>
    /// The ticks are treated as local time and shifted to UTC before the epoch offset is
    /// subtracted; on a UTC machine, the epoch's own ticks give 0.
    /// </summary>
    public static long ToJavaTime(long ticks) { long result; DateTime time = new DateTime(ticks); time = time.ToUniversalTime(); result = time.Ticks / 10000 - epochMillis; return result; }

    /// <summary>
    /// Reverses ToJavaTime: it adds the offset, scales back to ticks and shifts the result from UTC
    /// to local time.
    /// </summary>
    public static long FromJavaTime(long millis) { long result; DateTime time = new DateTime((millis + epochMillis) * 10000); time = time.ToLocalTime(); result = time.Ticks; return result; }

  }
}
