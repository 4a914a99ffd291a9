/*
 * Implements a TCP client connection: host names are resolved on thread-pool workers while the
 * calling setter waits, the socket is bound and connected on a worker, stored socket options are
 * applied once it is connected, and data is received asynchronously and sent in a loop. Shared
 * state is guarded by a lock on bza, and every worker callback first compares a token or the
 * socket it was given with the current one, returning if it is stale. Host and port setters throw
 * while a socket exists, so they must run before OpenSocket. Control then runs OpenSocket →
 * DNSConnect → DelegateConnect → IfNotBlocking. When a send would block, SendData hands the socket
 * to TestWaitSend, which polls it and sets cnl once it can be written.
 */
using System;
using System.Text;
using System.Threading;
using System.Net;
using System.Net.Sockets;

/// <summary>
/// Internal class;
/// Contains the internal implementation of the TCP client connection;
///  handling host lookup, connection logic, socket options, sending and receiving.
/// </summary>
namespace SshTransport
{
  internal partial class TcpConnection:ConnectionBase, ITcpConnection
  {
    #region DNSLOOKUP

    /// <summary>
    /// Resolves the remote host name into an IP address and assigns it to the remote address;
    /// Records the error if failed.
    /// </summary>
    /// <param name="har">Lookup token; ignored unless it is the current one.</param>
    private void LookupHost(object har)
    {
      lock(bza)
      {
        // SetRemoteHost clears lookupHostToken in its finally block, so a lookup whose caller has
        // already stopped waiting sees a different token and does nothing.
        if(har != lookupHostToken)
          return;
        try
        {

          IPHostEntry hostEntry = Dns.GetHostEntry(this.remoteHost);
          // The first address is the fallback when no address has the wanted family; an empty list
          // throws here and ends up in the catch below.
          remoteAddress = hostEntry.AddressList[0];
          for (int i = 0; i < hostEntry.AddressList.Length; i++)
        {
            if (hostEntry.AddressList[i].AddressFamily == (this.useIPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
            {
                remoteAddress = hostEntry.AddressList[i];
                break;
            }
        }
          // With ipVersion 2 the resolved address picks the family: useIPv6 follows it, and a
          // local address of the other family is dropped so that OpenSocket falls back to the Any
          // address of the matching family.
          if(ipVersion == 2)
          {
            useIPv6 = remoteAddress.AddressFamily == AddressFamily.InterNetworkV6;
            if(localAddress != null)
            if(localAddress.AddressFamily != remoteAddress.AddressFamily)
              localAddress = null;
          }
        }
        catch(Exception ex)
        {
          // The failure is stored in cni.e instead of being thrown, because an exception escaping
          // a thread-pool callback would not reach the waiting caller.
          cni.e = new CryptoWrapException(ex);
        }
        CollectionHelper.U(bza);
      }
    }

    /// <summary>
    /// Token for the pending local-host lookup; LookupLocalHost acts only when it is handed this
    /// exact object.
    /// </summary>
    private object lookupLocalHostToken = null;
    private void LookupLocalHost(object har)
    {
      lock(bza)
      {
        if(har != lookupLocalHostToken)
          return;
        try
        {
          IPHostEntry hostEntry = Dns.GetHostEntry(localHost);
          localAddress = hostEntry.AddressList[0];
          for (int i = 0; i < hostEntry.AddressList.Length; i++)
        {
            if (hostEntry.AddressList[i].AddressFamily == (useIPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
            {
                    localAddress = hostEntry.AddressList[i];
                    break;
                }
        }
            
        }
        catch(Exception ex)
        {
          cni.e = new CryptoWrapException(ex);
        }
        // Clearing the token here means the same token can pass the check in LookupLocalHost at
        // most once.
        lookupLocalHostToken = null;
        CollectionHelper.U(bza);
      }
    }

    #endregion


    #region Public members
    private string remoteHost = "";
    private int remotePort = 0;
    private string localHost = "";
    private int localPort = 0;
    private bool useIPv6 = false;
    /// <summary>
    /// 0 or 1 fixes the address family through useIPv6; 2 lets the resolved remote address choose
    /// it (see LookupHost and SetRemoteHost).
    /// </summary>
    private int ipVersion = 0;
    /// <summary>
    /// When RuntimeVersion.b() is below 6 both defaults are 65536 bytes; otherwise receive is 1 MiB
    /// and send is 256 KiB.
    /// </summary>
    private int receiveBufferSize = RuntimeVersion.b() < 6 ? 65536 : 1024 * 1024;
    private int sendBufferSize = RuntimeVersion.b() < 6 ? 65536 : 256 * 1024;
    private bool linger = true;
    /// <summary>
    /// Seconds for LingerOption; 0 with linger enabled turns the option off (see SetLinger).
    /// </summary>
    private int lingerTime = 0;
    private bool debug = false;
    private bool keepAlive = false;
    /// <summary>
    /// Milliseconds; 0 makes ApplyKeepAlive use 2 hours for the time and 1000 ms for the interval.
    /// </summary>
    private int keepAliveTime = 0;
    private int keepAliveInterval = 0;
    /// <summary>
    /// True while DNSConnect binds and connects; CloseSocket skips the shutdown steps in that
    /// window unless the socket is already connected.
    /// </summary>
    private bool connecting = false;

    private IPAddress remoteAddress = null;

    private object lookupHostToken = null;

    private IPAddress localAddress = null;

    private AsyncCallback receiveCallback = null;
    private WaitCallback lookupHostCallback = null;
    private WaitCallback lookupLocalHostCallback = null;
    private WaitCallback waitSendCallback = null;
    private WaitCallback connectCallback = null;

    /// <summary>
    /// The delegates are created once and reused for every queued work item and BeginReceive call.
    /// </summary>
    internal TcpConnection(ConnectionSettings settings, Socket socket, object state) : base(settings, socket, state)
    {
      receiveCallback = new AsyncCallback(Receive);
      lookupLocalHostCallback = new WaitCallback(LookupLocalHost);
      lookupHostCallback = new WaitCallback(LookupHost);
      waitSendCallback = new WaitCallback(TestWaitSend);
      connectCallback = new WaitCallback(DNSConnect);
    }

    /// <summary>
    /// A socket with a remote endpoint gives the actual peer address; otherwise the configured host
    /// string is returned, which may be a name.
    /// </summary>
    public string GetRemoteHost()
    {
      string s;
      lock(bza)
      {
        if((cnj != null) && (cnj.RemoteEndPoint != null))
        {
          try
          {
            s=((IPEndPoint)cnj.RemoteEndPoint).Address.ToString();
          }
          catch(Exception ex)
          {
            throw new CryptoWrapException(ex);
          }
        }
        else
          s=this.remoteHost;
      }
      return s;
    }

    /// <summary>
    /// An IP literal is parsed directly; a host name is resolved by LookupHost on a pool thread
    /// while this call waits under the lock.
    /// </summary>
    public void SetRemoteHost(string har)
    {
      lock(bza)
      {
        if(cnj != null)
          throw new CryptoWrapException(101, "Cannot change the RemoteHost at this time. A connection is in progress.");
        // Null is stored as empty, and an empty host leaves remoteAddress null, so OpenSocket then
        // throws 102.
        this.remoteHost = har == null ? "" : har;
        remoteAddress = null;
        if(this.remoteHost.Length == 0)
          return;
        if(IPAddress.TryParse(this.remoteHost, out remoteAddress))
        {
          if(ipVersion==2)
          {
            useIPv6 = remoteAddress.AddressFamily == AddressFamily.InterNetworkV6;
            if((localAddress != null) && (localAddress.AddressFamily != remoteAddress.AddressFamily))
              localAddress = null;
          }
          return;
        }


        remoteAddress = null;
        // A new token for each lookup, so a late result from an earlier lookup fails the token
        // check in LookupHost.
        lookupHostToken = new object();
        try
        {
          cni.H();
          ThreadPool.QueueUserWorkItem(lookupHostCallback, lookupHostToken);
          // Waits until LookupHost has stored an address.
          while(remoteAddress == null)
            cni.LV();//wait
        }
        finally
        {
          // In the finally block, so the token is cleared even when the wait throws, and any
          // lookup that has not yet started returns at its token check.
          lookupHostToken = null;
        }

      }
    }

    public int GetRemotePort()
    {
      int port;

      lock(bza)
      {
        if((cnj != null) && (cnj.RemoteEndPoint != null))
        {
          try
          {
            port=((IPEndPoint)cnj.RemoteEndPoint).Port;
          }
          catch(Exception ex)
          {
            throw new CryptoWrapException(ex);
          }
        }
        else
          port=remotePort;
      }

      return port;
    }

    /// <summary>
    /// Falls back to the machine host name when the socket has no local endpoint and no local host
    /// was set.
    /// </summary>
    public string GetLocalHost()
    {
      string q;
      lock(bza)
      {
        if((cnj!= null) && (cnj.LocalEndPoint != null))
        {
          try
          {
            q=((IPEndPoint)cnj.LocalEndPoint).Address.ToString();
          }
          catch(Exception ex)
          {
            throw new CryptoWrapException(ex);
          }
        }
        else if(localHost.Length > 0)
        {
          q = localHost;
        }
        else
          q=Dns.GetHostName();
      }
      return q;
    }

    /// <summary>
    /// Same pattern as SetRemoteHost, except that the wait below also ends when LookupLocalHost
    /// records an error in cni.e.
    /// </summary>
    public void SetLocalHost(string har)
    {
      string v;
      lock(bza)
      {
        if(cnj != null)
        {
          v = "Cannot change the LocalHost at this time. A connection is in progress.";
          throw new CryptoWrapException(1119, v);
        }
        localHost = har == null ? "" : har;
        localAddress = null;
        if(localHost.Length == 0)
            return;
        if(IPAddress.TryParse(localHost, out localAddress))
            return;

        lookupLocalHostToken = new object();
        try
        {
          cni.H();
          ThreadPool.QueueUserWorkItem(lookupLocalHostCallback, lookupLocalHostToken);
          // Loops until LookupLocalHost has stored an address or an error has been recorded in
          // cni.e.
          while((localAddress == null) && (cni.e == null))
            cni.LV();//wait
        }
        finally
        {
          lookupLocalHostToken = null;
        }
      }
    }

    public int GetLocalPort()
    {
      int t;
      lock(bza)
      {
        if((cnj != null) && (cnj.LocalEndPoint != null))
        {
          try
          {
            t=((IPEndPoint)cnj.LocalEndPoint).Port;
          }
          catch(Exception ex)
          {
            throw new CryptoWrapException(ex);
          }
        }
        else
          t=localPort;
      }
      return t;
    }

    public void SetRemotePort(int port)
    {
      string b;
      lock(bza)
      {
        if(cnj != null)
        {
          b = "Cannot change the RemotePort at this time. A connection is in progress.";
          throw new CryptoWrapException(100, b);
        }
        remotePort = port;
      }
    }

    public void SetLocalPort(int port)
    {
      string x2;
      lock(bza)
      {
        if(cnj != null)
        {
          x2 = "Cannot change the LocalPort at this time. A connection is in progress.";
          throw new CryptoWrapException(106, x2);
        }
        localPort = port;
      }
    }

    /// <summary>
    /// Maps true to ipVersion 1 and false to 0, so it switches off automatic family choice
    /// (ipVersion 2).
    /// </summary>
    public void SetUseIPv6(bool value)
    {
      useIPv6 = value;
      ipVersion=(value ? 1: 0);
    }

    public bool GetUseIPv6()
    {
      bool n2 = useIPv6;
      return n2;
    }

    /// <summary>
    /// 0 means IPv4, 1 means IPv6, 2 means automatic; with 2, useIPv6 starts true so LookupHost
    /// prefers an IPv6 address, then sets useIPv6 from whatever it picked.
    /// </summary>
    public void SetIPVersion(int version)
    {
      if((version != 0) && (version!= 1) && (version != 2))
        throw new Exception("Invalid IPVersion value.");
      ipVersion = version;
      this.useIPv6 = (version==1) || (version==2);
    }

    public int GetIPVersion()
    {
      int d1 = ipVersion;
      return d1;
    }

    public int GetReceiveBufferLength()
    {
      int d1;
      lock(bza)
      {
        d1 = R.Length;
      }
      return d1;
    }

    /// <summary>
    /// Refused while connected. Otherwise the size is set on an unconnected socket, and both the R
    /// and coj arrays are replaced with new arrays of that size, discarding their contents.
    /// </summary>
    public void ResizeReceiveBuffers(int size)
    {
      lock(bza)
      {
        if((cnj != null) && cnj.Connected)
          throw new CryptoWrapException(0, "Cannot change the RecvBufferSize at this time. A connection is in progress.");
        if(cnj != null)
        {
          cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size);
        }
        receiveBufferSize = size;
        R = new byte[size];
        coj = new byte[size];
      }
    }

    /// <summary>
    /// Applied to the live socket only when it is connected and the size is over 2048; otherwise
    /// IfNotBlocking applies the stored value at connect time. Option errors are ignored and the
    /// value is stored anyway.
    /// </summary>
    public void SetReceiveBufferSize(int size)
    {
      lock(bza)
      {
        if((cnj != null) && cnj.Connected)
        {
          try
          {
            if(size > 2048)
              cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size);
          }
          catch
          {
          }
        }
        receiveBufferSize = size;
      }
    }

    public int GetReceiveBufferSize()
    {
      int q;
      lock(bza)
      {
        q = receiveBufferSize;
      }
      return q;
    }

    /// <summary>
    /// Same rules as SetReceiveBufferSize: sizes of 2048 or less are only stored, and option errors
    /// are ignored.
    /// </summary>
    public void SetSendBufferSize(int size)
    {
      //changes the size of the send buffer to the specified size
      lock(bza)
      {
        if((cnj != null) && cnj.Connected)
        {
          try
          {
            if(size > 2048)
              cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, size);
          }
          catch
          {
          }
        }
        sendBufferSize = size;
      }
    }

    public int GetSendBufferSize()
    {
      int q;
      lock(bza)
      {
        q = sendBufferSize;
      }
      return q;
    }

    /// <summary>
    /// Acts only when m() is true, and the value is not kept in a field, so it affects only the
    /// current socket.
    /// </summary>
    public void SetOutOfBandInline(bool value)
    {
      lock(bza)
      {
        if(m())
        {
          try
          {
            cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline, value ? 1 : 0);
          }
          catch(Exception e)
          {
            throw new CryptoWrapException(202, "Could not set OutOfBand: " + e.Message);
          }
        }
      }
    }

