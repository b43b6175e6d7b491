namespace nsoftware.core {
	/// <summary>
	/// Value source that Deflater combines with each output byte when it is set.
	/// </summary>
	interface IByteCipher {
		byte NextKeyByte();
		void UpdateKeys(byte value);
	}
}
