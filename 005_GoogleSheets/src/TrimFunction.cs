/*
 * Checks for exactly one argument and hands it to a static TextEvaluator, shared by all
 * TrimFunction instances, which produces the result.
 */
namespace GoogleSheets
{
    internal class TrimFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='TRIM(character_expression)' desc='Returns the character expression with leading and trailing blanks removed.'><ns prefix=SqlString         name=http://www.vendor.example/formatters/string /><input name='character_expression' desc='The character expression.' req='true'/><output desc='The character expression with leading and trailing blanks removed.'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            if (args.Length != 1)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set one parameter.", new object[0]);
            }
            // The evaluator gets the value with an empty option array; a null argument is passed
            // on without a check here.
            return trimEvaluator.Evaluate(args[0], new string[0]);
        }

        private static TextEvaluator trimEvaluator = new TextEvaluator();
    }
}
