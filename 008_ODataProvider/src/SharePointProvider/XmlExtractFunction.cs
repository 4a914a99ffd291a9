/*
 * Evaluates XML_EXTRACT: the first argument is loaded as an XML document, the second is applied as
 * an XPath to its root element, and the inner text of each matching node is collected and passed
 * with the delimiter to CamlHelpers.A for the returned string. The delimiter is a comma unless the
 * call supplies the maximum argument count and CamlHelpers.kn is false for the third.
 */
using System;
using System.Xml;

namespace SharePointProvider {
	internal class XmlExtractFunction : FunctionBase {
		public XmlExtractFunction() : base("XML_EXTRACT", 16, 2, 3) {
		}
		
		override public System.Object Evaluate(System.Object[] objResults) {
			this.G(objResults);
			// A null XML argument is rejected before any conversion.
			if (objResults[0] == null) {
				throw FunctionErrors.b("Function", FunctionErrors.h("The parameter is not a valid value.", new object[0
					]));
			}
			string xml = FunctionBase.X.ToText(objResults[0], null);
			string xpath = FunctionBase.X.ToText(objResults[1], null);
			string separator = "";
			if (objResults.Length >= this.GetMaxArgs()) {
				separator = FunctionBase.X.ToText(objResults[2], null);
			}
			ValueList values = new ValueList();
			string delimiter = ",";
			if (!(CamlHelpers.kn(xpath))) {
				if (!(CamlHelpers.kn(separator))) {
					delimiter = separator;
				}
				try {
					XmlDocument xmldoc = new XmlDocument();
					// With no resolver, external DTDs and entities are not fetched while loading.
					xmldoc.XmlResolver = null;
					xmldoc.LoadXml(xml);
					XmlNode root = xmldoc.DocumentElement;
					XmlNodeList nodes = root.SelectNodes(xpath);
					foreach (XmlNode node in nodes) {
						values.Add(node.InnerText);
					}
				}
				catch (Exception ex) {
					// Parse and XPath errors are rethrown as function errors that include the
					// xpath.
					throw FunctionErrors.b("Function", FunctionErrors.h("{0}  For xpath = {1}.", CamlHelpers.Yk
						(ex), xpath));
				}
			}
			ValueList list = new ValueList();
			list.Add(values);
			string result = CamlHelpers.A(list, delimiter, false);
			return result;
		}
	}
}
