/*
 * Carries the break node as a ScriptException with code mirorel:break; its message says break is
 * allowed only inside a loop or call.
 */
using System.Security.Cryptography;
namespace ODataProvider
{
    internal sealed class LoopBreakException : ScriptException
    {
        public LoopBreakException(CommentPart node) : base("mirorel:break", "mirorel:break can only be used within a loop or call.", node)
        {
        }
    }
}
