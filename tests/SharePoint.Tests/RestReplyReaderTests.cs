/*
 * Feeds fixed replies to three readers and checks what each one keeps. SoapResponseParser passes
 * each parsed JSON entry to an IParseListener, here one that only collects them. TablesFeedReader
 * takes a feed as characters and keeps part of it as a sample. ODataMetadataParser takes $metadata
 * characters and, after FinalizeModel, exposes the model through GetMetadata.
 */
using System.Collections.Generic;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The SharePoint REST reply reader (SoapResponseParser), which hands each entry of a JSON
    /// reply to its listener, the service document reader (TablesFeedReader), which keeps the
    /// start of a feed as a sample, and the $metadata reader (ODataMetadataParser).
    /// </summary>
    public class RestReplyReaderTests
    {
        /// <summary>
        /// Collects entries in arrival order, so Items[0] is the first entry the parser handed
        /// over.
        /// </summary>
        private sealed class Entries : IParseListener
        {
            public readonly List<ParsedEntry> Items = new List<ParsedEntry>();

            public void tH(ParsedEntry entry) { Items.Add(entry); }
        }

        [Fact]
        public void APropertyHoldingAPlainObjectBecomesANestedEntry()
        {
            Entries entries = new Entries();
            SoapResponseParser parser = new SoapResponseParser(entries, false);
            // The whole reply goes in one Write. The single entry under d.results has a plain
            // object as its UserId value.
            parser.Write("{\"d\":{\"results\":[{\"Title\":\"Ann\",\"UserId\":{\"NameId\":\"7\",\"NameIdIssuer\":\"urn:office:idp:activedirectory\"}}]}}");

            ParsedEntry entry = Assert.Single(entries.Items);
            // Property names keep the JSON order, and values line up with names by index.
            Assert.Equal(new object[] { "Title", "UserId" }, entry.propertyNames.ToArray());
            Assert.Equal("Ann", entry.propertyValues[0]);
            ParsedEntry userId = Assert.IsType<ParsedEntry>(entry.propertyValues[1]);
            Assert.Equal(new object[] { "NameId", "NameIdIssuer" }, userId.propertyNames.ToArray());
            Assert.Equal(new object[] { "7", "urn:office:idp:activedirectory" }, userId.propertyValues.ToArray());
        }

        [Fact]
        public void AnErrorReplyReadAtTopLevelGivesTheErrorAndNoEntry()
        {
            Entries entries = new Entries();
            SoapResponseParser parser = new SoapResponseParser(entries, true);
            // An error object in place of d yields no entry, and the error is kept on the parser.
            parser.Write("{\"error\":{\"code\":\"-2130575276, Microsoft.SharePoint.SPException\",\"message\":{\"lang\":\"en-US\",\"value\":\"The user does not exist.\"}}}");

            Assert.Empty(entries.Items);
            Assert.NotNull(parser.GetError());
        }

        [Fact]
        public void AFeedThatArrivesInOneChunkIsKeptAsTheSample()
        {
            TablesFeedReader reader = new TablesFeedReader(new CommandArguments());
            reader.SetContentType("application/atom+xml");
            char[] feed = "<feed><title>Tasks</title><entry><title>Write</title></entry><entry><title>Read</title></entry></feed>".ToCharArray();
            // The whole feed arrives in a single Write call.
            reader.Write(feed, 0, feed.Length);

            Assert.True(reader.IsDone());
            // The kept markup runs from the feed start through the end of the first entry; the
            // second entry is not part of it.
            Assert.Equal("<feed><title>Tasks</title><entry><title>Write</title></entry>", reader.GetFeedMarkup());
        }

        [Fact]
        public void MetadataReadWithoutFunctionsKeepsNoAction()
        {
            BuilderState input = new BuilderState();
            input.PutValue("url", "http://127.0.0.1/sites/test/_api/");
            ODataMetadataParser parser = new ODataMetadataParser(new CommandArguments(input));
            char[] metadata = ("<edmx:Edmx Version=\"4.0\" xmlns:edmx=\"http://docs.oasis-open.org/odata/ns/edmx\"><edmx:DataServices><Schema Namespace=\"SP\" xmlns=\"http://docs.oasis-open.org/odata/ns/edm\">"
                + "<Action Name=\"Recycle\" IsBound=\"true\"><Parameter Name=\"this\" Type=\"SP.List\" /></Action></Schema></edmx:DataServices></edmx:Edmx>").ToCharArray();
            // FinalizeModel is called after all the characters and before GetMetadata is read.
            parser.HandleCharacters(metadata, 0, metadata.Length);
            parser.FinalizeModel();

            // The schema holds only a bound Action, and the single metadata item comes out with an
            // empty Functions collection.
            Assert.Empty(Assert.Single(parser.GetMetadata().Items).Functions);
        }
    }
}
