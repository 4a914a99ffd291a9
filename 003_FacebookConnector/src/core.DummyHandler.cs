using System;

namespace FacebookConnector {
	internal sealed class ConnectorEventSink : IConnectionListener {

		public void ReportProgress(int logLevel, string msg) {}

		public void WriteField(string logLevel, int uriWithoutFile, string msg) {}

		public void SetColumnValue(int ioUrlConnectFriendlyAndGoodStatusCode, string ioUrlConnectHttpDusplay) {}

		public void SkipRows(int ioStreamSize) {}

		public void SetParameter(int ioBytesRead, string ioHttpReadFriendly) {}

		public void AddHeader(string ioStreamClose, String s) {}

		public void SetNullFlags(string ioUrlConectHttpFlagSpecial, bool[] b) {}

		public void ExecuteQuery(string mime, string option, String s, String a, String s1, bool b) {}

		public void ExecuteQuery(
				byte[] chars,
				string mime,
				string s,
				string s1,
				bool[] b
			) {
				b[0] = true;
			}

		public void SetTableName(string mime) {}

		public void SetBatchSize(int ioStreamRead) {}

		public void WriteRecord(string resultStatus, int responseMathOut, string responseFriendlyForStatusText) {}

		public void WriteBlob(int j, long nanoTime, int size, byte[] ret) {}
	}
}
