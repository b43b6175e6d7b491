/*
 * Receives Deflater's compressed blocks and raw bytes, then flushes and closes.
 */
namespace nsoftware.core {
	interface IDeflaterOutput {
		void WriteOutput(byte[] buffer, int offset, int count);
		void WriteOutputByte(int value);
		void FlushOutput();
		void CloseOutput();
	}
}
