/*
 * Stores key/value pairs in two parallel GrowableLists built with the given capacity (20 by
 * default), with each key and its value at the same index. Every public method locks the key list,
 * so Get, Put and ContainsKey exclude one another across threads, and every step applies the same
 * call and index to both lists.
 */
using System;
using System.Threading;

namespace GoogleSheets {
  internal class LruCache<TKey, TValue>
  {
    
    int capacity;
    GrowableList<TKey> keys;
    GrowableList<TValue> values;

    public LruCache()
      : this(20) {
    }

    public LruCache(int capacity)
    {
      this.capacity = capacity;

      keys = new GrowableList<TKey>(capacity);
      values = new GrowableList<TValue>(capacity);
    }

    public bool ContainsKey(TKey key) {
      lock (keys) {
        return keys.Contains(key);
      }
    }

    public TValue Get(TKey key) {
        int index;
        TValue value;
    
        GrowableList<TKey> syncRoot;

        Monitor.Enter(syncRoot = keys);
        try {
          // A missing key throws ApiException instead of returning a default; ContainsKey takes
          // the lock separately, so the two calls together are not one atomic step.
          index = keys.IndexOf(key);
          if (index < 0)
            throw new ApiException("LRUCache", "Invalid key.");
        
          value = values.K(index);
          keys.y(index);
          values.y(index);
          keys.s(key, 0);
          values.s(value, 0);

        
          return value;

        } finally {
          Monitor.Exit(syncRoot);
        }
    }

    public void Put(TKey key, TValue value) {
        int index;
        GrowableList<TKey> syncRoot;
    
        Monitor.Enter(syncRoot = keys);
        try {
          if ((index = keys.IndexOf(key)) >= 0) {
        
            keys.y(index);
            values.y(index);
          
          } else if (keys.m() == capacity) {
          
            keys.y(keys.m() - 1);
            values.y(values.m() - 1);
          }

          keys.s(key, 0);
          values.s(value, 0);
        } finally {
          Monitor.Exit(syncRoot);
        }
    }

  }
}
