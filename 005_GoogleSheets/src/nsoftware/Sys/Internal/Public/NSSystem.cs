/*
 * Static pass-through to GoogleSheets.ExternalUtilities for native memory, error text, the
 * performance counter and socket QOS. Memory from AllocHLocal is released with FreeHLocal, which
 * takes the handle by ref so the helper can update the caller's variable. The UpdateQOS overloads
 * share a QOS handle and a last flow ID that the caller holds between calls, both passed by ref.
 */
namespace nsoftware.Sys.Internal.Public {
using System;
using System.Net;
using System.Net.Sockets;

using System.ComponentModel;
[EditorBrowsable(EditorBrowsableState.Never)]
internal sealed class NSSystem {
    /// <summary>
    /// The memory is allocated through ExternalUtilities.AllocHGlobal; release it with FreeHLocal.
    /// </summary>
    public static nint AllocHLocal(int size)
    { 
        nint mem = GoogleSheets.ExternalUtilities.AllocHGlobal(size);
        return mem;
    }
    public static void ClearLastError()
    {
        GoogleSheets.ExternalUtilities.ClearError();
    }
    public static string FormatLastError()
    {
        string msg = GoogleSheets.ExternalUtilities.GetLibraryError();
        return msg;
    }
    /// <summary>
    /// Formats a given code through GetWinError, the same text CSystemException(int) uses as its
    /// message.
    /// </summary>
    public static string FormatMessage(int messageId)
    {
        return GoogleSheets.ExternalUtilities.GetWinError(messageId);
    }
    public static void FreeHLocal(ref nint hMem)
    {
        GoogleSheets.ExternalUtilities.FreeHGlobal(ref hMem);
    }

    public static int GetLastError()
    {
        int error=GoogleSheets.ExternalUtilities.LastError();
        return error;
    }
    public static byte[] PtrToByteArray(nint ptr, int size)
    {
        byte[] retBuff = GoogleSheets.ExternalUtilities.PtrToByteArray(ptr, size);

        return retBuff;
    }// PtrToByteArray

    /// <summary>
    /// The count arrives through the ref argument, and the bool is the helper's success result.
    /// </summary>
    public static bool QueryPerformanceCounter(ref long lpPerformanceCount)
    {
        return GoogleSheets.ExternalUtilities.PerformanceCounter(ref lpPerformanceCount);
    }
    public static bool QueryPerformanceFrequency(ref long lpFrequency)
    {
        return GoogleSheets.ExternalUtilities.PerformanceFrequency( ref lpFrequency);
    }
    /// <summary>
    /// Takes the handle that the UpdateQOS overloads keep in the caller's variable.
    /// </summary>
    public static bool QOSCloseHandle(nint hQOSHandle)
    {
        return GoogleSheets.ExternalUtilities.QOSCloseHandle(hQOSHandle);
    }
    public static void UpdateQOS(
        Socket oldSocket,
        Socket newSocket,
        ref nint hQOSHandle,
        short QOSTrafficType,
        ref int QOSLastFlowId)
    {
        GoogleSheets.ExternalUtilities.UpdateQOS(
            oldSocket,
            newSocket,
            ref hQOSHandle,
            QOSTrafficType,
            ref QOSLastFlowId);
    }
    /// <summary>
    /// Same as the first overload, plus an endpoint passed to the helper.
    /// </summary>
    public static void UpdateQOS(
        Socket oldSocket,
        Socket newSocket,
        EndPoint ep,
        ref nint hQOSHandle,
        short QOSTrafficType,
        ref int QOSLastFlowId)
    {
        GoogleSheets.ExternalUtilities.UpdateQOS(
            oldSocket,
            newSocket,
            ep,
            ref hQOSHandle,
            QOSTrafficType,
            ref QOSLastFlowId);
    }
    /// <summary>
    /// Adds a DSCP value to the endpoint overload; everything else is forwarded the same way.
    /// </summary>
    public static void UpdateQOS(
        Socket oldSocket,
        Socket newSocket,
        EndPoint ep,
        ref nint hQOSHandle,
        short QOSTrafficType,
        ref int QOSLastFlowId,
        int QOSDSCPValue)
    {
        GoogleSheets.ExternalUtilities.UpdateQOS(
            oldSocket,
            newSocket,
            ep,
            ref hQOSHandle,
            QOSTrafficType,
            ref QOSLastFlowId,
            QOSDSCPValue);
    }
}
}
