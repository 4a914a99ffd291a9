// The Windows QoS calls of the socket layer (qwave.dll, through nsoftware.Sys.Internal.Public.NSSystem,
// which QosController calls): declarations only; qwave.dll is Windows-only, so under Mono a call
// fails with DllNotFoundException. The other nsoftware.Sys.Internal namespaces that QosController
// imports hold none of its types.
using System;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace nsoftware.Sys.Internal.Config { }
namespace nsoftware.Sys.Internal.Events { }
namespace nsoftware.Sys.Internal.Exceptions { }
namespace nsoftware.Sys.Internal.Generic { }

namespace nsoftware.Sys.Internal.Public
{
	/// <summary>
	/// QoS of a socket: UpdateQOS moves the QoS flow from the old socket to the new one (a handle
	/// made on first use, the flow's traffic type and, when given, its DSCP value); QOSCloseHandle
	/// closes the handle.
	/// </summary>
	internal static class NSSystem
	{
		[StructLayout(LayoutKind.Sequential)]
		private struct QosVersion
		{
			public ushort MajorVersion;
			public ushort MinorVersion;
		}

		[DllImport("qwave.dll", SetLastError = true)]
		private static extern bool QOSCreateHandle(ref QosVersion version, out IntPtr handle);

		[DllImport("qwave.dll", EntryPoint = "QOSCloseHandle", SetLastError = true)]
		private static extern bool CloseHandle(IntPtr handle);

		[DllImport("qwave.dll", SetLastError = true)]
		private static extern bool QOSAddSocketToFlow(IntPtr handle, IntPtr socket, IntPtr destination, int trafficType, int flags, ref int flowId);

		[DllImport("qwave.dll", SetLastError = true)]
		private static extern bool QOSRemoveSocketFromFlow(IntPtr handle, IntPtr socket, int flowId, int flags);

		[DllImport("qwave.dll", SetLastError = true)]
		private static extern bool QOSSetFlow(IntPtr handle, int flowId, int operation, int size, ref int buffer, int flags, IntPtr overlapped);

		/// <summary>QOSSetOutgoingDSCPValue, QOS_NON_ADAPTIVE_FLOW.</summary>
		private const int SetOutgoingDscpValue = 2;
		private const int NonAdaptiveFlow = 2;

		public static bool QOSCloseHandle(IntPtr handle) { return CloseHandle(handle); }

		public static void UpdateQOS(Socket oldSocket, Socket newSocket, EndPoint destination, ref IntPtr handle, short trafficType, ref int flowId, int dscpValue)
		{
			if (handle == IntPtr.Zero)
			{
				QosVersion version = new QosVersion { MajorVersion = 1, MinorVersion = 0 };
				if (!QOSCreateHandle(ref version, out handle)) return;
			}
			if (oldSocket != null && flowId != 0)
			{
				QOSRemoveSocketFromFlow(handle, oldSocket.Handle, flowId, 0);
				flowId = 0;
			}
			if (newSocket == null) return;
			if (QOSAddSocketToFlow(handle, newSocket.Handle, IntPtr.Zero, trafficType, dscpValue != 0 ? NonAdaptiveFlow : 0, ref flowId) && dscpValue != 0)
			{
				QOSSetFlow(handle, flowId, SetOutgoingDscpValue, sizeof(int), ref dscpValue, 0, IntPtr.Zero);
			}
		}
	}
}
