/*
 * Applies socket QoS through NSSystem, skipping the call when traffic type and priority are both
 * zero, and closes the QoS handle that both methods share by reference, resetting it to zero.
 */
using System;
using System.Net.Sockets;

namespace GoogleCalendarProvider
{
	sealed class QosManager
	{
		public static void ApplyQos(Socket socket, Socket secondarySocket, ref nint qosHandle, short trafficType, ref int flowId, int priority)
		{
			bool noQosRequested = trafficType == 0 && priority == 0;
			if (!noQosRequested)
			{
				nsoftware.Sys.Internal.Public.NSSystem.UpdateQOS(socket, secondarySocket, null, ref qosHandle, trafficType, ref flowId, priority);
			}
		}
		public static void ReleaseQosHandle(ref nint qosHandle)
		{
			bool isEmpty = !(qosHandle != System.IntPtr.Zero);
			if (!isEmpty)
			{
				nsoftware.Sys.Internal.Public.NSSystem.QOSCloseHandle(qosHandle);
				// Zeroing the handle makes a repeated release do nothing.
				qosHandle = System.IntPtr.Zero;
			}
		}
	}
}
