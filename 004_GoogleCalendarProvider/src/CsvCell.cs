/*
 * Holds one cell's Index, Header and Value, which start as 0, null and null.
 */
namespace GoogleCalendarProvider
{
    internal sealed class CsvCell
    {
        public int Index = 0;
        public string Header = null;
        public string Value = null;
    }
}
