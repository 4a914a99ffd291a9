/*
 * Wraps QoS calls for a socket and its peer, skipping the update when priority and rate are both
 * zero, and closing a nonzero handle before resetting it to zero.
 */
using System;

using System.Net.Sockets;
using nsoftware.Sys.Internal.Public;

namespace ODataProvider {
  internal sealed class QosHelper {

    public static void UpdateQos(Socket socket, Socket peerSocket, ref IntPtr qosHandle, short priority, ref int flowId, int rate) {
        bool nothingToSet = priority == 0 && rate == 0;
        if (!nothingToSet)
        {
            NSSystem.UpdateQOS(socket, peerSocket, null, ref qosHandle, priority, ref flowId, rate);
        }
    }

    public static void CloseQosHandle(ref IntPtr qosHandle) {
        bool isEmpty = !(qosHandle != IntPtr.Zero);
        if (!isEmpty)
        {
            NSSystem.QOSCloseHandle(qosHandle);
            // Resetting to zero makes a repeated close call do nothing.
            qosHandle = IntPtr.Zero;
        }
    }

  }

}
