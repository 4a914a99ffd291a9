using System.IO;

namespace FacebookConnector
{
    /// <summary>
    /// Resource access contract: open streams for reading or writing, save, delete, create
    /// directories, resolve full paths and get lengths; IFileStore builds on it.
    /// </summary>
    internal interface ResourceLoader
    {
        Stream OpenRead(string str, string str2, bool z);
        Stream OpenWrite(string str, string str2, bool z);
        void Save(string str, string str2);
        void Delete(string str);
        void CreateDirectory(string str);
        string GetFullPath(string str);
        long GetLength(string str);
    }
}
