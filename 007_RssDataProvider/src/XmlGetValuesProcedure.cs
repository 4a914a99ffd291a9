/*
 * Reads values from an XML document opened by handle, using map: inputs that pair an output name
 * with an XPath. Repeat elements are expanded into node paths, and each mapped XPath is evaluated
 * relative to every path. In ITEM mode each path produces its own output row. In any other mode
 * values are stored by path index and a single row is pushed at the end.
 */
namespace RssDataProvider
{
    using System;

    internal class XmlGetValuesProcedure : IOperation
    {
        public string GetDescription() => "<mirorel:info desc='Get values from an XML document.'><input name='uri' desc='An XML file URI. ' /><input name='handle' desc='The handle of the specified XML reader.' /><input name='map:*' desc='This set of inputs contains one or more mappings of an attribute name and an XPath that specifies the value or values to retrieve from the XML document. For example, the attribute name map:item that has a value of /rss/channel/item will push an attribute named item with the value or values of the items returned from the XPath.' required='true'/><input name='repeatelement#' desc='The XPath to an element that is repeated in the document (for example, /rss/channel/item).'/><input name='repeatmode' desc='The push mode.' values='ITEM,ARRAY' def='ITEM'/><output name='*' desc='The elements and the attributes found within each item element.' /></mirorel:info>";

        public void Execute(ConfigSource p0)
        {
            XmlReaderHandle xmlOps = XmlHandles.GetReader(p0, p0.Get("handle"));
            ColumnMap d = StringUtil2.GetPrefixedValues(p0.GetSettings(), "map:*");

            StringList<string> recurseItems = new StringList<string>();
            // Each repeatelement input expands to the nodes it selects, recursing when
            // recursenodes is true; an empty one adds an empty base, so the mappings are evaluated
            // as given.
            for (int repeatelementIndex = 0; repeatelementIndex < p0.Count("repeatelement");
                repeatelementIndex++)
            {
                bool recurse = StringUtil2.ParseBoolean(p0.Get("recursenodes"), false);
                string repeatelementItem = StringUtil2.IfEmpty(p0.GetAt("repeatelement", repeatelementIndex), "");
                if (StringUtil2.IsNullOrEmpty(repeatelementItem))
                {
                    recurseItems.Add("");
                }
                else
                {
                    recurseItems.AddRange(XPathHelper.SelectNodes(xmlOps, repeatelementItem, recurse));
                }
            }
            // With no repeatelement inputs there is a single empty base, so each mapping is
            // evaluated once.
            if (p0.Count("repeatelement") == 0)
            {
                recurseItems.Add("");
            }

            // An empty repeatmode counts as ITEM; any other value, compared ignoring case, selects
            // array mode.
            bool isContinuous = StringUtil2.EqualsIgnoreCase(StringUtil2.IfEmpty(p0.Get("repeatmode"), "ITEM"), "ITEM");

            for (int i = 0; i < recurseItems.Size(); i++)
            {
                string repeatelementPart = recurseItems.Lookup(i);
                // A non-empty base gets a trailing /, so base a/b with mapping title gives
                // a/b/title.
                if (!(StringUtil2.IsNullOrEmpty(repeatelementPart) || repeatelementPart.EndsWith("/")))
                {
                    repeatelementPart += "/";
                }
                DictionaryCursor it = d.GetCursor();
                while (it.CanRead())
                {
                    string publishName = (string)it.GetCurrent();
                    string mapPath = (string)d.GetValue(publishName);
                    string thisNode = XmlHandles.SelectXPath(xmlOps, repeatelementPart + mapPath);

                    // ITEM mode skips XPaths that found nothing; array mode stores an empty string
                    // at index i, so positions stay aligned across output names.
                    if (isContinuous)
                    {
                        if (thisNode != null)
                        {
                            p0.Add(publishName, thisNode);
                        }
                    }
                    else
                    {
                        p0.SetAt(publishName, thisNode == null ? "" : thisNode, i);
                    }
                }
                if (isContinuous)
                {
                    p0.PushRow();
                }
            }
            if (!isContinuous)
            {
                p0.PushRow();
            }
        }
    }
}
