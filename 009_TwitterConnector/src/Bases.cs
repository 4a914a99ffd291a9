using System.Collections.Generic;

namespace Twitter.Connector
{
    /// <summary>
    /// The three block kinds a subclass names (BlockType sets them to 0, 1 and 2).
    /// </summary>
    internal abstract class BlockTypeBase
    {
        protected internal static int Y;
        protected internal static int o;
        protected internal static int I;
    }

    /// <summary>
    /// The three states a subclass names (StreamState sets them to 0, 1 and 2).
    /// </summary>
    internal abstract class StreamStateBase
    {
        protected internal static int g;
        protected internal static int N;
        protected internal static int B;
    }

    /// <summary>
    /// Orders items of T; a subclass compares two items and reads the column name of one.
    /// </summary>
    internal abstract class ColumnNameComparer<T> : IComparer<T>
    {
        public abstract int Compare(T a, T c);

        protected internal abstract string ReadColumnName(T a);
    }
}
