/*
 * Signals an attempt to change an item that cannot be modified, always with code mirorel:item and
 * a fixed message.
 */
using System.Security.Cryptography;
namespace ODataProvider
{
    internal sealed class ItemReadOnlyException : CompileException
    {
        internal ItemReadOnlyException() : base("mirorel:item", "This item cannot be modified.")
        {
        }
    }
}
