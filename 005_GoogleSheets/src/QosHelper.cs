/*
 * Applies socket QoS settings through an external system library and later closes the QoS handle,
 * with both methods sharing the caller's handle by reference.
 */
using System;
using System.Net.Sockets;

namespace GoogleSheets
{
	sealed class QosHelper
	{
#pragma warning disable 0649
		public static void ApplyQosSettings (Socket socket, Socket remoteSocket, ref IntPtr qosHandle, short trafficType, ref int flowId, int bandwidth)
		{
			// With trafficType and bandwidth both zero, no QoS call is made and the handle is left
			// unchanged.
			if (trafficType != 0 || bandwidth != 0) {
				nsoftware.Sys.Internal.Public.NSSystem.UpdateQOS (socket, remoteSocket, null, ref qosHandle, trafficType, ref flowId, bandwidth);
			}
		}

		public static void ReleaseQosHandle (ref IntPtr qosHandle)
		{
			if (qosHandle != IntPtr.Zero) {
				nsoftware.Sys.Internal.Public.NSSystem.QOSCloseHandle (qosHandle);
				// Zeroing the handle makes any later release call a no-op.
				qosHandle = IntPtr.Zero;
			}
		}
#pragma warning restore
	}
}
