/*
 * Callbacks an archive engine raises on its owner: progress with a data buffer, overwrite and
 * error prompts, and each file's begin and end.
 */
namespace nsoftware.core {
	interface IArchiveEvents {
	  void FireProgress(byte[] buffer, nsoftware.core.j2cs.JString value, long offset,
			int length);
	  void FireOverwrite(nsoftware.core.j2cs.JString[] values, bool[] results);
	  void FireError(nsoftware.core.j2cs.JString value, int start, int length,
			nsoftware.core.j2cs.JString result, bool[] flags);
	  void FireBeginFile(int value);
	  void FireEndFile(int value);
	}
}
