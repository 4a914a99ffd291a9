// Stand-in for the SharePoint client object model (Microsoft.SharePoint.Client), as far as
// 001_DP2010 calls it. The real one batches requests to a SharePoint Online site and sends them
// in ExecuteQuery; no such site can be had here, so this plain stand-in builds the same requests
// and refuses to send them: ExecuteQuery and OpenBinaryDirect throw.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq.Expressions;
using System.Net;
using System.Security;

namespace Microsoft.SharePoint.Client
{
    public class ClientContext : IDisposable
    {
        public ClientContext(string webFullUrl)
        {
            Url = webFullUrl;
            Web = new Web();
        }

        public string Url { get; }
        public ICredentials Credentials { get; set; }
        public Web Web { get; }
        /// <summary>Milliseconds a request may take.</summary>
        public int RequestTimeout { get; set; } = 180000;

        /// <summary>Queues the objects to load with the next ExecuteQuery.</summary>
        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) { }

        /// <summary>Queues a query; its results fill once ExecuteQuery has run.</summary>
        public IEnumerable<T> LoadQuery<T>(IEnumerable<T> clientObjects) => clientObjects;

        /// <summary>Would send the queued requests to the site: no site can be reached here.</summary>
        public void ExecuteQuery() => throw Unreachable(Url);

        internal static Exception Unreachable(string url) =>
            new NotSupportedException("SharePoint Online (" + url + ") can't be reached here: the client object model is a stand-in.");

        public void Dispose() { }
    }

    public class SharePointOnlineCredentials : ICredentials
    {
        readonly string _username;
        readonly SecureString _password;

        public SharePointOnlineCredentials(string username, SecureString password)
        {
            _username = username;
            _password = password;
        }

        public NetworkCredential GetCredential(Uri uri, string authType) => new NetworkCredential(_username, _password);
    }

    public class Web
    {
        public ListCollection Lists { get; } = new ListCollection();
    }

    public class ListCollection : IEnumerable<List>
    {
        readonly List<List> _lists = new List<List>();

        /// <summary>The lists with only the named properties requested.</summary>
        public IEnumerable<List> Include(params Expression<Func<List, object>>[] retrievals) => this;

        public List GetById(Guid id) => new List { Id = id };

        public IEnumerator<List> GetEnumerator() => _lists.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class List
    {
        public Guid Id { get; set; }
        public string Title { get; set; } = "";

        public ListItemCollection GetItems(CamlQuery query) => new ListItemCollection();
    }

    /// <summary>A list query; an empty one asks for every item.</summary>
    public class CamlQuery
    {
        public string ViewXml { get; set; } = "";
    }

    public class ListItemCollection : IEnumerable<ListItem>
    {
        readonly List<ListItem> _items = new List<ListItem>();

        public int Count => _items.Count;
        public ListItem this[int index] => _items[index];

        public IEnumerator<ListItem> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ListItem
    {
        public Dictionary<string, object> FieldValues { get; } = new Dictionary<string, object>();
    }

    public class FieldLookupValue
    {
        public int LookupId { get; set; }
        public string LookupValue { get; set; } = "";
    }

    public class FieldUserValue : FieldLookupValue { }

    public class FieldUrlValue
    {
        public string Url { get; set; } = "";
        public string Description { get; set; } = "";
    }

    public class FileInformation : IDisposable
    {
        public Stream Stream { get; set; }
        public void Dispose() => Stream?.Dispose();
    }

    public class File
    {
        /// <summary>Would download a file by its server-relative URL: no site can be reached here.</summary>
        public static FileInformation OpenBinaryDirect(ClientContext context, string serverRelativeUrl) =>
            throw ClientContext.Unreachable(context.Url + serverRelativeUrl);
    }
}
