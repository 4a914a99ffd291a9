/*
 * Holds the feed-level values for a response. Each string defaults to empty and Attributes to an
 * empty store, so a new instance can be read without null checks.
 */
using System.Security.Cryptography;
namespace ODataProvider
{
    internal sealed class FeedMetadata
    {
        public string Title = "";
        public string Description = "";
        public string Link = "";
        public string Author = "";
        public string Language = "";
        public string Copyright = "";
        public string Category = "";
        public string Generator = "";
        public string Prefix = "";
        public string NamespaceUri = "";
        public string FileName = "";
        public string ContentType = "";
        public NameValueStore Attributes = new NameValueStore();

        public FeedMetadata()
        {
        }
    }
}
