// The decoder of the part's encoded string literals (XmlGetOperation.cs). The literals are hidden
// strings: this build decodes none of them, so the decoder gives nothing.
namespace RssDataProvider
{
    internal static class nPX
    {
        public static string iw(string encoded) => null;
    }
}
