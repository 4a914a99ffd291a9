/*
 * Holds two static size limits, both just below the unsigned 32-bit maximum.
 */
namespace SshTransport {
	internal sealed class ZipLimits {
		public ZipLimits() {}
		public static long Zip64Threshold = 4200000000L;
		public static long MaxEntrySize = 4294967294L;
	}
}
