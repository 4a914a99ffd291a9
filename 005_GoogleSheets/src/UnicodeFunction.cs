/*
 * Returns, as text, the numeric code of the first character of its single argument.
 */
namespace GoogleSheets
{
    internal class UnicodeFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='UNICODE(ncharacter_expression)' desc='Returns the integer value defined by the Unicode standard of the first character of the input expression.'><ns prefix=SqlString         name=http://www.vendor.example/formatters/string /><input name='ncharacter_expression' desc='The Unicode character expression.' req=true/><output desc='The integer code as defined by the Unicode standard of the first character.' xs:type='int'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            if (args.Length != 1)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set one parameter.", new object[0]);
            }
            // A null or empty argument yields "0" rather than an error.
            if (string.IsNullOrEmpty(args[0]))
            {
                return string.Concat(0);
            }
            // The cast gives the UTF-16 code unit, so "A" gives "65". A character outside the
            // Basic Multilingual Plane yields its high surrogate, a value from 55296 to 56319, not
            // its full code point.
            return string.Concat((int)args[0][0]);
        }
    }
}
