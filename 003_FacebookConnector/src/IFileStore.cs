/*
 * File store that adds write, append, move, copy, listing, existence checks, reads and directory
 * lookup on top of ResourceLoader's stream, delete and path members.
 */
namespace FacebookConnector
{
    internal interface IFileStore : ResourceLoader
    {
        void Write(string str, string str2, string str3);
        void Move(string str, string str2);
        void Copy(string str, string str2);
        FileEntry[] List(string str, string str2, string str3);
        bool Exists(string str, string str2);

        string Read(string str, string str2);
        string GetDirectory(string str);

        void Append(string str, string str2, string str3);
    }
}
