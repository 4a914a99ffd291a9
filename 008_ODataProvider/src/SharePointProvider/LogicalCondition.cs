/*
 * Models a filter condition as optional query text plus a three-valued truth value (true, false or
 * unknown), and folds AND, OR and NOT with short-circuiting on constants. Combine drops the
 * neutral side (true for AND, false for OR) and returns the absorbing constant when either side
 * holds it. Otherwise it joins both texts in parentheses, or returns UnknownCondition if either
 * text is missing. Equality compares only the truth value, so conditions with the same bool? value
 * count as equal whatever their text.
 */
using System;
using EvdeFen.Sql;
namespace SharePointProvider {
    internal class LogicalCondition {
        public static LogicalCondition TrueCondition=new LogicalCondition(null, true);

        public static LogicalCondition FalseCondition=new LogicalCondition(null, false);

        public static LogicalCondition UnknownCondition=new LogicalCondition(null, null);

        private string text;

        private bool? value=null;

        public LogicalCondition(string o):this(o, null) {
        }

        public LogicalCondition(string o, bool? l) {
            text=o;
            value=l;
        }

        public string GetText() {
            return text;
        }

        /// <summary>
        /// Examples: "a" AND TrueCondition returns "a"; "a" AND "b" gives "(a AND b)"; "a" OR a
        /// text-less unknown condition gives UnknownCondition.
        /// </summary>
        public LogicalCondition Combine(LogicalCondition o, SqlLogicalOperator logicalOp) {
            if (logicalOp==SqlLogicalOperator.And) {
                if (this.Equals(TrueCondition)) {
                    return o;
                } else if (o.Equals(TrueCondition)) {
                    return this;
                } else if (this.Equals(FalseCondition)||o.Equals(FalseCondition)) {
                    return FalseCondition;
                }
            } else {
                if (this.Equals(FalseCondition)) {
                    return o;
                } else if (o.Equals(FalseCondition)) {
                    return this;
                } else if (this.Equals(TrueCondition)||o.Equals(TrueCondition)) {
                    return TrueCondition;
                }
            }

            if (text!=null&&o.text!=null) {
                string op=logicalOp==SqlLogicalOperator.Or? "OR": "AND";
                return new LogicalCondition("("+text+" "+op+" "+o.text+")");
            } else {
                return UnknownCondition;
            }
        }

        /// <summary>
        /// Example: text "a" with no value becomes "NOT (a)". A constant that has text flips its
        /// value and keeps the negated text, and a text-less true or false maps to the opposite
        /// shared constant.
        /// </summary>
        public LogicalCondition Negate() {
            string o=text!=null? "NOT ("+text+")": null;
            if (this.Equals(TrueCondition)) {
                return o==null? FalseCondition : new LogicalCondition(o, false);
            } else if (this.Equals(FalseCondition)) {
                return o==null? TrueCondition : new LogicalCondition(o, true);
            } else {
                return text!=null? new LogicalCondition(o): UnknownCondition;
            }
        }
        
        /// <summary>
        /// Text is ignored, so new LogicalCondition("x", true) equals TrueCondition and Combine
        /// treats it as true.
        /// </summary>
        public override bool Equals(object o) {
            return o is LogicalCondition && value==((LogicalCondition)o).value;
        }
    }
}
