namespace nsoftware.core {
	/// <summary>
	/// Value source that ipz72c32l combines with each output byte when it is set.
	/// </summary>
	interface ipz72c32i {
		byte a();
		void a(byte value);
	}
}
