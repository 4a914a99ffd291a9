namespace nsoftware.Sys.Internal.Public {
/// <summary>
/// Summary description for CAPIBlob.
/// </summary>
using System.ComponentModel;

/// <summary>
/// Owns a native buffer through CryptBlobBuffer; the CRYPT_BLOB returned by GetBlob points into it,
/// so this object must outlive any use of that blob.
/// </summary>
[EditorBrowsable(EditorBrowsableState.Never)]
internal sealed class CAPIBlob
{
    /// <summary>
    /// Instance of internal structure
    /// </summary>
    private GoogleSheets.CryptBlobBuffer blob = null;

    /// <summary>
    /// ctor
    /// </summary>
    public CAPIBlob()
    {
        blob = new GoogleSheets.CryptBlobBuffer();
    }// ctor

    public void Allocate(int size)
    {
        blob.Allocate(size);
    }//Allocate

    public CRYPT_BLOB GetBlob()
    {
        return blob.GetBlob();
    }//GetBlob

    public void EncodeName(string name)
    {
        blob.EncodeName(name);
    }//EncodeName
}
}
