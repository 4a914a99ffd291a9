// The part's string builder, written from its callers (Be appends and returns the builder, s() is
// the length, w(n) cuts to n). JsonBuilder is the same builder under the name other files use.
namespace RssDataProvider
{
    using System.Text;

    internal class TextBuilder
    {
        private readonly StringBuilder sb = new StringBuilder();

        public TextBuilder Be(string s) { sb.Append(s); return this; }
        public TextBuilder Be(char c) { sb.Append(c); return this; }
        public TextBuilder Be(int i) { sb.Append(i); return this; }
        public TextBuilder Be(object o) { sb.Append(o); return this; }
        public TextBuilder Append(string s) => Be(s);
        public TextBuilder Append(char c) => Be(c);
        public TextBuilder Append(object o) => Be(o);
        /// <summary>Inserts text at a position.</summary>
        public TextBuilder Jd(int index, string s) { sb.Insert(index, s); return this; }
        public int s() => sb.Length;
        public int f(string value) => sb.ToString().IndexOf(value, System.StringComparison.Ordinal);
        public int Length() => sb.Length;
        public int GetLength() => sb.Length;
        public void SetLength(int length) { sb.Length = length; }
        public void w(int length) { sb.Length = length; }
        public void Clear() { sb.Length = 0; }
        public override string ToString() => sb.ToString();
    }

    internal class JsonBuilder : TextBuilder
    {
    }
}
