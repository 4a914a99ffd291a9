/*
 * Exception holding a numeric error code; its message comes from ExternalUtilities, formatted from
 * the code, or from the library's last error when no code is given.
 */
namespace nsoftware.Sys.Internal.Public {
using System;

using System.ComponentModel;
[EditorBrowsable(EditorBrowsableState.Never)]
internal sealed class CSystemException : System.Exception {
    private int errorCode = 0;
    public CSystemException(int errorCode) : base(GoogleSheets.ExternalUtilities.GetWinError(errorCode))
    {
        this.errorCode = errorCode;
    }
    public CSystemException() : base(GoogleSheets.ExternalUtilities.GetLibraryError())
    { }
    public int GetCode() { return errorCode; }
}
}
