using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// A configuration string: "name=value" sets a value, "name" alone reads it.
    /// </summary>
    internal class ipz72c32j {

    JString name;

    JString value = JString.Wrap("");

    bool read;

    /// <exclude/>
    public ipz72c32j(JString setting) {
      int equals = setting.IndexOf("=");
      read = equals == -1;
      if (read) {
        name = setting.Trim();
      }
      else {
        name = JString.Wrap(setting.Substring(0, equals)).Trim();
        value = JString.Wrap(setting.Substring(equals + 1)).Trim();
      }
    }

    /// <summary>
    /// Whether the setting has this name (case is ignored).
    /// </summary>
    public bool a(JString other) {
      bool result = name.EqualsIgnoreCase(JString.Unwrap(other));
      return result;
    }

    /// <summary>
    /// Whether the value is read rather than set.
    /// </summary>
    public bool a() {
      bool result = read;
      return result;
    }

    /// <summary>
    /// The name.
    /// </summary>
    public JString b() {
      JString result = name;
      return result;
    }

    /// <summary>
    /// The value to set.
    /// </summary>
    public JString c() {
      JString result = value;
      return result;
    }

    /// <summary>
    /// The value to set as a boolean: "true" or "1".
    /// </summary>
    public bool d() {
      bool result = value.EqualsIgnoreCase("true") || value.EqualsString("1");
      return result;
    }
    }

}
