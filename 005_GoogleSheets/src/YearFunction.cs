/*
 * Checks for exactly one argument and passes the date text to a static DateEvaluator shared by all
 * YearFunction instances.
 */
namespace GoogleSheets
{
    internal class YearFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='YEAR(date)' desc='Returns the integer that specifies the year of the specified date.'><ns prefix=SqlDate         name=http://www.vendor.example/formatters/string /><input name='date' desc='The datetime string.' req=true/><output desc='The integer that specifies the year of the specified date.' xs:type='int'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            if (args.Length != 1)
            {
                throw FunctionErrors.CreateException("YEAR", "You must set one parameter.", new object[0]);
            }
            // The value goes out with an empty option array; reading the year from it is left
            // entirely to DateEvaluator.
            return yearEvaluator.Evaluate(args[0], new string[0]);
        }

        private static DateEvaluator yearEvaluator = new DateEvaluator();
    }
}
