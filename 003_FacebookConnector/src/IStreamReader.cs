/*
 * Stream endpoint contract: end-of-stream check, reads and two write forms, state and tag objects,
 * and setters for buffer reader, name, path, key, tag, timeout, handler, compression, encryption,
 * form writer and auto-close, plus Close.
 */
using System.Data.SqlTypes;

namespace FacebookConnector
{
	internal interface IStreamReader
	{
        bool IsEof();
        int Read(byte[] bArr, int i, int i2);
        void Write(byte[] bArr, int i, int i2);
        void Write(byte[] bArr, int i, int i2, int i3);
        object GetState();
        object GetTag();
        void SetReader(IBufferReader reader);
        void SetName(string str);
        void SetPath(string str);
        void SetBuffered(bool z);
        void SetKey(SigningKey key);
        void SetTag(object obj);
        void SetTimeout(int i);
        void SetHandler(IStreamReaderHandler handler);
        void SetCompressed(bool z);
        void SetEncrypted(bool z);
        void SetFormWriter(IFormWriter writer);
        void Close();
        void SetAutoClose(bool z);
    }
}
