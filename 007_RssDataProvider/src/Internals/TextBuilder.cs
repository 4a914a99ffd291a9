// The part's string builder, written from its callers (Append appends and returns the builder,
// Length() is the length, SetLength(n) cuts to n). JsonBuilder is the same builder under the name
// other files use.
namespace RssDataProvider
{
    using System.Text;

    internal class TextBuilder
    {
        private readonly StringBuilder sb = new StringBuilder();

        public TextBuilder Append(string s) { sb.Append(s); return this; }
        public TextBuilder Append(char c) { sb.Append(c); return this; }
        public TextBuilder Append(int i) { sb.Append(i); return this; }
        public TextBuilder Append(object o) { sb.Append(o); return this; }
        /// <summary>Inserts text at a position.</summary>
        public TextBuilder Insert(int index, string s) { sb.Insert(index, s); return this; }
        public int IndexOf(string value) => sb.ToString().IndexOf(value, System.StringComparison.Ordinal);
        public int Length() => sb.Length;
        public int GetLength() => sb.Length;
        public void SetLength(int length) { sb.Length = length; }
        public void Clear() { sb.Length = 0; }
        public override string ToString() => sb.ToString();
    }

    internal class JsonBuilder : TextBuilder
    {
    }
}
