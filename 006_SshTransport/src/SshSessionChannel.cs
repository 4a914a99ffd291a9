/*
 * Keeps one SSH channel's state for an SshTransportBase: ids, flow-control windows and maximum
 * packet sizes on both sides, plus a buffer of incoming data. Data, EOF and close messages go out
 * through the transport, and FlushBuffer hands buffered data to the transport's OnChannelData. The
 * transport reference acts as a shared switch: SendClose clears it. After that, SendData, SendEof,
 * SetReceiveEnabled and SendClose itself do nothing.
 */
using System;
using System.Net.Sockets;

namespace SshTransport {
internal sealed class SshSessionChannel : ChannelBase {
  public long GetByteCounter() { return byteCounter; }
  public void SetByteCounter(long byteCounter) { this.byteCounter = byteCounter; }

  public int GetChannelFlags() { return channelFlags; }
  public void SetChannelFlags(int channelFlags) { this.channelFlags = channelFlags; }

  /// <summary>
  /// Each pass wraps the taken bytes as one binary string in a single reused SshPacket, rewinds it
  /// and gives it to OnChannelData; without a transport the bytes are taken but not delivered. The
  /// flushing flag lets SetPendingLength be called from inside OnChannelData without starting a
  /// nested flush, and the loop sees the new length on its next check. finally clears the flag even
  /// if a handler throws.
  /// </summary>
  public void FlushBuffer(byte[] data) {
    flushing = true;
    try {
      if (data != null && data.Length > 0) {
        pendingBuffer.j(data);
      }
      SshPacket buffer = new SshPacket();
      while (pendingBuffer.P() >= pendingLength && pendingBuffer.P() > 0) {
        if (pendingLength > 0) {
          data = pendingBuffer.w(0, pendingLength);
          pendingBuffer = pendingBuffer.X(0, pendingLength);
        } else {
          data = pendingBuffer.j();
          pendingBuffer.G();
        }
        buffer.Clear();
        buffer.WriteBinaryString(data);
        buffer.Rewind();
        if (this.transport != null) {
          this.transport.OnChannelData(this, buffer);
        }
      }
    } finally {
      flushing = false;
    }
  }

  public int GetPendingLength() { return pendingLength; }
  /// <summary>
  /// Outside a flush, this runs FlushBuffer at once with no new data, so bytes already held are
  /// checked against the new length.
  /// </summary>
  public void SetPendingLength(int pendingLength) {
    this.pendingLength = pendingLength;
    if (!flushing) FlushBuffer(null);
  }

