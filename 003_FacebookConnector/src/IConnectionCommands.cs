/*
 * Command surface for one connection: Connect or Reconnect with a SigningKey, session and options,
 * then send data, execute commands, open row sets or tables, bind values, and query keys, options,
 * state and an IntPtr handle; SetHandler attaches an IConnectionCommandsHandler.
 */
using System;

namespace FacebookConnector
{
    internal interface IConnectionCommands
    {
        /// <summary>
        /// Connect and Reconnect take the same nine parameters in the same order, so a call can
        /// switch between them without reordering arguments.
        /// </summary>
        void Connect(string str, int i, int i2, SigningKey key, ICommandSession session, IConnectOptions options, string str2, int i3, string str3);
        void SetHandler(IConnectionCommandsHandler handler);
        void Send(string str);
        /// <summary>
        /// A session can be created from a string paired with either a byte array or another
        /// string.
        /// </summary>
        ICommandSession CreateSession(string str, byte[] bArr);
        ICommandSession CreateSession(string str, string str2);
        void SetOption(string str, string str2);
        SigningKey[] GetKeys(string str);
        IntPtr GetHandle();
        int GetState();
        /// <summary>
        /// Execute accepts either a string or a byte array as its second argument and returns a
        /// string; Open takes two strings, while OpenTable takes a byte array.
        /// </summary>
        string Execute(string str, string str2);
        bool HasKey(string str);
        string GetOption(string str);
        IRowSetHandle Open(string str, string str2);
        string Execute(string str, byte[] bArr);
        IRowTableHandle OpenTable(string str, byte[] bArr);
        void Bind(string str, string str2, string str3, int i);
        void Bind(byte[] bArr, string str, string str2, int i);
        void Reconnect(string str, int i, int i2, SigningKey key, ICommandSession session, IConnectOptions options, string str2, int i3, string str3);
        void SendData(int i, byte[] bArr, string str);
        void Disconnect();
        /// <summary>
        /// GetHandle and SetHandle read and replace the same IntPtr-typed handle slot.
        /// </summary>
        void SetHandle(IntPtr handle);
        string Encode(byte[] bArr, long j, int i, string str);
    }
}
