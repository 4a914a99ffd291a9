/*
 * Exception for a mirorel:continue used outside a loop or call, passing the offending node to
 * ScriptException.
 */
namespace ODataProvider
{
    internal sealed class LoopContinueException : ScriptException
    {
        public LoopContinueException(CommentPart node) : base("mirorel:continue", "mirorel:continue can only be used within a loop or call.", node)
        {
        }
    }
}
