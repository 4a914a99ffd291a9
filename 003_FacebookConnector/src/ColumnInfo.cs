using System.Collections;

namespace FacebookConnector
{
    /// <summary>
    /// This interface is the row type used across these interfaces. Values are read and written by
    /// name, with an optional int index.
    /// </summary>
    internal interface ColumnInfo
    {
        string GetValue(string str);
        void SetValue(string str, string str2);
        string GetAttribute(string str);
        /// <summary>
        /// Reads by name and index.
        /// </summary>
        string GetValue(string str, int i);
        int GetInt(string str);
        string[] GetNames();
        string[] GetValues(string str);
        void AddValue(string str, string str2);
        void SetValue(string str, string str2, int i);
        void Remove(string str);
        /// <summary>
        /// CopyFrom takes another ColumnInfo.
        /// </summary>
        void CopyFrom(ColumnInfo column);
        /// <summary>
        /// The read-only flag has a setter and a getter.
        /// </summary>
        void SetReadOnly(bool z);
        bool IsReadOnly();
        Hashtable GetAttributes();
        void SetAttributes(Hashtable hashtable);
        int GetIndex(string str);
        ArrayList GetItems();
        void SetItems(ArrayList arrayList);
        void SetAttribute(string str, string str2);
        void SetList(string str, ArrayList arrayList);
        string GetName(int i);
        /// <summary>
        /// Reads by two ints only, with no name.
        /// </summary>
        string GetValue(int i, int i2);
        int GetInt(int i);
        /// <summary>
        /// Fd sets whether names are stored
        /// under their column form (StringHelper.Dr), Fw gives the name a value is stored under,
        /// FT the row's attribute map.
        /// </summary>
        void Fd(bool z);
        string Fw(string str);
        CaseInsensitiveMap FT();
    }
}
