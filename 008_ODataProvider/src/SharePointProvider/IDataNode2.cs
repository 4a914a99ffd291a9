/*
 * Declares the node contract that the loader, listener and sink interfaces pass around. It covers
 * string-keyed text reads and writes, counts and key or child listings, and adding, inserting,
 * removing and renaming entries. It also exposes a backing Hashtable and ArrayList, and Attach
 * accepts another IDataNode2.
 */
using System.Collections;
using System.Security.Cryptography;
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface IDataNode2

    {


        string ReadText(string p0);


        void WriteText(string p0, string p1);


        string FindText(string p0);


        string ReadLine(string p0, int p1);


        int CountOf(string p0);


        string[] ListKeys();


        string[] ListChildren(string p0);


        void AddEntry(string p0, string p1);


        void AddEntryAt(string p0, string p1, int p2);


        void RemoveEntry(string p0);


        void Attach(IDataNode2 p0);


        void SetFlag(bool p0);


        bool IsEnabled();


        /// <summary>
        /// Hashtable and ArrayList are non-generic collections, so callers cast the items they read
        /// from GetTable and GetList.
        /// </summary>
        Hashtable GetTable();


        void SetTable(Hashtable p0);


        ArrayList GetList();


        void SetList(ArrayList p0);


        int IndexOf(string p0);


        void Rename(string p0, string p1);


        void SetListFor(string p0, ArrayList p1);


        string ReadTextAt(int p0);


        string ReadSlice(int p0, int p1);


        int ValueAt(int p0);


    }
}