  private SshTransportBase transport = null;
  private string channelType = null;
  private string channelArgs = "";
  private int localId = 0, localWindow = 0, localMaxPacket = 0;
  private int remoteId = 0;
  /// <summary>
  /// The Consume and Replenish methods change the windows with no bounds check, so either window
  /// can reach zero or go below it.
  /// </summary>
  private long remoteWindow = 0;
  private int remoteMaxPacket = 0;
  private bool eofSent = false, closeSent = false;
  private byte[] channelData = SshConstants.k;
  private bool receiveEnabled = true;
  private int pendingLength = 0;
  private ByteBuffer2 pendingBuffer = new ByteBuffer2();
  private bool flushing = false;
  private int channelFlags = 0;
  private long byteCounter = 0;
  private int pendingRequests = 0, exitStatus = 0;
  internal SshSessionChannel(SshTransportBase ch, string type, string data) {
    this.transport = ch;
    this.channelType = type;
    this.channelArgs = data;
  }
  public void SetLocal(int id, int windowSize, int maxPacketSize) {
    this.localId = id;
    this.localMaxPacket = maxPacketSize;
    this.localWindow = windowSize;
  }
  public void SetRemote(int remoteChannelNumber, long remoteWindowSize, int remoteMaximumPacketSize) {
    this.remoteId = remoteChannelNumber;
    this.remoteMaxPacket = remoteMaximumPacketSize;
    this.remoteWindow = remoteWindowSize;
  }
  public byte[] GetChannelData() { return channelData; }
  public void SetChannelData(byte[] d, int start, int length) { this.channelData = ByteUtil.CopyRange(d, start, length); }
  public string GetChannelType() { return this.channelType; }
  public string GetChannelArgs() { return this.channelArgs; }
  public int GetLocalId() { return this.localId; }
  public int GetLocalWindow() { return this.localWindow; }
  public int GetLocalMaxPacket() { return this.localMaxPacket; }
  public int GetExitStatus() { return this.exitStatus; }
  public int GetRemoteId() { return this.remoteId; }
  public long GetRemoteWindow() { return this.remoteWindow; }
  public int GetRemoteMaxPacket() { return this.remoteMaxPacket; }
  public void ConsumeLocalWindow(int bytesToSubtract) { this.localWindow -= bytesToSubtract; }
  public void ConsumeRemoteWindow(int bytesToSubtract) { this.remoteWindow -= bytesToSubtract; }
  public void ReplenishLocalWindow(int bytesToAdd) { this.localWindow += bytesToAdd; }
  public void ReplenishRemoteWindow(int bytesToAdd) { this.remoteWindow += bytesToAdd; }
  public void Unregister() { this.transport.SendWindowAdjust(this); }
  /// <summary>
  /// The change is made only when a transport is present and reports its keys established;
  /// otherwise the call is dropped. Re-enabling with a local window at zero or below calls
  /// Unregister, which sends a window adjust through the transport.
  /// </summary>
  public void SetReceiveEnabled(bool enabled) {
    if (this.receiveEnabled != enabled) {
      if (this.transport == null) return;
      if (this.transport.IsKeysEstablished()) {
        this.receiveEnabled = enabled;
        if (this.receiveEnabled && this.GetLocalWindow() <= 0) this.Unregister();
      }
    }
  }
  public bool IsReceiveEnabled() {
    return this.receiveEnabled;
  }
  public void SendData(byte[] buffer) {
    SendData(buffer, 0, buffer.Length);
  }
  public void SendData(byte[] buffer, int index, int count) {
    if (this.transport == null) return;
    // Picks the send path from the transport's GetTimeout() value: windowed sending when it is 0 or less,
    // chunked sending otherwise.
    if (this.transport.GetTimeout() <= 0) {
      this.transport.SendChannelWindowed(this, buffer, index, count);
    } else {
      this.transport.SendChannelDataChunked(this, buffer, index, count);
    }
  }
  public bool IsIdle() {
    return pendingRequests == 0;
  }
  public void SetExitStatus(int status) {
    this.exitStatus = status;
  }
  public int GetPendingRequests() {
    return pendingRequests;
  }
  public void SetPendingRequests(int requests) {
    this.pendingRequests = requests;
  }
  public bool IsCloseSent() {
    return this.closeSent;
  }
  /// <summary>
  /// The transport is detached and closeSent is set before sending, so a second call does nothing.
  /// The packet is built either way but sent only if the connection is up.
  /// </summary>
  public void SendClose() {
    if (!this.closeSent && this.transport != null) {
      SshTransportBase c = this.transport;
      this.transport = null;
      this.closeSent = true;
      SshPacket buffer = SshTransportBase.CreatePacket(97);
      buffer.WriteUInt32(this.remoteId);
      if (c.IsConnected())
        c.SendPacket(buffer);
    }
  }
  /// <summary>
  /// eofSent becomes true even when nothing could be sent, so EOF is tried at most once.
  /// </summary>
  public void SendEof() {
    if (!this.eofSent && this.transport != null) {
      SshPacket buffer = SshTransportBase.CreatePacket(96);
      buffer.WriteUInt32(this.remoteId);
      if (this.transport.IsConnected()) {
        this.transport.SendPacket(buffer);
      }
    }
    this.eofSent = true;
  }

  public void ForwardMessage(SshPacket buffer) {
    this.transport.SendPacket(buffer);
  }

  public override Object Clone() {
    throw new SshException(702, "Clone is not supported by SSHChannel.");
  }
  /// <summary>
  /// Returns the smallest of the request, the remote maximum packet less 48, and the remote window.
  /// maxSize less 48 replaces the packet cap only when that cap is negative. Example: a remote
  /// maximum of 32768, a window of 10000 and a request of 50000 give min(50000, 32720, 10000) =
  /// 10000. The int cast is reached only when the window is below an int value already chosen.
  /// </summary>
  public int ComputeSendSize(int requestedBytes, int maxSize) {
    int adjustedRequest = 0;
    int maxReceivableSize = this.GetRemoteMaxPacket() - 48;
    if (maxReceivableSize < 0) {
      maxReceivableSize = maxSize - 48;
    }
    adjustedRequest = (requestedBytes < maxReceivableSize ? requestedBytes : maxReceivableSize);
    adjustedRequest = (adjustedRequest < this.GetRemoteWindow() ? adjustedRequest : (int)this.GetRemoteWindow());
    int temp = (int) adjustedRequest;
    return temp;
  }
}
}
