/*
 * Implements the default branch of a select-style keyword. Construction checks that the parent
 * node is one of the allowed select parents. Execution runs each child keyword in order. Code
 * generation emits a comment followed by each child's code.
 */
using System;
using System.Security.Cryptography;
using System.Threading;
namespace ODataProvider
{
    internal sealed class DefaultStatement : KeywordBase
    {
        private CommentPart node;
        private string keyword = null;

        /// <summary>
        /// The parent is validated, and its key must be in KeywordSets.SelectParents. A default
        /// placed anywhere else therefore fails when the statement is built, and the message names
        /// the parent.
        /// </summary>
        public DefaultStatement(CommentPart node)
        {
            this.node = node;
            keyword = DefaultKeyword.GetName(node);
            NodeValidator.Validate(this.node.GetParent());
            if (!KeywordSets.SelectParents.Contains(this.node.GetParent().GetKey()))
            {
                throw new ScriptException(GetKeyword(), GetKeyword() + " cannot be a child of " + this.node.GetParent().GetName() + ".", this.node);
            }
        }

        /// <summary>
        /// Children without a keyword object are skipped. A CompileException from a child is
        /// reported once through HandleError with this statement and then rethrown unchanged. The
        /// keyword is popped in finally on every exit path.
        /// </summary>
        public void Execute(ExecutionContext context)
        {
            context.SetLine(node.Line);
            context.PushKeyword(this);
            try
            {
                try
                {
                    EventQueue children = node.GetChildren();
                    KeyEnumerator enumerator = children.Iterate();
                    while (enumerator.Next())
                    {
                        CommentPart child = (CommentPart)enumerator.GetCurrent();
                        KeywordBase statement = (KeywordBase)child.Keyword;
                        if (statement != null)
                        {
                            statement.Execute(context);
                        }
                    }
                }
                catch (CompileException ex)
                {
                    context.HandleError(this, ex);
                    throw;
                }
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

        /// <summary>
        /// Children are emitted in the same order in which they execute, after a comment holding
        /// the keyword name; builders other than DefaultCodeBuilder get NotSupported from Emit
        /// instead.
        /// </summary>
        private void EmitCode(DefaultCodeBuilder builder)
        {
            builder.AppendCommentText(GetKeyword()).NewLine();
            EventQueue children = node.GetChildren();
            KeyEnumerator enumerator = children.Iterate();
            while (enumerator.Next())
            {
                CommentPart child = (CommentPart)enumerator.GetCurrent();
                KeywordBase statement = (KeywordBase)child.Keyword;
                if (statement != null)
                {
                    statement.Emit(builder);
                }
            }
        }

        internal static KeywordInfo DefaultKeyword = new KeywordInfo("default", "mirorel:default", "api:default", "arc:default", new string[0]);
    }
}
