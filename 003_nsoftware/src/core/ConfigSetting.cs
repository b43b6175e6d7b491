using nsoftware.core.j2cs;

namespace nsoftware.core {
    /// <summary>
    /// A configuration string: "name=value" sets a value, "name" alone reads it.
    /// </summary>
    internal class ConfigSetting {

    JString name;

    JString value = JString.Wrap("");

    bool read;

    /// <exclude/>
    public ConfigSetting(JString setting) {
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
    public bool HasName(JString other) {
      return name.EqualsIgnoreCase(JString.Unwrap(other));
    }

    /// <summary>
    /// Whether the value is read rather than set.
    /// </summary>
    public bool IsRead() {
      return read;
    }

    /// <summary>
    /// The name.
    /// </summary>
    public JString GetName() {
      return name;
    }

    /// <summary>
    /// The value to set.
    /// </summary>
    public JString GetValue() {
      return value;
    }

    /// <summary>
    /// The value to set as a boolean: "true" or "1".
    /// </summary>
    public bool GetBoolValue() {
      return value.EqualsIgnoreCase("true") || value.EqualsString("1");
    }
    }

}
