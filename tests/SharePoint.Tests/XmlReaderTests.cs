/*
 * Exercises the XML item reader. Before input is fed, a column map is set up from element paths
 * (with @ marking an attribute) to column names, together with a root path that marks the
 * repeating element. GetItems then returns one item for each element at the root path. The tests
 * cover attribute and text columns, wrapper elements kept as one fragment cell in XML or JSON
 * form, a predicate path whose value holds a colon, and the Atom reader's next link.
 */
using System.Collections.Generic;
using EvdeFen.Sql;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The XML item reader: the parser (MetadataReader) hands its element, attribute and text
    /// events to the reader, which makes an item of each repeating element.
    /// </summary>
    public class XmlReaderTests
    {
        /// <summary>
        /// The rs: and z: prefixes do not appear in the mapped paths below, yet the rows still
        /// match. The Note text mixes an entity with a CDATA section, which must be joined into one
        /// value. The second row has no body.
        /// </summary>
        private const string ListItems =
            "<listitems xmlns:rs=\"urn:schemas-microsoft-com:rowset\" xmlns:z=\"#RowsetSchema\">" +
            "<rs:data ItemCount=\"2\">" +
            "<z:row ows_ID=\"1\" ows_Title=\"Write\"><Note>first &amp;<![CDATA[ <only>]]></Note></z:row>" +
            "<z:row ows_ID=\"2\" ows_Title=\"Read\"/>" +
            "</rs:data></listitems>";

        [Fact]
        public void EachRepeatingElementBecomesAnItemOfItsMappedAttributesAndText()
        {
            NameValueStore columns = new NameValueStore();
            columns["/listitems/data/row@ows_ID"] = "ID";
            columns["/listitems/data/row@ows_Title"] = "Title";
            columns["/listitems/data/row/Note"] = "Note";
            XmlItemReader reader = new XmlItemReader(new CommandArguments());
            reader.SetRootPath(columns, "/listitems/data/row", false);
            reader.FeedString(ListItems);

            // Two z:row elements give two items. The second has no Note element, so only its ID
            // and Title are checked.
            List<BuilderState> items = reader.GetItems();
            Assert.Equal(2, items.Count);
            // The &amp; entity decodes to & and the CDATA content is kept literally, so the two
            // parts join into "first & <only>".
            Assert.Equal(new[] { "1", "Write", "first & <only>" }, new[] { items[0].GetValue("ID"), items[0].GetValue("Title"), items[0].GetValue("Note") });
            Assert.Equal(new[] { "2", "Read" }, new[] { items[1].GetValue("ID"), items[1].GetValue("Title") });
        }

        [Theory]
        [InlineData("xml", "<author id=\"7\"><name>Ann</name><email>a@x</email><email>b@x</email></author>")]
        [InlineData("json", "{\"author\":{\"name\":\"Ann\",\"email\":[\"a@x\",\"b@x\"]}}")]
        public void AWrappedElementBecomesOneCellHoldingItsFragment(string format, string fragment)
        {
            NameValueStore wrappers = new NameValueStore();
            wrappers["/feed/entry/author"] = "Author";
            NameValueStore columns = new NameValueStore();
            columns["/feed/entry/title"] = "Title";
            XmlItemReader reader = new XmlItemReader(new CommandArguments());
            // The wrapper map is set before feeding, like the column map; the author subtree then
            // fills a single Author cell instead of being split into columns.
            reader.SetWrapperNames(wrappers);
            // The format decides how the wrapped fragment is written: xml keeps the markup as
            // given, while json turns the repeated email elements into an array and leaves out the
            // id attribute.
            reader.SetNameCase(format);
            reader.SetRootPath(columns, "/feed/entry", false);
            reader.FeedString("<feed><entry><title>T1</title><author id=\"7\"><name>Ann</name><email>a@x</email><email>b@x</email></author></entry></feed>");

            BuilderState item = Assert.Single(reader.GetItems());
            Assert.Equal("T1", item.GetValue("Title"));
            Assert.Equal(fragment, item.GetValue("Author"));
        }

        [Fact]
        public void AColumnPathWhosePredicateValueHasAColonMapsTheElement()
        {
            NameValueStore columns = new NameValueStore();
            // The colon inside the predicate value must not split the path. The element matches
            // because its zone attribute equals the whole value UTC+01:00.
            columns["/items/item/time[@zone=UTC+01:00]"] = "Local";
            XmlItemReader reader = new XmlItemReader(new CommandArguments());
            reader.SetRootPath(columns, "/items/item", false);
            reader.FeedString("<items><item><time zone=\"UTC+01:00\">10:30</time></item></items>");

            Assert.Equal("10:30", Assert.Single(reader.GetItems()).GetValue("Local"));
        }

        [Fact]
        public void AnAtomFeedKeepsItsNextLink()
        {
            AtomFeedReader reader = new AtomFeedReader(new CommandArguments());
            reader.SetRootPath(new NameValueStore(), "/feed/entry", true);
            reader.FeedString("<feed xmlns=\"http://www.w3.org/2005/Atom\"><entry><title>Tasks</title></entry>" +
                "<link rel=\"next\" href=\"http://127.0.0.1/_api/web/lists?$skiptoken=2\"/></feed>");

            // The rel=next link sits at feed level, outside any entry, so it is exposed as
            // NextLink instead of becoming part of an item.
            Assert.Equal("http://127.0.0.1/_api/web/lists?$skiptoken=2", reader.NextLink);
            // The column map is empty, yet the entry's title still comes back under the element's
            // own name, title.
            Assert.Equal("Tasks", Assert.Single(reader.GetItems()).GetValue("title"));
        }
    }
}
