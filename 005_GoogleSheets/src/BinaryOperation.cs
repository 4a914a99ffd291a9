/*
 * Applies one binary operator to two child expression nodes, picked by an integer code whose tens
 * digit is its precedence group. Evaluate computes the right child before the left. When t holds
 * for both results they go through K to EvaluateNumeric. Otherwise, only if O() holds, each side
 * becomes text (through K and ErrorContext.fa when t holds, ToString when not) for EvaluateText.
 * Comparisons and logical operators yield 1 or 0, and any operator without a case on the chosen
 * path yields "#Error!".
 */
using System;
using System.Text.RegularExpressions;

namespace GoogleSheets {
  internal sealed class BinaryOperation : ExpressionNode {

    /// <summary>
    /// The tens digit is the precedence group read by GetPrecedence and the units digit separates
    /// operators within a group, so comparisons (51–54) and equality tests (61–64) rank apart.
    /// </summary>
    private const int OpPower = 21;
    private const int OpMultiply = 31;
    private const int OpDivide = 32;
    private const int OpModulo = 33;
    private const int OpIntegerDivide = 34;
    private const int OpAdd = 41;
    private const int OpSubtract = 42;
    private const int OpLess = 51;
    private const int OpLessOrEqual = 52;
    private const int OpGreaterOrEqual = 53;
    private const int OpGreater = 54;
    private const int OpEqual = 61;
    private const int OpNotEqual = 62;
    private const int OpLike = 63;
    private const int OpMatches = 64;
    private const int OpBitAnd = 71;
    private const int OpBitXor = 81;
    private const int OpBitOr = 91;
    private const int OpAnd = 101;
    private const int OpOr = 111;

    private int operatorCode;
    private ExpressionNode right;
    private ExpressionNode left;

    /// <summary>
    /// The right operand precedes the left in this signature; swapping them reverses subtraction,
    /// division, comparisons and the regex match.
    /// </summary>
    public BinaryOperation(int operatorCode, ExpressionNode right, ExpressionNode left, int position)
      : base(position) {
      this.right = right;
      this.left = left;
      this.operatorCode = operatorCode;
    }

    protected internal override object Evaluate(string[] args) {
      // For LIKE and MATCHES, bit 2 of b is set on both children before either is evaluated, so it
      // is already in place during their evaluation.
      if (operatorCode == OpLike || operatorCode == OpMatches) {
        right.b |= 2;
        left.b |= 2;
      }

      object rightValue = right.Evaluate(args);
      object leftValue = left.Evaluate(args);

      if (ExpressionNode.t(rightValue) && ExpressionNode.t(leftValue)) {
        return EvaluateNumeric(ExpressionNode.K(rightValue), ExpressionNode.K(leftValue));
      }

      // When t fails for either value, the operation goes on only if O() holds; otherwise the
      // whole result is "#Error!".
      if (!O()) {
        return "#Error!";
      }

      return EvaluateText(
        ExpressionNode.t(rightValue) ? ErrorContext.fa(ExpressionNode.K(rightValue)) : rightValue.ToString(),
        ExpressionNode.t(leftValue) ? ErrorContext.fa(ExpressionNode.K(leftValue)) : leftValue.ToString());
    }

    private object EvaluateText(string rightText, string leftText) {
      switch (operatorCode) {
        case OpAdd:
          return leftText + rightText;
        case OpLess:
          // Ordering uses string.CompareTo, which is culture-sensitive, while OpEqual and
          // OpNotEqual use exact string equality; "abc" against "abd" gives 1 for less-than.
          return leftText.CompareTo(rightText) < 0 ? 1 : 0;
        case OpLessOrEqual:
          return leftText.CompareTo(rightText) > 0 ? 0 : 1;
        case OpGreaterOrEqual:
          return leftText.CompareTo(rightText) < 0 ? 0 : 1;
        case OpGreater:
          return leftText.CompareTo(rightText) > 0 ? 1 : 0;
        case OpEqual:
          return leftText.Equals(rightText) ? 1 : 0;
        case OpNotEqual:
          return leftText.Equals(rightText) ? 0 : 1;
        case OpLike:
          return LikeMatcher.C(leftText, rightText) ? 1 : 0;
        case OpMatches:
          // The right text is the pattern and the left the input; a match anywhere counts, so "b"
          // matches "abc" unless anchored.
          return new Regex(rightText).Match(leftText).Success ? 1 : 0;
        case OpAnd:
          try {
            // Each side is read as a boolean through ToBool. If that throws, a side counts as false
            // when fY says it is empty.
            return (!ErrorContext.ToBool(leftText, false) || !ErrorContext.ToBool(rightText, false)) ? 0 : 1;
          } catch (Exception) {
            return (ErrorContext.fY(leftText) || ErrorContext.fY(rightText)) ? 0 : 1;
          }
        case OpOr:
          try {
            return (!ErrorContext.ToBool(leftText, false) && !ErrorContext.ToBool(rightText, false)) ? 0 : 1;
          } catch (Exception) {
            return (ErrorContext.fY(leftText) && ErrorContext.fY(rightText)) ? 0 : 1;
          }
        default:
          return "#Error!";
      }
    }

    private object EvaluateNumeric(double rightNumber, double leftNumber) {
      switch (operatorCode) {
        case OpPower:
          return Math.Pow(leftNumber, rightNumber);
        case OpMultiply:
          return leftNumber * rightNumber;
        case OpDivide:
          return leftNumber / rightNumber;
        case OpModulo:
          return leftNumber % rightNumber;
        case OpIntegerDivide:
          // The int cast truncates toward zero: 7 and 2 give 3.5 and then 3, -7 and 2 give -3.
          return (int)(leftNumber / rightNumber);
        case OpAdd:
          return leftNumber + rightNumber;
        case OpSubtract:
          return leftNumber - rightNumber;
        case OpLess:
          return leftNumber < rightNumber ? 1 : 0;
        case OpLessOrEqual:
          return leftNumber <= rightNumber ? 1 : 0;
        case OpGreaterOrEqual:
          return leftNumber >= rightNumber ? 1 : 0;
        case OpGreater:
          return leftNumber > rightNumber ? 1 : 0;
        case OpEqual:
          return leftNumber == rightNumber ? 1 : 0;
        case OpNotEqual:
          return leftNumber == rightNumber ? 0 : 1;
        case OpBitAnd:
          // Both sides are truncated to int first, so 6.9 and 3 give 6 & 3 = 2.
          return (int)leftNumber & (int)rightNumber;
        case OpBitXor:
          return (int)leftNumber ^ (int)rightNumber;
        case OpBitOr:
          return (int)leftNumber | (int)rightNumber;
        case OpAnd:
          // Only a value above zero is true; zero, negatives and NaN are false because the test is
          // !(x > 0).
          return (!(leftNumber > 0d) || !(rightNumber > 0d)) ? 0 : 1;
        case OpOr:
          return (!(leftNumber > 0d) && !(rightNumber > 0d)) ? 0 : 1;
        default:
          return "#Error!";
      }
    }

    public override int GetPrecedence() {
      // Integer division keeps the tens digit: 31 and 34 both give 3, 41 gives 4, 111 gives 11.
      return operatorCode / 10;
    }
  }
}
