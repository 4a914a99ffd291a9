/*
 * Interns substrings of a StringBuilder. Intern hashes the character range [b, d), walks a chained
 * hash table for an entry with the same hash and text, and returns that existing instance;
 * otherwise it adds a new string. Buckets are singly linked PoolEntry chains indexed by hash &
 * mask, and mask stays a power of two minus one (31, 63, 127 and so on). The hash is seeded with
 * Environment.TickCount, so bucket layout differs between pools, but equal ranges always hash
 * alike within one pool. Add counts entries and calls Grow, which doubles the table and relinks
 * entries by their stored hash.
 */
using System;

namespace RssDataProvider
{
    internal sealed class StringPool
    {
        private StringPool.PoolEntry[] buckets;

        private int count;

        private int mask;

        private int seed;

        public StringPool()
        {
            this.mask = 31;
            this.buckets = new StringPool.PoolEntry[this.mask + 1];
            this.seed = Environment.TickCount;
        }

        public string Intern(System.Text.StringBuilder a, int b, int d)
        {
            int num = d - b;
            string result;
            // An empty or reversed range (d <= b) returns the empty literal and leaves the table
            // untouched.
            if (num <= 0)
            {
                result = "";
            }
            else
            {
                int num2 = this.seed + num;
                // Each character is added as the char XOR-ed with the running hash shifted left by
                // 7, because << binds tighter than ^.
                num2 += (int)a[b] ^ num2 << 7;
                int num3 = b + 1;
                while (num3 < d)
                {
                    num2 += (int)a[num3] ^ num2 << 7;
                    num3++;
                }
                // These subtract-shift steps fold high bits down into the low bits that the mask
                // keeps.
                num2 -= num2 >> 17;
                num2 -= num2 >> 11;
                num2 -= num2 >> 5;
                StringPool.PoolEntry entry = this.buckets[num2 & this.mask];
                while (entry != null)
                {
                    // Comparing the stored hashes first avoids the character-by-character Matches
                    // call for most unequal entries.
                    if (entry.Hash == num2 && StringPool.Matches(entry.Text, a, b, d))
                    {
                        result = entry.Text;
                        return result;
                    }
                    entry = entry.Next;
                }
                // On a miss, the substring is built once and stored with its full unmasked hash.
                result = this.Add(a.ToString(b, num), num2);
            }
            return result;
        }

        private string Add(string a, int b)
        {
            int num = b & this.mask;
            this.buckets[num] = new StringPool.PoolEntry(a, b, this.buckets[num]);
            int num2;
            // The count is read before it is incremented. Growth runs when the old count equals
            // mask, so with mask 31 the 32nd entry triggers a resize to 64 buckets.
            this.count = (num2 = this.count) + 1;
            if (num2 == this.mask)
            {
                this.Grow();
            }
            return a;
        }

        private void Grow()
        {
            // The new mask is the old mask times 2 plus 1: for example 31 becomes 63, giving 64
            // buckets.
            int num = (this.mask << 1) + 1;
            StringPool.PoolEntry[] array = new StringPool.PoolEntry[num + 1];
            StringPool.PoolEntry[] array2 = this.buckets;
            for (int i = 0; i < array2.Length; i++)
            {
                StringPool.PoolEntry entry = array2[i];
                while (entry != null)
                {
                    // Stored hashes are reused, so no text is rehashed. Each entry is pushed onto
                    // the head of its new chain, which reverses the relative order within a chain.
                    int num2 = entry.Hash & num;
                    StringPool.PoolEntry next = entry.Next;
                    entry.Next = array[num2];
                    array[num2] = entry;
                    entry = next;
                }
            }
            this.buckets = array;
            this.mask = num;
        }

        /// <summary>
        /// Returns true only when the range length equals a.Length and every character matches
        /// ordinally. A null a throws on a.Length.
        /// </summary>
        public static bool Matches(string a, System.Text.StringBuilder b, int d, int e)
        {
            int num = e - d;
            bool result;
            if (num != a.Length)
            {
                result = false;
            }
            else
            {
                int i = 0;
                while (i < num)
                {
                    if (a[i] != b[d + i])
                    {
                        result = false;
                        return result;
                    }
                    i++;
                }
                result = true;
            }
            return result;
        }

        /// <summary>
        /// One chain node holding the interned text, its full hash and the next entry in the same
        /// bucket.
        /// </summary>
        internal sealed class PoolEntry
        {
            public string Text;

            public int Hash;

            public StringPool.PoolEntry Next;

            public PoolEntry(string a, int b, StringPool.PoolEntry d)
            {
                this.Text = a;
                this.Hash = b;
                this.Next = d;
            }
        }
    }
}
