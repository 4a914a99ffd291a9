/*
 * Starts with one sheet named null, entered in sheetIndex under the empty string with the value of
 * sheets.c() taken before the Add.
 */
namespace GoogleCalendarProvider
{
    internal class CsvWorkbook
    {
        private KeyedRows<string, int> sheetIndex;
        private RecordList<CsvSheet> sheets;
        public CsvWorkbook()
        {
            this.sheetIndex = new KeyedRows<string, int>();
            this.sheets = new RecordList<CsvSheet>();
            this.sheetIndex.Put("", this.sheets.c());
            this.sheets.Add(new CsvSheet(null));
        }
    }
}
