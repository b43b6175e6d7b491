using System;

namespace nsoftware.core.j2cs
{
  using nsoftware.core;

  /// <summary>
  /// Wraps a .NET string with Java-style members; text can only be null if the constructor is given
  /// null, and most members then throw.
  /// </summary>
  internal class JString : System.IComparable {
    private String text;

    internal int Length() { int result = text.Length; return result; }
    internal JString(String value) { text = value; }
    /// <summary>
    /// Decodes with the system's default ANSI code page, so results depend on the machine's
    /// settings.
    /// </summary>
    internal JString(byte[] bytes, int offset, int count) { text = System.Text.Encoding.Default.GetString(bytes, offset, count); }
    public static String Unwrap(JString value) { String result = (value != null ? value.text : null); return result; }
    public static JString Wrap(String value) { JString result = value != null ? new JString(value) : null; return result; }
    /// <summary>
    /// A null operand becomes the literal text "null", as Java string concatenation does.
    /// </summary>
    public static JString Concat(JString first, JString second) { JString result = new JString((first == null ? "null" : first.text) + (second == null ? "null" : second.text)); return result; }

    internal char CharAt (int index) { char result = text[index]; return result; }
    internal String Substring (int begin) { String result = text.Substring(begin); return result; }
    /// <summary>
    /// end is exclusive: Substring(2, 5) returns 3 characters, from index 2 to 4.
    /// </summary>
    internal String Substring (int begin, int end) { String result = text.Substring(begin, (end) - (begin)); return result; }
    internal JString Trim () { JString result = Wrap(text.Trim()); return result; }
    internal int IndexOf (String value) { int result = text.IndexOf(value); return result; }
    internal int IndexOf (String value, int start) { int result = text.IndexOf(value, start); return result; }
    internal int LastIndexOf (char value) { int result = text.LastIndexOf(value); return result; }
    internal int LastIndexOf (String value) { int result = text.LastIndexOf(value); return result; }
    internal bool StartsWith (String value) { bool result = text.StartsWith(value); return result; }
    /// <summary>
    /// Compares equal to both a JString and a plain string holding the same text.
    /// </summary>
    public override bool Equals (System.Object value) { if (value is JString) value = ((JString)value).text; bool result = text.Equals(value); return result; }
    public override int GetHashCode() { int result = text.GetHashCode(); return result; }
    internal bool EqualsString (String value) { bool result = text.Equals(value); return result; }
    /// <summary>
    /// Case-insensitive comparison using the current culture.
    /// </summary>
    internal bool EqualsIgnoreCase (String value) { bool result = (string.Compare(text,value,true) == 0); return result; }
    public int CompareTo (System.Object value) { if (value is JString) value = ((JString)value).text; int result = text.CompareTo(value); return result; }
    internal JString Replace (char oldChar, char newChar) { JString result = Wrap(text.Replace(oldChar, newChar)); return result; }
    /// <summary>
    /// Encodes with the same default code page as the byte constructor, so a round trip holds only
    /// for characters that code page can represent.
    /// </summary>
    internal byte[] GetBytes () { byte[] result = System.Text.Encoding.Default.GetBytes(text); return result; }
    public override String ToString() { String result = text; return result; }
  }
}
