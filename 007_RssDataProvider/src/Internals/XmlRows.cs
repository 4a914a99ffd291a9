// What the streaming XML-to-rows handler (XmlStream, XmlStreamRepeatPath, XmlStreamBase) keeps its
// paths and rows in, written from its calls.
namespace RssDataProvider
{
    using System.Collections.Generic;

    /// <summary>A list of paths (or counters): T the count, i the item at an index.</summary>
    internal sealed class ObjectList : ItemList<object>
    {
        public int T() => Count;

        public object i(int index) => this[index];
    }

    /// <summary>
    /// The rows being built: i opens a row at an element path (the open one is finished first), o
    /// its path, q sets a column (by path, under a name, else the path), u without arguments
    /// whether a row is open and with them sets a column the row does not hold yet, G finishes the
    /// open row, V whether a finished row waits, P and x the names and values of the next
    /// (x takes it), h drops everything.
    /// </summary>
    internal sealed class RowTable
    {
        private sealed class Row
        {
            public string Path;
            public readonly List<string> Names = new List<string>();
            public readonly List<string> Values = new List<string>();
        }

        /// <summary>The default limits of flattened and output fields: none (-1).</summary>
        public const int f = -1;

        public const int A = -1;

        private Row open;
        private readonly Queue<Row> finished = new Queue<Row>();

        public void h()
        {
            open = null;
            finished.Clear();
        }

        public bool u() => open != null;

        public bool V() => finished.Count > 0;

        public void G()
        {
            if (open != null) finished.Enqueue(open);
            open = null;
        }

        public void i(string path)
        {
            G();
            open = new Row { Path = path };
        }

        public string o() => open == null ? "" : open.Path;

        public void q(string path, string name, string value)
        {
            if (open == null) return;
            string column = name ?? path;
            int at = open.Names.IndexOf(column);
            if (at >= 0)
            {
                open.Values[at] = value;
            }
            else
            {
                open.Names.Add(column);
                open.Values.Add(value);
            }
        }

        public void u(string path, string value)
        {
            if (open != null && !open.Names.Contains(path))
            {
                open.Names.Add(path);
                open.Values.Add(value);
            }
        }

        public string[] P() => finished.Peek().Names.ToArray();

        public string[] x() => finished.Dequeue().Values.ToArray();
    }

    /// <summary>Pushes the rows of a handler that reads in the background, one at a time.</summary>
    internal sealed class BackgroundRowPusher
    {
        private readonly object gate = new object();

        public void Push(ConfigSource sink)
        {
            lock (gate)
            {
                sink.PushRow();
            }
        }
    }
}
