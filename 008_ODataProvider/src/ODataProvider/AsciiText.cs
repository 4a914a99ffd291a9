/*
 * Holds a static ASCII encoding instance; the constructor does nothing.
 */
using System.Text;
namespace ODataProvider {
internal class AsciiText {
public AsciiText(){
}
private static readonly Encoding encoding = System.Text.Encoding.ASCII;
}
}
