/*
 * Declares a byte-slice member t and a long-returning member s.
 */
namespace nsoftware.core {
	interface ipz72c32d {
		void t(byte[] buffer, int offset, int count);
		long s();
	}
}
