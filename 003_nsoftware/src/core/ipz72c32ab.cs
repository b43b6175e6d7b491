namespace nsoftware.core {
	/// <summary>
	/// Data-passing contract used by the compression engine; the a overloads differ only by their
	/// parameters.
	/// </summary>
	interface ipz72c32ab {
	  void a(byte[] buffer, nsoftware.core.j2cs.ipz72c32g value, long offset,
			int length);
	  void a(nsoftware.core.j2cs.ipz72c32g[] values, bool[] results);
	  void a(nsoftware.core.j2cs.ipz72c32g value, int start, int length,
			nsoftware.core.j2cs.ipz72c32g result, bool[] flags);
	  void a(int value);
	  void b(int value);
	}
}
