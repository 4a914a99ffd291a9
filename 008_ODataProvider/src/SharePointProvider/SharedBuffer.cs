/*
 * Holds one static byte array shared by every user of the class; it stays null until some code
 * assigns it.
 */
using System.Xml.Serialization;
namespace SharePointProvider

{
    internal class SharedBuffer

    {

        internal static byte[] Payload;


    }
}
