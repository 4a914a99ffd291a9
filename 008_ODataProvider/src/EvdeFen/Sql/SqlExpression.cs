using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A node of a statement's expression tree: a column, a value, a function, an operation, a
    /// list, a sub-query or a condition.
    /// </summary>
    public abstract class SqlExpression : ISqlElement, ISqlCloneable
    {
        public virtual void Accept(ISqlQueryVisitor visitor)
        {
        }

        public abstract object Clone();

        /// <summary>True when the expression's value is known without reading any row.</summary>
        public virtual bool IsEvaluatable()
        {
            return false;
        }

        /// <summary>
        /// The value of an expression that IsEvaluatable; SqlValue.UNKNOWN for one whose value
        /// depends on the row (a column).
        /// </summary>
        public virtual SqlValue Evaluate()
        {
            return SqlValue.UNKNOWN;
        }

        /// <summary>The expression as SQL text.</summary>
        public override string ToString()
        {
            return SqlBuilder.CreateBuilder().BuildExpr(this);
        }
    }
}
