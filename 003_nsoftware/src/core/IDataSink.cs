/*
 * Declares a sink that accepts a slice of a byte buffer.
 */
namespace nsoftware.core {
	interface IDataSink {
		void Write(byte[] buffer, int offset, int count);
	}
}
