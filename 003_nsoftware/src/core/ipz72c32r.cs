namespace nsoftware.core {
	/// <summary>
	/// Events of a component (BeginFile, EndFile, Error, Overwrite, Progress), with the members of
	/// ipz72c32ab.
	/// </summary>
	interface ipz72c32r : ipz72c32ab {
	}
}
