namespace RssDataProvider {
/// <summary>
/// Tracks reader numbers of one connection as list positions, each holding the state used, reserved
/// or unused.
/// </summary>
sealed internal class PageSlotPool {
    private static int USED=1;
    private static int RESERVED=2;
    private static int UNUSED=3;

    ItemList<int> slots;
    private object syncRoot=new object();

    /// <summary>
    /// Creates an empty slot pool.
    /// </summary>
    public PageSlotPool() {
        slots=new ItemList<int>();
    }

    /// <summary>
    /// Returns all unused iterator numbers and marks them as reserved.
    /// </summary>
    public ItemList<string> TakeReadyIds() {
        ItemList<string> ids=new ItemList<string>();
        lock(syncRoot) {
            for(int i=0; i<slots.Size(); i++) {
                if(slots.Get(i) == UNUSED) {
                    ids.Add(StringUtil2.FromInt(i));
                    slots.Set(i, RESERVED);
                }
            }
        }
        return ids;
    }

    /// <summary>
    /// Returns an iterator number, marking it as used.
    /// </summary>
    public int Acquire() {
        int index=-1;
        lock(syncRoot) {
            for(int i=0; i<slots.Size(); i++) {
                if(slots.Get(i) == UNUSED) {
                    index = i;
                    break;
                }
            }
            if(index < 0) {
                slots.Add(USED);
                index=slots.Size()-1;
            } else {
                slots.Set(index, USED);
            }
        }
        return index;
    }

    /// <summary>
    /// Marks user-provided index as not used.
    /// </summary>
    public void Release(int index) {
        lock(syncRoot) {
            if(index < 0 || index >= slots.Size()) {
                // An index outside the list, for example after Reset emptied it, is rejected.
                throw new CacheException("MIRORELIterator", "Should not happen.");
            }
            slots.Set(index, UNUSED);
        }
    }

    /// <summary>
    /// Marks all reserved iterator numbers as unused again.
    /// </summary>
    public void ReleaseAll() {
        lock(syncRoot) {
            for(int i=0; i<slots.Size(); i++) {
                if(slots.Get(i)==RESERVED) {
                    slots.Set(i, UNUSED);
                }
            }
        }
    }

    /// <summary>
    /// Empties the slot pool, freeing all memory within.
    /// </summary>
    public void Reset() {
        lock(syncRoot) {
            slots=new ItemList<int>();
        }
    }
}
}
