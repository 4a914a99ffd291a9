namespace FacebookConnector
{
    /// <summary>
    /// Mutable result state for a row: set or add values, clear, status with message, code, type, a
    /// Redirect call and a flag; IsModified reports changes.
    /// </summary>
    internal interface IRowState
    {
        void SetValue(string str, string str2);
        void AddValue(string str, string str2);
        void Clear();
        void SetStatus(int i, string str);
        bool IsModified();
        void SetCode(int i);
        int GetCode();
        void SetMessage(string str);
        void SetType(string str);
        void Redirect(string str);
        void SetFlag(bool z);
        string GetMessage();
    }
}
