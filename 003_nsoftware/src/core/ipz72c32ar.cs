namespace nsoftware.core {
	/// <summary>
	/// Data-passing contract used by the compression engine, with a single method.
	/// </summary>
	interface ipz72c32ar {
		void n(byte[] buffer, int offset, int count);
	}
}
