/*
 * Encrypts or decrypts whole SSH packets, with encryptionMode choosing the direction for each
 * instance. Callers pass ProcessPacket the bytes gathered so far. It reads the four-byte length
 * once, returns 0 until the whole packet and its tag are present, then has TransformPacket run the
 * cipher over everything after the length. With useAEAD the length bytes also go through a
 * MessageAuthenticator keyed from the second half of the key. Otherwise the encrypted part must
 * fill whole BlockAlignment blocks. The aad array is used as the cipher nonce.
 */
using System;
using System.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace SshTransport {
internal sealed class PacketCipher : ICryptoTransform, IDisposable {
  private const int BlockAlignment = 16;
  private const int MaxPacketSize = 1048576 + 65536;
  /// <summary>
  /// With useAEAD the key is split, with bytes 32 to 63 becoming encryptMacKey and bytes 0 to 31
  /// the cipher key. The algorithm argument sets the tag size in bits, which every size calculation
  /// below divides by 8. A CryptographicException during setup is caught, so the object is still
  /// built with isEncryption set.
  /// </summary>
  public PacketCipher(byte[] key, byte[] iv, int algorithm, bool encryptionMode, bool useAEAD) {
    try {
      if (useAEAD) {
        cryptoProvider = SymmetricCipher.Create(SymmetricCipher.dfe);
        ((ICipherConfig)cryptoProvider).q(true);
        encryptMacKey = ByteUtil.CopyRange(key, 32, 32);
        key = ByteUtil.CopyRange(key, 0, 32);
        poly1305 = new MessageAuthenticator();
      } else {
        cryptoProvider = SymmetricCipher.Create();
      }
      cryptoProvider.SetKey(key);
      cryptoProvider.SetNonce(iv);
      cryptoProvider.SetTagBits(algorithm);
    } catch (CryptographicException) { }
    isEncryption = encryptionMode;
  }
  private SymmetricCipher cryptoProvider = null;
  private bool isEncryption = false;
  private byte[] transformedData = null;
  private MessageAuthenticator poly1305 = null;
  private byte[] encryptMacKey = null;
  private bool disposed = false;
  /// <summary>
  /// Runs the authenticator over encryptMacKey, aad and the four bytes at encryptIndex. When
  /// aadDest is given, those bytes are copied there and 0 is returned; otherwise they are read as a
  /// big-endian length.
  /// </summary>
  public int ReadPacketLength(byte[] src, int encryptIndex, byte[] aad, byte[] aadDest, int aadDestIndex) {
    poly1305.j();
    poly1305.E(encryptMacKey, aad, 0L);
    byte[] packetLengthBytes = ByteUtil.CopyRange(src, encryptIndex, 4);
    poly1305.b(packetLengthBytes);
    int result = 0;
    if (aadDest != null) {
      BufferCopy.Copy(packetLengthBytes, 0, aadDest, aadDestIndex, 4);
    } else {
      result = ByteUtil.ReadBigEndian(packetLengthBytes, 0, 4);
    }
    return result;
  }
  /// <summary>
  /// transformedData carries state between calls: null means no packet is under way. Example: with
  /// a 16-byte tag and a length of 32, the first call sizes a 52-byte buffer. A call with 40 bytes
  /// returns 0, and a later call with 52 or more transforms the packet and returns 52. index must
  /// point at the packet's start on every call.
  /// </summary>
  public int ProcessPacket(byte[] aad, byte[] src, int index, int length, byte[] dest, int destIndex) {
    if (transformedData == null) {
      if (length < 4) {
        return 0;
      }
      int packetLength;
      if (poly1305 != null && !isEncryption) {
        packetLength = ReadPacketLength(src, index, aad, null, 0);
      } else {
        packetLength = ByteUtil.ReadBigEndian(src, index, 4);
      }
      // A received length is checked before the buffer is made: the transport takes no packet
      // longer than its default receive window (1 MB) plus 64 KB of framing.
      if (!isEncryption && (packetLength < 0 || packetLength > MaxPacketSize - 4 - (cryptoProvider.GetTagBits()/8))) {
        throw new SshException(1015, "SSH packet verification failed: invalid packet length " + packetLength + ".");
      }
      transformedData = new byte[4 + packetLength + (cryptoProvider.GetTagBits()/8)];
    }
    if (length >= transformedData.Length) {
      try {
        if (poly1305 == null) {
          // Leaving out the 4 length bytes and the tag, the rest must be a multiple of 16. This
          // exception, like any other thrown in the try, reaches the caller rewrapped with code
          // 1015.
          if ((GetPacketLength() - 4 - (cryptoProvider.GetTagBits()/8)) % BlockAlignment != 0) {
            throw new SshException(1014, "Invalid packet.");
          }
        }
        if (poly1305 != null && isEncryption) {
          // For outgoing AEAD packets, the length bytes are fed to the authenticator and copied
          // back onto their own place in src; the returned 0 is not used.
          ReadPacketLength(src, index, aad, src, index);
        }
        BufferCopy.Copy(src, index, transformedData, 0, transformedData.Length);
        TransformPacket(aad, transformedData, dest, destIndex);
      } catch (Exception e) {
        string msg = "Packet " + (isEncryption ? "encryption" : "decryption") + " failed: " + SshException.GetMessage(e);
        throw new SshException(1015, msg);
      }
      int result = transformedData.Length;
      transformedData = null;
      return result;
    }
    return 0;
  }
  /// <summary>
  /// The first four bytes are copied to dest unchanged and also serve as the associated data. Only
  /// the bytes from 4 up to the tag are transformed. Decryption takes the trailing bytes as the
  /// expected tag, while encryption writes the new tag right after the output.
  /// </summary>
  private void TransformPacket(byte[] aad, byte[] src, byte[] dest, int destIndex) {
    int length = src.Length;
    byte[] seqNum = new byte[4];
    BufferCopy.Copy(src, 0, seqNum, 0, seqNum.Length);
    BufferCopy.Copy(src, 0, dest, destIndex, 4);
    destIndex += 4;
    int tagSize = (cryptoProvider.GetTagBits()/8);
    CipherTransform s = null;
    if (isEncryption) {
      cryptoProvider.SetAad(seqNum);
      cryptoProvider.SetNonce(aad);
      s = (CipherTransform) cryptoProvider.CreateEncryptor();
    } else {
      cryptoProvider.SetAad(seqNum);
      cryptoProvider.SetNonce(aad);
      byte[] tag = new byte[tagSize];
      BufferCopy.Copy(src, (length - tagSize), tag, 0, tagSize);
      cryptoProvider.SetExpectedTag(tag);
      s = (CipherTransform) cryptoProvider.CreateDecryptor();
    }
    byte[] buffer = s.TransformFinalBlock(src, 4, length - 4 - tagSize);
    BufferCopy.Copy(buffer, 0, dest, destIndex, buffer.Length);
    if (isEncryption) {
      byte[] tagOut = s.GetTag();
      BufferCopy.Copy(tagOut, 0, dest, destIndex + buffer.Length, tagOut.Length);
    }
    SshTransportBase.IncrementCounter(aad);
  }
  #region ICryptoTransform Interface Members
  public int GetPacketLength() {
    return transformedData == null ? 0 : transformedData.Length;
  }

  public bool IsReusable() {
    return true;
  }

  public bool SupportsMultipleBlocks() {
    return true;
  }

  public int GetInputBlockSize() {
    return BlockAlignment;
  }

  public int GetOutputBlockSize() {
    return BlockAlignment;
  }

  public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset) {
    return 0;
  }

  public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount) {
    return null;
  }
  #endregion

  #region ICryptoTransform Properties
  public bool CanReuseTransform {
    get { return IsReusable(); }
  }

  public bool CanTransformMultipleBlocks {
    get { return SupportsMultipleBlocks(); }
  }

  public int InputBlockSize {
    get { return GetInputBlockSize(); }
  }

  public int OutputBlockSize {
    get { return GetOutputBlockSize(); }
  }
  #endregion

  #region IDisposable Members
  protected void ReleaseResources(bool disposing) {
    // Ensure that Finalize is called only once
    if (disposed) {
      // Finalize already called
      return;
    }
    // otherwise set the new state
    disposed = true;
  }
  #region IDisposable Members
  ~PacketCipher() {
    this.ReleaseResources(false);
  }
  #endregion
  public void Dispose() {
    this.ReleaseResources(true);
  }
  #endregion
}
}