    public bool GetOutOfBandInline()
    {
      bool p;
      lock(bza)
      {
        if(m())
        {
          p = ((int)cnj.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline) != 0);
        }
        else
          p = false;
      }
      return p;
    }

    /// <summary>
    /// Mapping: true with lingerTime 0 gives LingerOption(false, 0), which is the normal close;
    /// true with lingerTime 5 gives LingerOption(true, 5), which waits up to 5 s for unsent data;
    /// false gives LingerOption(true, 0), which resets the connection on close.
    /// </summary>
    public void SetLinger(bool value)
    {
      lock(bza)
      {
        if((cnj != null) && cnj.Connected)
        {
          try
          {
            LingerOption a = null;
            if(value)
            {
              if(lingerTime == 0)
                a = new LingerOption(false, 0);
              else
                a = new LingerOption(true, lingerTime);
            }
            else
              a = new LingerOption(true, 0);
            cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, a);
          }
          catch
          {
          }
        }
        linger = value;
      }
    }

    public bool GetLingerEnabled()
    {
      bool w;
      lock(bza)
      {
        w = linger;
      }
      return w;
    }

    /// <summary>
    /// Calls SetLinger again so that a new time takes effect on a live socket.
    /// </summary>
    public void SetLingerTime(int time)
    {
      lingerTime = time;
      SetLinger(linger);
    }

    public int GetLingerTime()
    {
      int w;
      lock(bza)
      {
        w = lingerTime;
      }
      return w;
    }

    /// <summary>
    /// With enable set and a custom time or interval, three UInt32 values (on/off, time in ms,
    /// interval in ms) are packed into 12 bytes for IOControl KeepAliveValues; e.g. time 30000 and
    /// interval 0 give {1, 30000, 1000}. Otherwise only the plain KeepAlive option is set. Errors
    /// are ignored and keepAlive is stored regardless.
    /// </summary>
    public void ApplyKeepAlive(bool enable)
    {
      byte[] vals;
      lock(bza)
      {
        if((cnj != null) && cnj.Connected)
        {
          try
          {
            if(enable && (keepAliveTime > 0 || keepAliveInterval > 0))
            {
              //use WSAIoctl
              vals = new Byte[12];
              System.BitConverter.GetBytes((UInt32)(enable ? 1: 0)).CopyTo(vals, 0);
              System.BitConverter.GetBytes((UInt32)(keepAliveTime > 0 ? keepAliveTime : 2 * 60 * 60 * 1000)).CopyTo(vals, 4);
              System.BitConverter.GetBytes((UInt32)(keepAliveInterval > 0 ? keepAliveInterval : 1000)).CopyTo(vals, 8); //interval
              cnj.IOControl(IOControlCode.KeepAliveValues, vals, null);
            }
            else
              cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, enable? 1: 0);
          }
          catch
          {
          }
        }
        keepAlive = enable;
      }
    }

    public bool GetKeepAlive()
    {
      bool l;
      lock(bza)
      {
        l = keepAlive;
      }
      return l;
    }

    /// <summary>
    /// Keep-alive stays enabled if the time, the interval or the current flag calls for it; it is
    /// turned off only when both values are 0 and keepAlive is false. The nested lock on bza inside
    /// ApplyKeepAlive is allowed because Monitor locks are re-entrant.
    /// </summary>
    public void SetKeepAliveTime(int time)
    {
      lock(bza)
      {
        keepAliveTime=time;
        ApplyKeepAlive(time > 0 || keepAliveInterval > 0 || keepAlive);
      }
    }

    public int GetKeepAliveTime()
    {
      int l;
      lock(bza)
      {
        l = keepAliveTime;
      }
      return l;
    }

    public void SetKeepAliveInterval(int interval)
    {
      lock(bza)
      {
        keepAliveInterval=interval;
        ApplyKeepAlive(keepAliveTime > 0 || interval > 0 || keepAlive);
      }
    }

    public int GetKeepAliveInterval()
    {
      int l;
      lock(bza)
      {
        l = keepAliveInterval;
      }
      return l;
    }

    /// <summary>
    /// Applied to the socket only while connected, with errors ignored; IfNotBlocking applies the
    /// stored value at the next connect.
    /// </summary>
    public void SetDebug(bool value)
    {
      //sets socket option debug for pure-TCP connections
      lock(bza)
      {
        if((cnj != null) && cnj.Connected)
        {
          try
          {
            cnj.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, value);
          }
          catch
          {
          }
        }
        debug = value;
      }
    }

    public bool GetDebug()
    {
      bool l;
      lock(bza)
      {
        l = debug;
      }
      return l;
    }

    /// <summary>
    /// The value is kept in cnm, so IfNotBlocking applies it to a socket that connects later.
    /// </summary>
    public void SetBlocking(bool value)
    {
      lock(bza)
      {
        if(m())
          cnj.Blocking = value;
        cnm = value;
      }
    }

    /// <summary>
    /// Reports the live socket's setting when one exists, otherwise the stored cnm.
    /// </summary>
    public bool GetBlocking()
    {
      bool l;
      lock(bza)
      {
        if(cnj != null)
          l = cnj.Blocking;
        else
          l = cnm;
      }
      return l;
    }

    public bool IsReady()
    {
      bool l = D();
      return l;
    }

    #endregion

    #region Overrides (public)

    /// <summary>
    /// cnq is cleared before a receive starts, so later calls return at once until something sets
    /// it again; nothing is posted when this.b() gives 0 or less.
    /// </summary>
    public override void PostReceive()
    {
      int length;
      byte[] buffer;
      int offset, decoded;

      if(!cnq)
        return;
      length = this.b();
      if(length > 0)
      {
        cnq = false;
        buffer = R;
        offset = cnp;
        // When coi already holds data, it is read into R at offset cnp and handed on synchronously
        // without any socket call; otherwise the socket receives into coj from offset 0, using its
        // full length.
        if(coi != null)
        {
          if(coi.HasData())
          {
            decoded = coi.Read(buffer, offset, length);
            cni.E(1, buffer, offset, decoded);
            cnp = A(cnp, decoded);
            cnq = true;
            eB();
            return;
          }

          buffer = coj;
          offset = 0;
          length = coj.Length;
        }
        try
        {
          // The socket is passed as the async state, so Receive can discard completions that
          // belong to an earlier socket.
          cnj.BeginReceive(buffer, offset, length, SocketFlags.None, receiveCallback, cnj);
        }
        catch(Exception e)
        {
          // The error goes to NR, and exceptions thrown by the follow-up handling are swallowed,
          // so PostReceive itself does not throw here.
          NR(new CryptoWrapException(e));
          try
          {
            if(cnu && this.IsReady())
              cnv = true;
            else
              oa(false, false);
          }
          catch
          {
          }
        }
      }
    }

    /// <summary>
    /// Does nothing for null or empty data or when m() is false; failures are rethrown with code 0.
    /// </summary>
    public void SendUrgentData(byte[] vals)
    {
      if((vals != null) && (vals.Length > 0) && this.m())
      {
        try
        {
          cnj.Send(vals, 0, vals.Length, SocketFlags.OutOfBand);
        }
        catch(Exception e)
        {
          string vo="Error sending TCP urgent data: " + e.Message;
          throw new CryptoWrapException(0, vo);
        }
      }
    }

    /// <summary>
    /// With wait set, loops until all bytes are sent; without it, returns after the first
    /// successful Send, which may be partial. E.g. length 10000 with Send returning 4096 leaves
    /// offset 4096 and length 5904 for the next pass. cnn counts the bytes sent in this call.
    /// </summary>
    public override void SendData(byte[] data, int offset, int length, int mode, bool wait)
    {
      int sent;

      cnn = 0;
      try
      {
        cnr = true;
        // cnr and cns stay set for the whole call; CloseSocket checks them before shutting down
        // the send side.
        cns = CollectionHelper.U();
        // Snapshot of the socket, so a socket that is replaced or closed mid-send is detected
        // below and reported as 1117.
        Socket co = cnj;

        while(length > 0)
        {
          lock(bza)
          {//check if the socket has disconnected
            // When waiting, checks writability in 1 ms slices (the Poll timeout is in
            // microseconds), stopping early if an error was stored in cnt or the socket changed.
            while(cnt == null && wait && (cnj != null) && (co == cnj) && !cnj.Poll(1000, SelectMode.SelectWrite))
              cni.LV();
            // cnt carries an error recorded by the connect or receive paths, and that error
            // surfaces here.
            if(cnt != null)
              throw cnt;
            T();
            if((co != cnj) || (cnj == null))
              throw new CryptoWrapException(1117, "Action impossible while not connected.");
          }
          try
          {
            sent = cnj.Send(data, offset, length, SocketFlags.None);
            cni.S(sent);
            if(mode != 1)
            {
              byte[] sentData;
              // When fewer bytes than the whole array went out, the sent range from StringHelper.i
              // is passed to oZ; the original array is passed only when the whole array was sent
              // from offset 0. Mode 1 skips this step.
              if(sent < data.Length)
                sentData = StringHelper.i(data, offset, sent);
              else
                sentData = data;
              oZ(sent, sentData);
            }
            cnn += sent;
            offset += sent;
            length -= sent;
            lock(bza)
            {
              // The timestamp cod and the byte count coa are updated under the lock.
              cod = ArrayUtil.NowMillis();
              coa += sent;
            }
            if(!wait)
              break;//success
          }
          catch(Exception e)
          {
            // 10035 is the Winsock would-block code. Any other error closes the socket if it is
            // connected, passes the wrapped error to Nu, and rethrows it.
            if(!((e is SocketException) && (CryptoWrapException.c(e)==10035)))
            {
              CryptoWrapException submittedException = new CryptoWrapException(e);
              lock(bza)
              {
                cnr = false;
                if((cnj != null) && cnj.Connected)
                {
                  this.CloseSocket();
                  Nu(submittedException);
                }
              }
              throw submittedException;
            }
            lock(bza)
            {
              // For would-block, TestWaitSend polls the socket on a pool thread; a non-waiting
              // send calls NQ and throws 135 at once, and a waiting send loops until TestWaitSend
              // sets cnl.
              PollContext context = new PollContext(cnj, wait);
              ThreadPool.QueueUserWorkItem(waitSendCallback, context);
              if(!wait)
              { //throw network buffer full exception
                NQ();
                throw new CryptoWrapException(135, "Operation would block.");
              }
              //wait till Poll is finished;
              while(!cnl)
              {
                try
                {
                  cni.LV();
                }
                catch(Exception e3)
                {
                  // Clearing IsBlocking shows the poller that no caller is waiting any more, so
                  // once writable it calls Nd() and its per-pass cni.LC(1) branch applies.
                  context.IsBlocking = false;
                  throw e3;
                }
              }
              // Reset so that the next would-block case waits for a fresh poll result.
              cnl = false;
            }//lock(bza)
          }
        }
        // After a complete send the socket is marked writable for later calls.
        cnl = true;
      }
      finally
      {
        // Cleared in the finally block so CloseSocket never waits on a send that has ended, even a
        // failed one.
        cnr = false;
        cns = null;
      }
    }

    #endregion
    #region Virtual functions for Derivation

    /// <summary>
    /// This function initiates the TCP client connection resetting all values;
    /// it creates the socket when needed
    /// and gives control to a worker thread to bind and connect.
    /// </summary>
    protected override void OpenSocket()
    {
      // Clears the stored error and the counters before each connection attempt.
      cni.e = null;
      this.X = cno = cnp = 0;
      this.j = 0;
      // remoteAddress exists only after SetRemoteHost has parsed or resolved a host.
      if(remoteAddress == null)
        throw new CryptoWrapException(102, "The RemoteHost address is invalid.");
      if(localAddress == null)
        localAddress = useIPv6 ? IPAddress.IPv6Any : IPAddress.Any;

      // A socket supplied beforehand in cnk is taken over once, and the field is cleared so it is
      // not reused.
      if(cnk != null)
      {
        cnj = cnk;
        cnk = null;
      }
      else
      {
        cnj = new Socket(remoteAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
        if(this.eM())
          cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
      }
      // An already connected socket is completed on this thread; otherwise binding and connecting
      // run on a pool thread, with the socket as the staleness token.
      if(!cnj.Connected)
      {
        ThreadPool.QueueUserWorkItem(connectCallback, cnj);
      }
      else
      {
        DelegateConnect(cnj);
      }
    }

    private void DNSConnect(object al4)
    {
      int q;
      Exception addrException = null;
      lock(bza)
      {
        // Returns if OpenSocket or CloseSocket has since replaced the socket.
        if(al4 != cnj)
          return;
        connecting = true;
      }
      try
      {
        if(!cnj.Connected)
        {
          // Tries ports from a start of 512 + (milliseconds % 300), i.e. 512 to 811, up to 999;
          // e.g. a clock ending in 1234 gives 34 and a first try at 546. If none binds, the error
          // is 5001.
          if(localPort == 0 && this.ep())
          { //Lets choose ourselves a local port and local address
            bool bound = false;
            q = 512 + (int)(ArrayUtil.NowMillis() % 300);
            while((bound == false) && (q < 1000))
            {
              try
              {
                cnj.Bind(new IPEndPoint(localAddress, q));
                bound = true;
              }
              catch(SocketException)
              {
                cni.S(0);
              }
              q++;
            }
            if(!bound)//failed
              cnt = new CryptoWrapException(5001, "All addresses are in use at this moment.");
          }
          else
          {

            // A failed bind is ignored only when CryptoConstants.V() is true and no local port was
            // requested; Connect then runs on the unbound socket.
            try
            {
              cnj.Bind(new IPEndPoint(localAddress, localPort));
            }
            catch(Exception e1)
            {
              addrException = e1;
              if(!CryptoConstants.V() || (localPort != 0))
              {
                if(localPort == 0)
                  cnt = new CryptoWrapException(addrException, 5001, "Could not bind to LocalAddress.");
                else
                  cnt = new CryptoWrapException(addrException, 5001, "Could not bind to LocalAddress or LocalPort.");
              }
            }
          }
          // Connect runs only if binding left no error.
          if(cnt == null)
          {
            try
            {
              cnj.Connect(new IPEndPoint(remoteAddress, remotePort));
            }
            catch(Exception e1)
            {
              addrException = e1;
              cnt = new CryptoWrapException(addrException, 700, "Connection failed: " + addrException.Message);
            }
          }
        }
        // Called on success and on failure alike; DelegateConnect checks Connected to tell them
        // apart, and the catch below swallows anything that escapes.
        DelegateConnect(cnj);
      }
      catch
      {
      }

    }

    /// <summary>
    /// Applies the stored options to the newly connected socket. When setting an option fails, the
    /// socket's actual value is read back into the field so that the getters match the socket.
    /// Buffer sizes of 2048 or less are not applied.
    /// </summary>
    private void IfNotBlocking()
    {
        //apply the user configurable options to the socket
        cnj.Blocking = cnm;
        try
        {
          cnj.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, debug ? 1 : 0);
        }
        catch
        {
          try
          {
            debug = ((int)cnj.GetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug) == 1);
          }
          catch
          {
          }
        }
        try
        {
          this.ApplyKeepAlive(keepAlive);
        }
         catch
        {
          try
          {
            keepAlive = ((int)cnj.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive) == 1);
          }
          catch
          {
          }
        }

        try
        {
          if(receiveBufferSize > 2048)
            cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, receiveBufferSize);
        }
        catch
        {
          try
          {
            receiveBufferSize = (int)cnj.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer);
          }
          catch
          {
          }
        }
        try
        {
          if(sendBufferSize > 2048)
            cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, sendBufferSize);
        }
        catch
        {
          try
          {
            sendBufferSize = (int)cnj.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer);
          }
          catch
          {
          }
        }
        LingerOption a = null;
        try
        {
          if(linger)
          {
            if(lingerTime == 0)
              a = new LingerOption(false, 0);
            else
              a = new LingerOption(true, lingerTime);
          }
          else
            a = new LingerOption(true, 0);
          cnj.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, a);
        }
        catch
        {
        }
    }

    protected override void CloseSocket()
    {
      cnq = g = false;
      System.Exception al;
      if(cnj != null)
      {
        // While DNSConnect is still connecting, the shutdown steps are skipped and the socket is
        // only closed.
        if(!connecting || cnj.Connected)
        {
          try
          {
            cnj.Shutdown(SocketShutdown.Receive);
          }
          catch(Exception e)
          {
            al = e;
            NR(new CryptoWrapException(al));
          }
          // The receive side is shut first; while a send is active and j is neither 0 nor 2,
          // closing waits before shutting the send side, unless cns equals the current
          // CollectionHelper.U() value.
          while(cnr && (this.j!=0) && !(this.j == 2) && (cns != CollectionHelper.U()))
            cni.LV();
          try
          {
            cnj.Shutdown(SocketShutdown.Send);
          }
          catch(Exception e)
          {
            al = e;
            NR(new CryptoWrapException(al));
          }
        }
        try
        {
          cnj.Close();
        }
        catch(Exception e)
        {
          al = e;
          NR(new CryptoWrapException(al));
        }
        // Nulling cnj makes pending callbacks that compare their socket with cnj return without
        // acting.
        cnj = null;
      }
      this.X = cno = cnp = 0;
			this.j = 0;
    }

    #endregion

    #region auxillaries

    /// <summary>
    /// Holds the lock and polls in 1 ms slices until the socket is writable; returns early if the
    /// socket is closed or replaced.
    /// </summary>
    private void TestWaitSend(object GN)
    { //this function iterates in a seperate thread while calling the blocking
      //Poll method to determine when connection is ready for send;
      //Then this thread sets the ready flag to true and terminates; so the thread trying to
      //send will know that the connection is ready.
      PollContext pl = ((PollContext)GN);
      Object sck = pl.Target;
      lock(bza)
      {
        while(cnl==false)
        {
          try
          {
            if((cnj == null) || (sck != cnj))
              return;
            cnl = cnj.Poll(1000, SelectMode.SelectWrite);
            CollectionHelper.O(bza, 10);
            if(!pl.IsBlocking)
              cni.LC(1);
          }
          catch(Exception)
          {
          }
        }
        // A socket that changed during polling gets no ready signal.
        if(sck != cnj)
          return;
        cnl = true;
        if(!pl.IsBlocking)
          Nd();
        CollectionHelper.U(bza);
      }
    }

    /// <summary>
    /// Runs on the connect worker, or on the OpenSocket caller for a socket already connected.
    /// </summary>
    private void DelegateConnect(Object blah)
    {
      try
      {
        lock(bza)
        {
          connecting = false;
          // On success, stored options are applied, j becomes 1, and cnl and cnq are set so
          // sending and posting receives are allowed; eB() runs only if the socket that connected
          // is still the current one.
          if(cnj != null && cnj.Connected)
          {
            IfNotBlocking(); //first set user configurable properties
            this.j = 1;//we're connected
            cnl = cnq = true;//now i can send and receive
            G();
            if(blah != cnj)
              return;
            this.eB();
          }
          else
          {
            // On failure, the error stored in cnt is passed to this.U and then cleared, so it does
            // not also surface in a later SendData.
            this.c();
            //connnection failed
            this.U(cnt);
            cnt = null;
          }
          CollectionHelper.U(bza);
        }
      }
      catch
      {
      }

    }

    private void Receive(IAsyncResult la3)
    {
      int z;
      lock(bza)
      {
        try
        {
          // Pool threads do not take the caller's culture, so the culture names from cni.T() and
          // cni.c() are applied here; invalid names are ignored.
          if(!StringHelper.KP(cni.T()))
            Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(cni.T());
          if(!StringHelper.KP(cni.c()))
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo(cni.c());
        }
        catch
        {
        }

        // Completions that carry an earlier socket are ignored.
        if(la3.AsyncState != cnj)
          return;
        z = 0;
        try
        {
          z = cnj.EndReceive(la3);
        }
        catch(Exception e)
        {
          // When et() is true, the codes 995 (operation aborted), 10052 (network reset), 10053
          // (connection aborted) and 10054 (connection reset) are dropped unless a send is active;
          // z then stays 0 for base.H.
          if((this.et()) && (e is SocketException))
          {
            switch(CryptoWrapException.c(e))
            {
              case 995:
              case 10052:
              case 10053:
              case 10054: if(!cnr)
                e = null; break;
            }
          }
          if(e!=null)
            cnt = new CryptoWrapException(e);
        }
        base.H(z);
      }

    }

    #endregion
    /// <summary>
    /// Passes the socket being waited on and whether the sending call blocks
    /// to the thread that polls the socket until it is ready for send.
    /// </summary>
    private sealed class PollContext
    {
      public object Target = null;
      public bool IsBlocking = false;
      public PollContext(Object a, bool z)
      {
        Target = a;
        IsBlocking = z;
      }
    }
  }
}
