/*
 * Converts its single argument to uppercase and passes null through as null.
 */
using System;

namespace GoogleSheets
{
    internal class UpperFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='UPPER ( character_expression )' desc='Returns the character expression with lowercase character data converted to uppercase.'><ns prefix=SqlString         name=http://www.vendor.example/formatters/string /><input name='character_expression' desc='The character expression.' required='true' /><output desc='The string in uppercase.'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            // Exactly one argument is required; the error names the function as "upper".
            if (args.Length != 1)
            {
                throw FunctionErrors.CreateException("upper", "You must set one parameter.", new object[0]);
            }
            if (args[0] == null)
            {
                return null;
            }
            // ToUpper with no argument uses the current culture, so results can differ by locale;
            // under Turkish culture "i" becomes "İ" rather than "I".
            return args[0].ToUpper();
        }
    }
}
