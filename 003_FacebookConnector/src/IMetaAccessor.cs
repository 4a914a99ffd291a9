namespace FacebookConnector
{
    /// <summary>
    /// Metadata contract of getter and setter pairs for name, version, flags, size, enabled state
    /// and SigningKey, plus validity and expiry checks that have no setters.
    /// </summary>
    internal interface IMetaAccessor
    {
        void SetName(string str);
        string GetName();
        void SetVersion(int i);
        int GetVersion();
        void SetFlags(int i);
        int GetFlags();
        void SetSize(int i);
        int GetSize();
        void SetEnabled(bool z);
        bool IsEnabled();
        bool IsValid();
        bool IsExpired();
        void SetKey(SigningKey key);
        SigningKey GetKey();
    }
}
