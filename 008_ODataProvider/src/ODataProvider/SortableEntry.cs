/*
 * Holds the display strings and flags of one entry and also works as an IComparer that orders
 * entries by SortName, ignoring case.
 */
using System;
using System.Collections;

namespace ODataProvider {
    class SortableEntry: IComparer {
        public int Compare(object x, object y)
        {
            // Both arguments are cast to SortableEntry, so any other object type makes the cast
            // throw; the comparison is ordinal, with no culture rules.
            return string.Compare(((SortableEntry)x).SortName, ((SortableEntry)y).SortName, System.StringComparison.OrdinalIgnoreCase);
        }
        public String SortName = "";
        public String Description = "";
        public String Category = "";
        public String Label = "";
        public String Url = "";
        public String Notes = "";
        public String Path = "";
        public bool IsEnabled = true;
        public bool IsHidden = false;
        public bool IsSelected = false;
        public ItemCollection<QueryPart> Children =null;
    }
}
