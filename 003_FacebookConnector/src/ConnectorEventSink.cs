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

		// The listener's callbacks, which this version's members take under the names above.
		void IConnectionListener.OnStatus(int i, string str) { ReportProgress(i, str); }
		void IConnectionListener.OnHeader(string str, int i, string str2) { WriteField(str, i, str2); }
		void IConnectionListener.OnError(int i, string str) { SetColumnValue(i, str); }
		void IConnectionListener.OnProgress(int i) { SkipRows(i); }
		void IConnectionListener.OnLog(int i, string str) { SetParameter(i, str); }
		void IConnectionListener.OnRedirect(string str, string str2) { AddHeader(str, str2); }
		void IConnectionListener.OnCertificate(string str, bool[] zArr) { SetNullFlags(str, zArr); }
		void IConnectionListener.OnConnected(string str, string str2, string str3, string str4, string str5, bool z) { ExecuteQuery(str, str2, str3, str4, str5, z); }
		void IConnectionListener.OnConnected(byte[] bArr, string str, string str2, string str3, bool[] zArr) { ExecuteQuery(bArr, str, str2, str3, zArr); }
		void IConnectionListener.OnDisconnected(string str) { SetTableName(str); }
		void IConnectionListener.OnTransfer(int i) { SetBatchSize(i); }
		void IConnectionListener.OnStartTransfer(string str, int i, string str2) { WriteRecord(str, i, str2); }
		void IConnectionListener.OnData(int i, long j, int i2, byte[] bArr) { WriteBlob(i, j, i2, bArr); }
	}
}
