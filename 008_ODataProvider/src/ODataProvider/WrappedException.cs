/*
 * Rebuilds a CompileException from another one's code, description and details, so that the new
 * exception carries the same information under its own type.
 */
using System.Security.Cryptography;
namespace ODataProvider
{
    internal sealed class WrappedException : CompileException
    {
        internal WrappedException(CompileException inner) : base(inner.GetCode(), inner.GetDescription(), inner.GetDetails())
        {
        }
    }
}
