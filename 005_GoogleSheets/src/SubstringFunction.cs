/*
 * Returns part of a string from a one-based start position and a character count, and passes a
 * null input through as null. A bad start is clamped rather than rejected, while an unparsable or
 * negative length raises an error. The final cut is delegated to StringHelper.Substring.
 */
using System;

namespace GoogleSheets
{
    internal class SubstringFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='SUBSTRING(expression,integer_start,integer_length)' desc='Returns the part of the string with the specified length; starts at the specified index.'><ns prefix=SqlString         name=http://www.vendor.example/formatters/string /><input name='expression' desc='The character string.' req='true' /><input name='start' desc='The positive integer that specifies the start index of characters to return.' req='true'/><input name='length' desc='The positive integer that specifies how many characters will be returned.' req='true'/><output desc='The part of the string.'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            if (args == null || args.Length != 3)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set three parameters.", new object[0]);
            }
            if (args[0] == null)
            {
                return null;
            }
            string value = args[0];
            int start = -1;
            try
            {
                // Converts the one-based start to zero-based. If parsing fails, start stays -1;
                // that and a start of "0" or below are both clamped to 0 next.
                start = int.Parse(args[1]) - 1;
            }
            catch (Exception)
            {
            }
            if (start < 0)
            {
                start = 0;
            }
            // A start past the last character returns an empty string before the length is parsed,
            // so a bad length goes unreported in that case.
            if (start >= value.Length)
            {
                return "";
            }
            int length = -1;
            try
            {
                length = int.Parse(args[2]);
            }
            catch (Exception)
            {
            }
            if (length < 0)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must specify a positive number for the length.", new object[0]);
            }
            // The third argument is start plus length, capped at the string length. For "abcdef"
            // with start "2" and length "3", the call gets 1 and min(6, 4) = 4.
            return StringHelper.Substring(value, start, Math.Min(value.Length, start + length));
        }
    }
}
