namespace nsoftware.core {
	/// <summary>
	/// Events of a component (BeginFile, EndFile, Error, Overwrite, Progress), with the members of
	/// IArchiveEvents.
	/// </summary>
	interface IGzipEvents : IArchiveEvents {
	}
}
