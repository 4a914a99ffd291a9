/*
 * Keeps a private static reference to System.Text.Encoding.ASCII beside an empty constructor.
 */
using System.Text;
namespace GoogleSheets
{
internal class AsciiEncodingHolder
{
    public AsciiEncodingHolder()
    {
    }
    private static readonly System.Text.Encoding asciiEncoding = System.Text.Encoding.ASCII;
}
}
