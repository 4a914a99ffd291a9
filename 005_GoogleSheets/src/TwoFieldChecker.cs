namespace GoogleSheets
{
    /// <summary>
    /// Holds back an empty sheet row: after the column writer a row that holds no more than its
    /// two id fields has no cells, and is kept back unless showemptyrows is set.
    /// </summary>
    internal class TwoFieldChecker : EmptyRowFilter
    {
        public override void OnRow(Item a)
        {
            this.hasEmptyRows = a.GetValues().Count <= 2;
        }
    }
}
