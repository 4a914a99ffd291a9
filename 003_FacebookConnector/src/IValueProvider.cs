namespace FacebookConnector
{
    /// <summary>
    /// Returns a value, a default and a current value, all as object.
    /// </summary>
    internal interface IValueProvider
    {
        object GetValue();
        object GetDefault();
        object GetCurrent();
    }
}
