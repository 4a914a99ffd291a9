namespace GoogleSheets
{
    /// <summary>
    /// Has no members or behavior.
    /// </summary>
    internal class PlaceholderHandler
    {
        public PlaceholderHandler()
        {
        }
    }
}
