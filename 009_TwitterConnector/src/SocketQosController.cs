/*
 * Passes QoS settings for a socket to a native update only when a traffic type or flags are set,
 * and closes the resulting handle at most once per stored value.
 */
using System;
using System.Net.Sockets;

namespace Twitter.Connector
{
    internal sealed class SocketQosController
    {
        public static void ApplyQos(
            Socket socket,
            Socket peerSocket,
            ref IntPtr qosHandle,
            short trafficType,
            ref int flowId,
            int flags)
        {
            // With trafficType 0 and flags 0, qosHandle and flowId stay unchanged.
            if (trafficType != 0 || flags != 0)
                nsoftware.Sys.Internal.Public.NSSystem.UpdateQOS(socket, peerSocket, null, ref qosHandle, trafficType, ref flowId, flags);
        }

        public static void CloseQosHandle(ref IntPtr qosHandle)
        {
            if (qosHandle != IntPtr.Zero)
            {
                nsoftware.Sys.Internal.Public.NSSystem.QOSCloseHandle(qosHandle);
                // Resetting the handle makes a later call skip the close.
                qosHandle = IntPtr.Zero;
            }
        }
    }
}
