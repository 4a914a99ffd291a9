namespace nsoftware.Sys.Internal.Public {
using System.Runtime.InteropServices;

using System.ComponentModel;
/// <summary>
/// Thin wrappers over the system error and time utilities.
/// </summary>
[EditorBrowsable(EditorBrowsableState.Never)]
internal sealed class RtlLib {

    #region FormatLastError

    //using FormatMessage to return an explanation of the last error        
    public static string FormatLastError()
    {
        string error = GoogleSheets.SystemUtilities.GetSystemError();
        return error;
    }
    #endregion

    #region GetLastError

    // using GetLastError to return an int error code
    public static int GetLastError()
    {
        int lastError = GoogleSheets.SystemUtilities.LastSystemError();
        return lastError;
    }
    #endregion

    #region GetSystemTime

    //retrieve the current system time
    public static bool GetSystemTime(ref SYSTEMTIME lpSystemTime)
    {
        // This is UTC system time, not local time.
        bool ret = GoogleSheets.SystemUtilities.SystemTime(ref lpSystemTime);
        return ret;

    }
    #endregion

    #region SystemTimeToFileTime

    //converting SYSTEMTIME struct to FILETIME struct and return true/false if it succeeds
    public static bool SystemTimeToFileTime(ref SYSTEMTIME lpSystemTime,
                                            ref MYFILETIME lpFileTime)
    {
        // FILETIME counts 100-ns ticks since 1601-01-01 UTC; the call returns false for an invalid
        // SYSTEMTIME.
        bool ret = GoogleSheets.SystemUtilities.SystemTimeToFiletime(ref 
            lpSystemTime, ref lpFileTime);
        return ret;
    }//SystemTimeToFileTime
    #endregion

    #region GetWin32NTVersion
    //determines the type of Win32 Platform running
    public static int GetWin32NTVersion()
    {
        int win32NT = GoogleSheets.SystemUtilities.Win32NTVersion();
        return win32NT;
    }

    #endregion //GetWin32NTVersion

    public static bool IsServerOS()
    {
        return GoogleSheets.SystemUtilities.IsServerOS();
    }
}

}
