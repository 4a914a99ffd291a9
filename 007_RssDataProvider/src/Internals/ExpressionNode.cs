// The base of the part's expression nodes (BinaryOperation in FieldTypeDetector.cs), written from
// its caller.
namespace RssDataProvider
{
    using System;
    using System.Globalization;

    internal abstract class ExpressionNode
    {
        /// <summary>Flags set on an operand by the operation above it (2: the operand of LIKE or MATCHES).</summary>
        protected internal int W;

        private readonly int precedence;

        protected ExpressionNode(int precedence) { this.precedence = precedence; }

        /// <summary>The node's value for a row of values.</summary>
        protected internal abstract object Evaluate(string[] row);

        public virtual int GetPrecedence() => precedence;

        /// <summary>Whether text operands may be compared (a node marked 1 takes numbers only).</summary>
        protected internal bool V() => (W & 1) == 0;

        /// <summary>Whether a value is a number.</summary>
        protected internal static bool f(object value) => value is double || value is int || value is long || value is float || value is decimal;

        /// <summary>A number value as a double.</summary>
        protected internal static double j(object value) => Convert.ToDouble(value, CultureInfo.InvariantCulture);
    }
}
