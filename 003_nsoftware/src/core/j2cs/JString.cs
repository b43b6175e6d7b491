/*
 * Holds a .NET string behind Java-style string operations. Wrap and Unwrap map null to null in
 * both directions, so optional values pass through unchanged. Equals, GetHashCode and CompareTo
 * work on the held text and accept either a JString or a plain string. Conversions between bytes
 * and text use Encoding.Default, so the results depend on the system's default encoding.
 */
using System;

namespace nsoftware.core.j2cs
{
  using nsoftware.core;

  internal class JString : System.IComparable {
    private String text;

    internal int Length() { return text.Length; }
    internal JString(String value) { text = value; }
    /// <summary>
    /// Decodes count bytes starting at offset with Encoding.Default.
    /// </summary>
    internal JString(byte[] bytes, int offset, int count) { text = System.Text.Encoding.Default.GetString(bytes, offset, count); }
    public static String Unwrap(JString value) { return (value != null ? value.text : null); }
    public static JString Wrap(String value) { return value != null ? new JString(value) : null; }
    /// <summary>
    /// A null operand contributes the literal text "null"; for example, Concat(Wrap("a"), null)
    /// gives "anull".
    /// </summary>
    public static JString Concat(JString first, JString second) { return new JString((first == null ? "null" : first.text) + (second == null ? "null" : second.text)); }

    internal char CharAt (int index) { return text[index]; }
    internal String Substring (int begin) { return text.Substring(begin); }
    /// <summary>
    /// The end index is exclusive: on "abcdefg", Substring(2, 5) takes 5 - 2 = 3 characters and
    /// gives "cde".
    /// </summary>
    internal String Substring (int begin, int end) { return text.Substring(begin, (end) - (begin)); }
    internal JString Trim () { return Wrap(text.Trim()); }
    internal int IndexOf (String value) { return text.IndexOf(value); }
    internal int IndexOf (String value, int start) { return text.IndexOf(value, start); }
    internal int LastIndexOf (char value) { return text.LastIndexOf(value); }
    internal int LastIndexOf (String value) { return text.LastIndexOf(value); }
    internal bool StartsWith (String value) { return text.StartsWith(value); }
    /// <summary>
    /// A JString argument is compared by its text, so Wrap("x") equals both Wrap("x") and "x".
    /// </summary>
    public override bool Equals (System.Object value) { if (value is JString) value = ((JString)value).text; return text.Equals(value); }
    public override int GetHashCode() { return text.GetHashCode(); }
    internal bool EqualsString (String value) { return text.Equals(value); }
    internal bool EqualsIgnoreCase (String value) { return (string.Compare(text,value,true) == 0); }
    /// <summary>
    /// An argument that is neither a JString nor a string makes String.CompareTo throw
    /// ArgumentException.
    /// </summary>
    public int CompareTo (System.Object value) { if (value is JString) value = ((JString)value).text; return text.CompareTo(value); }
    internal JString Replace (char oldChar, char newChar) { return Wrap(text.Replace(oldChar, newChar)); }
    internal byte[] GetBytes () { return System.Text.Encoding.Default.GetBytes(text); }
    public override String ToString() { return text; }
  }
}
