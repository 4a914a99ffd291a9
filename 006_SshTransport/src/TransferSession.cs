/*
 * Runs one transfer connection that both exchanges delimited text replies and moves file data.
 * Incoming bytes pass through OnDataReceived into Buffer, and SetIpv6Enabled cuts text ending at
 * the preamble delimiter into ReceivedText, which GetKerberosSpn waits for and GetSessionInfo
 * polls once. Outgoing bytes go through WriteBufferSegment, either to the socket or to a given
 * DataStream. Received data lands in OutputStream or, when DestinationPath is set, in a file
 * opened by PrepareFile and written by WriteData, and CloseStreams releases both.
 */
namespace SshTransport {
	using System;
	using System.IO;
	using System.Net.Sockets;

	internal class TransferSession : FirewallTcpClient {
		protected internal int Mode;

		internal TransferSession(object u, object aa)
			: this(u, null, aa) {
		}

		/// <summary>
		/// Holds received bytes not yet split into text; each match removes the text and its
		/// delimiter from the front.
		/// </summary>
		protected internal ByteBuffer Buffer = new ByteBuffer();

		/// <summary>
		/// Null while a reply is awaited; set once text before a delimiter has been decoded.
		/// </summary>
		protected internal string ReceivedText = null;

		protected internal DataStream InputStream = null;

		protected internal string SourcePath = "";
		//文件名。

		protected internal string DestinationPath = "";
		//文件名。

		protected internal int ErrorPolicy = 0;

		protected internal DataStream OutputStream = null;
		//本地流。

		private FileWriter fileWriter = null;
		//本地文件流。

		internal long BytesReceived = 0L;

		protected internal ChunkSlot[] Chunks = new ChunkSlot[] { new ChunkSlot(), new ChunkSlot() };

		/// <summary>
		/// Compared with the remote port to choose the SSL mode when none is set explicitly.
		/// </summary>
		internal int ExpectedCode = 0;

		internal TransferSession(object u, Socket aa, object ab)
			: base(u, aa, ab) {
			ApplyTimeoutSetting(60);
			O(true);
		}

		internal override void NormalizeSslMode() {
			effectiveSslMode = base.GetSslMode();
			if (effectiveSslMode == 0) {
				// Only an unset mode (0) is derived: with ExpectedCode 5 and remote port 5 the
				// mode becomes 2, and any other port gives 1.
				effectiveSslMode = (GetRemotePort() == ExpectedCode) ? 2 : 1;
			}
		}

		public virtual void SetMode(int u) {
			this.Mode = u;
		}

		public string GetDestinationPath() {
			return this.DestinationPath;
		}

		/// <summary>
		/// A non-empty path drops OutputStream, so WriteData writes to the file instead of the
		/// stream.
		/// </summary>
		public void SetDestinationPath(string u) {
			this.DestinationPath = StringHelper.H(u);
			if (this.DestinationPath.Length > 0) {
				this.OutputStream = null;
			}
		}

		internal void GetUseNtlmV2() {
			ResetHandshakeState();
			this.handshakeState = 1;
		}

		internal void SendTextWithFlag(string u, int aa) {
			SendWithFlag(base.x.f(u), aa);
		}

		internal void SendText(string u) {
			SendTextToStream(u, null);
		}

		internal void SendTextToStream(string u, DataStream aa) {
			WriteBytes(base.x.f(u), 1, aa);
		}

		internal void SendBytes(byte[] u) {
			SendWithFlag(u, 1);
		}

		private void SendWithFlag(byte[] u, int aa) {
			WriteBufferSegment(u, 0, u.Length, aa, null);
		}

		internal void WriteBytes(byte[] u, int aa, DataStream ab) {
			WriteBufferSegment(u, 0, u.Length, aa, ab);
		}

