namespace nsoftware.core {
	/// <summary>
	/// Data-passing contract used by the compression engine; the a overloads differ only by their
	/// parameters.
	/// </summary>
	interface ipz72c32ab {
	  void a(byte[] buffer, nsoftware.core.j2cs.JString value, long offset,
			int length);
	  void a(nsoftware.core.j2cs.JString[] values, bool[] results);
	  void a(nsoftware.core.j2cs.JString value, int start, int length,
			nsoftware.core.j2cs.JString result, bool[] flags);
	  void a(int value);
	  void b(int value);
	}
}
