/*
 * Sorts a hashtable's string keys by the int values they map to: the keys become the list items,
 * and Compare looks up their values in the stored table.
 */
using System.Collections;

namespace RssDataProvider {
sealed internal class HashtableKeyComparer: OrderedListBase<string> {
    private Hashtable values=null;
    public HashtableKeyComparer(Hashtable intMap) : base(new string[0]) {
        foreach(string key in intMap.Keys) {
            Items.Add(key);
        }
        values=intMap;
    }
    public override int Compare(string o1, string o2) {
        // Each key must map to a boxed int, or the cast throws.
        int i1=(int) values[o1];
        int i2=(int) values[o2];
        if(i1 > i2) {
            return 1;
        } else if(i1<i2) {
            return -1;
        }
        return 0;
    }
    protected internal override string NormalizeKey(string obj) {
        return null;
    }
}
}
