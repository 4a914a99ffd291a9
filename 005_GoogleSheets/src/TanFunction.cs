/*
 * Parses one numeric argument and returns its tangent as text; arguments beyond the first are
 * ignored.
 */
using System;

namespace GoogleSheets
{
    internal class TanFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='TAN ( float_expression )' desc='Returns the tangent of the input expression.'><ns prefix=SqlMath        name=http://www.vendor.example/formatters/string /><input name='float_expression' desc='The expression of type float.' required='true' /><output desc='The tangent of the input expression.' xs:type='double'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            if (args.Length < 1)
            {
                throw FunctionErrors.CreateException("TAN", "You must set one parameter.", new object[0]);
            }
            // One-element buffer that TryParseDouble fills with the parsed value.
            double[] values = new double[1];
            if (!NumericParser.TryParseDouble(args[0], values))
            {
                NumericParser.ReportInvalidArgument("TAN", args[0]);
            }
            // Math.Tan treats the value as radians, and string.Concat formats the double through
            // its default ToString, so an input of 0 gives "0".
            return string.Concat(Math.Tan(values[0]));
        }
    }
}