		/// <summary>
		/// With a stream, bytes are written locally, and any flag other than 1 also counts them
		/// through OnRawEvent; without one they go to SendSegment.
		/// </summary>
		internal void WriteBufferSegment(byte[] u, int aa, int ab, int ac, DataStream ad) {
			if (ad != null) {
				try {
					ad.Qx(u, aa, ab);

					if (ac != 1) {
						OnRawEvent(ab, u);
					}
				} catch (IOException ae) {
					throw new CryptoWrapException(304, ae.Message);
				}
			} else {
				SendSegment(u, aa, ab, ac);
			}
		}

		internal void GetConnectionTimeout() {
			lock (bza) {
				if (!IsConnected()) {
					return;
				}
				SetReceiveEnabled(false);
				Buffer.O();
				OpenConnection(true, true);
			}
		}

		protected internal static string ExtractHeader(string u) {
			string txt, af;
			int af1;
			if (u == null || u.Length == 0) {
				return "";
			} else {
				// A trailing "\r" gets only "\n" to finish its line break before the blank line,
				// so "A\r" becomes "A\r\n\r\n", the first blank line is found at 1 and the end
				// passed on is 3.
				txt = u.EndsWith("\r") ? (u + "\n\r\n") : (u + "\r\n\r\n");
				af1 = txt.IndexOf("\r\n\r\n");
				af = PathHelpers.SubstringBetween(txt, 0, af1 + 2);
			}

			return af;
		}

		protected internal bool HasPendingData() {
			// True when either output target is set, an open OutputStream or a non-empty
			// DestinationPath.
			return !(OutputStream == null && DestinationPath.Length == 0);
		}

		protected internal long GetSslMode() {
			if (InputStream != null) {
				long j;
				try {
					Stream s;
					try {
						s = InputStream.h;
						// Reports bytes left from the current position; pe() is tried only if this
						// throws IOException, and any other exception yields 0.
						j = s.Length - s.Position;
						return j;
					} catch (IOException) { }
					j = InputStream.pe();
				} catch (Exception) {
					return 0L;
				}
				return j;
			} else if (SourcePath != null && SourcePath.Length > 0) {
				LocalFile t = new LocalFile(SourcePath);
				if (!t.Exists()) {
					throw new CryptoWrapException(303, "Specified file does not exist.");
				} else {
					return t.GetLength();
				}
			}
			return 0L;
		}

		protected internal virtual void PrepareFile(long u) {
			try {
				// Offset 0 means a fresh start, so an existing file is deleted first.
				if (u == 0L) {
					LocalFile t = new LocalFile(DestinationPath);
					if (t.Exists()) {
						t.Delete();
					}
				}

				this.fileWriter = new FileWriter(DestinationPath, "w");
				this.fileWriter.H(u);

				if (u > 0L) {
					this.fileWriter.b(u);
				}
			} catch (IOException) {
				CryptoWrapException txt = new CryptoWrapException(304, "Cannot open/write file \"" + DestinationPath + "\".");
				// Policy 0 throws, 1 hands the error to j, and any other value ignores it and
				// leaves fileWriter unset.
				switch (this.ErrorPolicy) {
					case 0:
						throw txt;
					case 1:
						j(txt);
						break;
				}
			}
		}

		protected internal void WriteData(byte[] u, int aa, int ab, byte[] ac) {
			if (this.OutputStream != null) {
				try {
					this.OutputStream.Qx(u, aa, ab);
					// ac must not be null; a non-empty ac is written after the data segment.
					if (ac.Length > 0) {
						this.OutputStream.pg(ac);
					}
				} catch (IOException) {
					// Releasing both targets before throwing keeps a failed write from leaving a
					// file open.
					CloseStreams();
					throw new CryptoWrapException(304, "Cannot write to local stream.");
				}
			} else if (this.fileWriter != null) {
				try {
					this.fileWriter.l(u, aa, ab);
					if (ac.Length > 0) {
						this.fileWriter.n(ac);
					}
				} catch (IOException) {
					CloseStreams();
					throw new CryptoWrapException(304, "Cannot write file \"" + DestinationPath + "\".");
				}
			}
		}

