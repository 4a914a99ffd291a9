/*
 * Returns its first argument unchanged, or an empty string when no arguments are given.
 */
namespace GoogleSheets
{
    internal class ToStringFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='TOSTRING(string_value1)' desc='Converts the value of this instance to its equivalent string representation.'><ns prefix=SqlString         name=http://www.vendor.example/formatters/string /><input name='string_value1' desc='The string to be converted.' req=true/><output desc='The string value.' /></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            string result;
            // There is no count check here: extra arguments are ignored, and a null first argument
            // is returned as null.
            if (args == null || args.Length <= 0)
            {
                result = "";
            }
            else
            {
                result = args[0];
            }
            return result;
        }
    }
}
