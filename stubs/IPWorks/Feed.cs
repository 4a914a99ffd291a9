// Stand-in for the RSS and Atom client components (nsoftware.IPWorksSSL Rsss and Atoms), as far
// as 001_DP2010 calls them: GetFeed fetches and parses a feed, Items/Entries hold what it read,
// GetProperty reads one value by a path such as "item[1]/media:content@url".
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml.Linq;

namespace nsoftware.IPWorksSSL
{
    /// <summary>The part the RSS and Atom components share: the parsed document and GetProperty.</summary>
    public abstract class FeedReader : Transport
    {
        protected FeedReader() { }
        protected FeedReader(IContainer container) : base(container) { }

        /// <summary>The element paths start from: the RSS channel or the Atom feed.</summary>
        protected XElement Root { get; set; }

        protected XElement Load(string url)
        {
            Root = null;
            return XDocument.Parse(Fetch(url, "application/rss+xml, application/atom+xml, application/xml, text/xml, */*")).Root;
        }

        /// <summary>
        /// Reads the element or attribute that a path names, relative to the channel (RSS) or feed
        /// (Atom): steps "prefix:name[n]" (n counts from 1) joined by "/", an optional "@attribute"
        /// at the end. A path that names nothing throws.
        /// </summary>
        public string GetProperty(string propertyPath)
        {
            if (Root == null) throw new InvalidOperationException("No feed has been read.");
            string attribute = null;
            int at = propertyPath.LastIndexOf('@');
            if (at >= 0) { attribute = propertyPath.Substring(at + 1); propertyPath = propertyPath.Substring(0, at); }
            XElement current = Root;
            foreach (string step in propertyPath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string name = step;
                int index = 1;
                int bracket = step.IndexOf('[');
                if (bracket >= 0)
                {
                    index = int.Parse(step.Substring(bracket + 1, step.IndexOf(']') - bracket - 1));
                    name = step.Substring(0, bracket);
                }
                XName xname = Resolve(current, name);
                current = current.Elements(xname).Skip(index - 1).FirstOrDefault()
                    ?? throw new ArgumentException("No element " + step + " in the feed.");
            }
            if (attribute == null) return current.Value;
            XAttribute found = current.Attribute(Resolve(current, attribute, true))
                ?? throw new ArgumentException("No attribute " + attribute + " on " + current.Name.LocalName + ".");
            return found.Value;
        }

        static XName Resolve(XElement context, string name, bool isAttribute = false)
        {
            int colon = name.IndexOf(':');
            if (colon < 0) return isAttribute ? XName.Get(name) : context.GetDefaultNamespace() + name;
            XNamespace ns = context.GetNamespaceOfPrefix(name.Substring(0, colon))
                ?? throw new ArgumentException("Unknown prefix " + name.Substring(0, colon) + ".");
            return ns + name.Substring(colon + 1);
        }

        protected static string Text(XElement parent, XName name) => parent.Element(name)?.Value ?? "";
        protected static string Attr(XElement element, string name) => element?.Attribute(name)?.Value ?? "";
    }

    /// <summary>One item of an RSS channel.</summary>
    public class RSSItem
    {
        public string Author { get; set; } = "";
        public string Category { get; set; } = "";
        public string CategoryDomain { get; set; } = "";
        public string Comments { get; set; } = "";
        public string Description { get; set; } = "";
        public string EnclosureUrl { get; set; } = "";
        public string ItemXML { get; set; } = "";
        public string Link { get; set; } = "";
        public string PubDate { get; set; } = "";
        public string Source { get; set; } = "";
        public string SourceURL { get; set; } = "";
        public string Title { get; set; } = "";
    }

    /// <summary>RSS client: reads an RSS 2.0 (or 0.9x) channel and its items.</summary>
    public class Rsss : FeedReader
    {
        static readonly XNamespace Dc = "http://purl.org/dc/elements/1.1/";

        public Rsss() { }
        public Rsss(IContainer container) : base(container) { }

        public List<RSSItem> Items { get; } = new List<RSSItem>();

        /// <summary>Fetches and parses the feed. An Atom document is refused with a message naming Atom.</summary>
        public void GetFeed(string url)
        {
            Items.Clear();
            XElement doc = Load(url);
            if (doc.Name == Atoms.Atom + "feed")
                throw new FormatException("The document is an Atom feed, not RSS: read it with the Atom component.");
            XElement channel = doc.Name.LocalName == "rss" ? doc.Element("channel") : null;
            if (channel == null) throw new FormatException("The document is not an RSS feed (no rss/channel element).");
            Root = channel;
            foreach (XElement item in channel.Elements("item"))
            {
                XElement category = item.Element("category");
                XElement source = item.Element("source");
                string author = Text(item, "author");
                Items.Add(new RSSItem
                {
                    Author = author != "" ? author : Text(item, Dc + "creator"),
                    Category = category?.Value ?? "",
                    CategoryDomain = Attr(category, "domain"),
                    Comments = Text(item, "comments"),
                    Description = Text(item, "description"),
                    EnclosureUrl = Attr(item.Element("enclosure"), "url"),
                    ItemXML = item.ToString(SaveOptions.DisableFormatting),
                    Link = Text(item, "link"),
                    PubDate = Text(item, "pubDate"),
                    Source = source?.Value ?? "",
                    SourceURL = Attr(source, "url"),
                    Title = Text(item, "title"),
                });
            }
        }
    }

    /// <summary>One entry of an Atom feed.</summary>
    public class AtomEntry
    {
        public string AuthorName { get; set; } = "";
        public string CategoryLabel { get; set; } = "";
        public string CategoryTerm { get; set; } = "";
        public string LinkHref { get; set; } = "";
        public string Published { get; set; } = "";
        public string Source { get; set; } = "";
        public string Title { get; set; } = "";
    }

    /// <summary>Atom client: reads an Atom 1.0 feed and its entries.</summary>
    public class Atoms : FeedReader
    {
        internal static readonly XNamespace Atom = "http://www.w3.org/2005/Atom";

        public Atoms() { }
        public Atoms(IContainer container) : base(container) { }

        public List<AtomEntry> Entries { get; } = new List<AtomEntry>();

        /// <summary>Fetches and parses the feed; a document that is no Atom feed is refused.</summary>
        public void GetFeed(string url)
        {
            Entries.Clear();
            XElement feed = Load(url);
            if (feed.Name != Atom + "feed") throw new FormatException("The document is not an Atom feed.");
            Root = feed;
            foreach (XElement entry in feed.Elements(Atom + "entry"))
            {
                XElement category = entry.Element(Atom + "category");
                XElement link = entry.Elements(Atom + "link").FirstOrDefault(l => Attr(l, "rel") == "" || Attr(l, "rel") == "alternate")
                                ?? entry.Element(Atom + "link");
                XElement source = entry.Element(Atom + "source");
                string published = Text(entry, Atom + "published");
                Entries.Add(new AtomEntry
                {
                    AuthorName = entry.Element(Atom + "author")?.Element(Atom + "name")?.Value ?? "",
                    CategoryLabel = Attr(category, "label"),
                    CategoryTerm = Attr(category, "term"),
                    LinkHref = Attr(link, "href"),
                    Published = published != "" ? published : Text(entry, Atom + "updated"),
                    Source = source == null ? "" : Text(source, Atom + "title"),
                    Title = Text(entry, Atom + "title"),
                });
            }
        }
    }
}
