namespace FacebookConnector
{
    /// <summary>
    /// Single setter taking a string and an int.
    /// </summary>
    internal interface IValueSetter
    {
        void Set(string str, int i);
    }
}
