/*
 * Validates the argument count for the XML flattening function and forwards the work to a shared
 * XPathFlatten evaluator. GetInfoXml returns a fixed descriptor of the signature and parameters.
 * Evaluate splits args into the XML document at index 0 and everything after it.
 */
namespace GoogleSheets
{
    internal class FlattenXmlFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='XML_EXTRACT(xml, xpath [, separator])' desc='Extracts an XML document using the specified XPath to flatten the XML. A comma is used to separate the outputs by default, but this can be changed by specifying the third parameter.'><ns prefix=SqlString         name=http://www.vendor.example/formatters/string /><input name='xml' desc='The XML document to extract.' required='true'/><input name='xpath' desc='The XPath used to select the nodes. The nodes selected will be returned in a token-separated list.' required='true'/><input name='separator' desc='The optional token used to separate the items in the flattened response. If this is not specified, the separator will be a comma.' default=','/><output desc='The result of adding the specified parameter value to the attribute value.' xsi:type='string'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            // Fewer than two arguments means no XPath was given; the separator is optional, so any
            // count of two or more passes this check.
            if (args.Length < 2)
            {
                throw FunctionErrors.CreateException("FLATTENXML", "You must set at least two parameters.", new object[0]);
            }
            // Copies every argument after the first in order, so {xml, "//b", ";"} yields {"//b",
            // ";"} for the evaluator.
            string[] xpathArgs = new string[args.Length - 1];
            for (int i = 1; i < args.Length; i++)
            {
                xpathArgs[i - 1] = args[i];
            }
            return xpathFlatten.Evaluate(args[0], xpathArgs);
        }

        /// <summary>
        /// A single static instance serves every FlattenXmlFunction object.
        /// </summary>
        private static XPathFlatten xpathFlatten = new XPathFlatten();
    }
}