		protected internal void CloseStreams() {
			// OutputStream is closed only when closing after transfer is enabled; otherwise it
			// stays assigned for the caller.
			if (this.OutputStream != null && GetCloseStreamAfterTransfer()) {
				try {
					this.OutputStream.pW();
				} catch (IOException) { } finally {
					this.OutputStream = null;
				}
			}

			if (this.fileWriter != null) {
				try {
					this.fileWriter.G();
				} catch (IOException) { } finally {
					this.fileWriter = null;
				}
			}
		}

		internal bool GetReuseSslSession() {
			return SetIpv6Enabled(true);
		}

		internal bool SetIpv6Enabled(bool u) {
			int txt = -1;
			int txt1 = 0;

			byte[] b = GetPreamble();
			if (b.Length > 0) {
				txt = Buffer.z(b);
				txt1 = b.Length;
			}

			// With u false the delimiter is only searched for, so Buffer is left intact. Example:
			// delimiter found at 3 with length 2 decodes bytes 0 to 2 and then removes 5 bytes.
			if (txt != -1 && u) {
				byte[] data = Buffer.c();
				ReceivedText = DecodeText(data, 0, txt);
				Buffer.X(0, txt + txt1);
			}

			return !(txt == -1);
		}

		internal virtual void GetKerberosSpn() {
			((CryptoConstants)this).GetReuseSslSession();

			ReceivedText = null;
			// Text already sitting in Buffer may satisfy the request without reading from the
			// socket.
			if (Buffer.A() > 0 && GetReuseSslSession()) {
				return;
			}

			SetReceiveEnabled(true);
			WaitWithTimeout(0);

			while (ReceivedText == null) {
				if (!IsConnected()) {
					// Loops until a reply is decoded; a dropped connection throws the stored error
					// e, or code 32000 when there is none.
					throw (e == null) ? new CryptoWrapException(32000, "Connection closed.") : e;
				}
				LV();
			}
		}

		internal virtual void GetSessionInfo() {
			lock (bza) {
				((CryptoConstants)this).GetReuseSslSession();

				ReceivedText = null;
				if (Buffer.A() > 0 && GetReuseSslSession()) {
					return;
				}

				SetReceiveEnabled(true);
				// A single LV pass under the lock, so ReceivedText may still be null afterwards.
				LV();
				SetReceiveEnabled(false);
			}
		}

		protected internal virtual string DecodeText(byte[] u, int aa, int ab) {
			return StringHelper.BN(u, aa, ab);
		}

		public override void OnDataReceived(byte[] u, bool aa) {
			// With nothing buffered and aa set, the whole chunk is one reply and skips the buffer.
			if (Buffer.A() == 0 && aa) {
				ReceivedText = DecodeText(u, 0, u.Length);
			} else {
				Buffer.l(u);
				if (aa) {
					Buffer.G(StringHelper.D(GetPreamble()));
				}
				// Reception stays on until a full delimited reply has been extracted.
				if (!GetReuseSslSession()) {
					return;
				}
			}
			SetReceiveEnabled(false);
		}

		public override void OnRawEvent(int u, byte[] aa) {
			// Counting stops once an error e is recorded.
			if (e == null) {
				BytesReceived += u;
				OnBlockWritten(0, BytesReceived, aa);
			}
		}

		public override void ReportError(int u, string aa) { }

		public virtual void OnStatusMessage(int u, string aa) { }

		public virtual void OnStatusCode(int u) { }

		public virtual void OnDataBlock(int u, long aa, byte[] ab, int ac, int ad) {
			OnBlockWritten(u, aa, StringHelper.i(ab, ac, ad));
		}

		public virtual void OnBlockWritten(int u, long aa, byte[] ab) { }

		public virtual void OnProgress(int u) { }

		protected internal static byte[] SpaceBytes = StringHelper.Ki(" ");

		protected internal static byte[] DashBytes = StringHelper.Ki("-");
	}
}
