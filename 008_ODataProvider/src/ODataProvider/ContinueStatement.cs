/*
 * Implements the continue keyword in both execution modes. At run time it raises
 * LoopContinueException for the enclosing loop to catch. When generating code it emits an
 * equivalent throw statement through a DefaultCodeBuilder.
 */
using System.Security.Cryptography;
using System.Threading;
namespace ODataProvider
{
    internal sealed class ContinueStatement : KeywordBase
    {
        private CommentPart node;
        private string keyword = null;

        /// <summary>
        /// Any attributes are rejected here, so a malformed continue is reported when the statement
        /// is built rather than when it runs.
        /// </summary>
        public ContinueStatement(CommentPart node)
        {
            this.node = node;
            keyword = ContinueKeyword.GetName(node);
            if (node.Attributes != null && node.Attributes.Size() > 0)
            {
                throw new ScriptException(GetKeyword(), GetKeyword() + " should not have any attributes.", this.node);
            }
        }

        /// <summary>
        /// The throw sits inside the try so that the finally still pops this keyword, which keeps
        /// the context's keyword stack balanced while the exception unwinds to the loop.
        /// </summary>
        public void Execute(ExecutionContext context)
        {
            context.SetLine(node.Line);
            context.PushKeyword(this);
            try
            {
                throw new LoopContinueException(node);
            }
            finally
            {
                context.PopKeyword(this);
            }
        }

        public string GetKeyword()
        {
            string result = keyword;
            return result;
        }

        /// <summary>
        /// Only a DefaultCodeBuilder can emit this keyword; any other builder is told through
        /// NotSupported.
        /// </summary>
        public void Emit(CodeBuilder builder)
        {
            if (builder is DefaultCodeBuilder)
            {
                EmitCode((DefaultCodeBuilder)builder);
            }
            else
            {
                builder.NotSupported(GetKeyword());
            }
        }

        private void EmitCode(DefaultCodeBuilder builder)
        {
            if (node != null)
            {
                builder.AppendComment(node).NewLine();
            }
            builder.Append("throw new MIRORELContinueException(null)").EndStatement();
        }

        internal static KeywordInfo ContinueKeyword = new KeywordInfo("continue", "mirorel:continue", "api:continue", "arc:continue", new string[0]);
    }
}
