namespace nsoftware.core {
	/// <summary>
	/// Data-passing contract used by the compression engine, with four methods.
	/// </summary>
	interface ipz72c32as {
		void a(byte[] buffer, int offset, int count);
		void b(int value);
		void c();
		void d();
	}
}
