/*
 * Collects objects in an ArrayList and formats them with their ToString as "[a, b, c]"; an empty
 * list prints "[]".
 */
namespace nsoftware.core.j2cs {
  using System;
  using System.Text;
  using System.Collections;
  using nsoftware.core;

  internal class JList {
    private ArrayList items = new ArrayList();

    internal JList() {
    }
    internal void Add(Object item) { items.Add(item); }
    public override String ToString() {
      StringBuilder builder = new StringBuilder();
      builder.Append('[');
      for(int i = 0; i < items.Count; i++) {
        if(i > 0) builder.Append(", ");
        builder.Append(items[i].ToString());
      }
      builder.Append(']');
      return builder.ToString();
    }
  }
}
