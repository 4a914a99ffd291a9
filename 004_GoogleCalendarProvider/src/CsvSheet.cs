/*
 * Stores a sheet name with an empty KeyedRows from string to int and an empty list of CsvCell.
 */
namespace GoogleCalendarProvider
{
    internal sealed class CsvSheet
    {
        private string name = null;
        private KeyedRows<string, int> cellIndex = new KeyedRows<string, int>();
        private RecordList<CsvCell> cells = new RecordList<CsvCell>();
        public CsvSheet(string name)
        {
            this.name = name;
        }
    }
}
