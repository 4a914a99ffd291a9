using System;
using System.IO;
using System.Threading;
using SshTransport;
using Xunit;

namespace MySQL.Tests
{
    /// <summary>
    /// Runs the SSH transport (SshChannel over SshEngine and the SSH session) against the SSH server
    /// on this machine, with a direct-tcpip channel to the local MariaDB server.
    /// </summary>
    public class SshTunnelTests
    {
        /// <summary>Keeps what arrives on the channel.</summary>
        private sealed class Sink : IDataSink
        {
            public readonly MemoryStream Received = new MemoryStream();

            public bool TrySendData(byte[] data, int offset, int count)
            {
                lock (Received)
                {
                    Received.Write(data, offset, count);
                    Monitor.PulseAll(Received);
                }
                return true;
            }
        }

        [Fact]
        public void WithHmacSha2512AndAnEd25519HostKeyTheChannelCarriesTheServersGreeting()
        {
            // Offering only these, the client gets hmac-sha2-512 (512-bit MAC keys and MACs) and checks
            // the server's Ed25519 signature of the key exchange.
            SshChannel channel = new SshChannel();
            channel.SetSshHost(MariaDbTests.Host);
            channel.SetSshPort(MariaDbTests.SshPort);
            channel.SetSshUser(MariaDbTests.SshUser);
            channel.SetSshPassword(MariaDbTests.SshPassword);
            channel.Config("SSHMacAlgorithms=hmac-sha2-512");
            channel.Config("SSHPublicKeyAlgorithms=ssh-ed25519");
            channel.SetTarget(MariaDbTests.Host);
            channel.SetPort(MariaDbTests.Port);
            Sink sink = new Sink();
            channel.SetDataSink(sink);
            try
            {
                channel.SetConnected(true);
                ((IConnection)channel).Initialize();
                lock (sink.Received)
                {
                    while (sink.Received.Length < 5 && Monitor.Wait(sink.Received, 10000)) { }
                }
                byte[] greeting = sink.Received.ToArray();
                Assert.True(greeting.Length >= 5);
                Assert.Equal(10, greeting[4]);
            }
            finally
            {
                channel.Flush();
                channel.SetConnected(false);
            }
        }

        [Fact]
        public void WithEcdhAesGcmAndZlibTheChannelCarriesDataBothWays()
        {
            // ECDH on P-384, AES-GCM packets and zlib@openssh.com (compressed from sign-in on): a
            // 100,000-byte handshake answer crosses the tunnel and the server's error packet comes back.
            SshChannel channel = new SshChannel();
            channel.SetSshHost(MariaDbTests.Host);
            channel.SetSshPort(MariaDbTests.SshPort);
            channel.SetSshUser(MariaDbTests.SshUser);
            channel.SetSshPassword(MariaDbTests.SshPassword);
            channel.Config("SSHKeyExchangeAlgorithms=ecdh-sha2-nistp384");
            channel.Config("SSHEncryptionAlgorithms=aes256-gcm@openssh.com");
            channel.Config("SSHCompressionAlgorithms=zlib@openssh.com");
            channel.SetTarget(MariaDbTests.Host);
            channel.SetPort(MariaDbTests.Port);
            Sink sink = new Sink();
            channel.SetDataSink(sink);
            try
            {
                channel.SetConnected(true);
                ((IConnection)channel).Initialize();
                int greeting;
                lock (sink.Received)
                {
                    while (sink.Received.Length < 4 && Monitor.Wait(sink.Received, 10000)) { }
                    byte[] head = sink.Received.ToArray();
                    greeting = 4 + (head[0] | head[1] << 8 | head[2] << 16);
                }
                int length = 100000;
                byte[] answer = new byte[4 + length];
                new Random(1).NextBytes(answer);
                for (int index = 4; index < length / 2; index++) answer[index] = (byte)('a' + index % 7);
                answer[0] = (byte)length; answer[1] = (byte)(length >> 8); answer[2] = (byte)(length >> 16); answer[3] = 1;
                channel.Send(answer);
                lock (sink.Received)
                {
                    while (sink.Received.Length < greeting + 5 && Monitor.Wait(sink.Received, 10000)) { }
                }
                byte[] received = sink.Received.ToArray();
                Assert.Equal(10, received[4]);
                Assert.True(received.Length >= greeting + 5);
                Assert.Equal(0xFF, received[greeting + 4]);
            }
            finally
            {
                channel.Flush();
                channel.SetConnected(false);
            }
        }

        [Fact]
        public void AReplyQueuedDuringKeyExchangeStaysQueuedForItsReaderAfterNewKeys()
        {
            // A channel open confirmation that arrived during a key exchange is replayed after
            // SSH_MSG_NEWKEYS; the transport does not handle it itself, so its reader must still find it.
            SshClientSession session = new SshClientSession(null, null);
            session.KeyExchangeState = 4;
            SshPacket reply = new SshPacket(new byte[] { 91, 0, 0, 0, 0, 0, 0, 0, 0 });
            System.Collections.IList queue = (System.Collections.IList)typeof(SshTransportBase).GetField("pendingPackets", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(session);
            queue.Add(reply);
            typeof(SshTransportBase).GetMethod("ProcessQueuedPackets", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(session, null);
            Assert.Same(reply, Assert.Single(queue));
        }

        [Fact]
        public void AReceivedAesGcmPacketLongerThanTheTransportTakesIsRefusedBeforeItsBufferIsMade()
        {
            // A 16 MB length field: the transport takes packets of at most 1 MB plus 64 KB.
            PacketCipher incoming = new PacketCipher(new byte[32], new byte[12], 128, false, false);
            byte[] header = { 0x01, 0x00, 0x00, 0x00 };
            SshException refused = Assert.Throws<SshException>(() => incoming.ProcessPacket(new byte[12], header, 0, header.Length, new byte[64], 0));
            Assert.Contains("invalid packet length", refused.Message);
            Assert.Equal(0, incoming.GetPacketLength());
        }
    }
}
