// Stand-in for the OData client component (nsoftware.IPWorksSSL Odatas), as far as 001_DP2010
// calls it: GetSchema reads the service's $metadata (entity sets and their properties),
// QueryService reads the entries of ResourcePath (Atom/XML or JSON answer).
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using System.Xml.Linq;

namespace nsoftware.IPWorksSSL
{
    /// <summary>
    /// Only Basic and NTLM exist in this stub, while the real component also offers other schemes
    /// such as Digest; Basic builds its header here from User and Password.
    /// </summary>
    public enum OdatasAuthSchemes { authBasic = 0, authNtlm = 4 }

    /// <summary>An entity set of the service's schema.</summary>
    public class ODataSchemaEntity
    {
        public string Name { get; set; } = "";
        internal List<ODataSchemaProperty> Properties { get; } = new List<ODataSchemaProperty>();
    }

    /// <summary>A property of an entity type; Attributes holds its schema attributes as Name="Value" pairs.</summary>
    public class ODataSchemaProperty
    {
        public string Name { get; set; } = "";
        public string Attributes { get; set; } = "";
    }

    /// <summary>One property of an entry as the service returned it.</summary>
    public class ODataEntryProperty
    {
        public string Name { get; set; } = "";
        public string Value { get; set; } = "";
    }

    public class Odatas : Transport
    {
        static readonly XNamespace Atom = "http://www.w3.org/2005/Atom";

        readonly List<ODataSchemaEntity> _entities = new List<ODataSchemaEntity>();
        readonly List<List<ODataEntryProperty>> _entries = new List<List<ODataEntryProperty>>();

        public Odatas() { }
        public Odatas(IContainer container) : base(container) { }

        public string ServiceRootURI { get; set; } = "";
        public string ResourcePath { get; set; } = "";
        public OdatasAuthSchemes AuthScheme { get; set; } = OdatasAuthSchemes.authBasic;

        public int SchemaEntityCount => _entities.Count;
        public int SchemaEntityIndex { get; set; }
        public ODataSchemaEntity SchemaEntity => _entities[SchemaEntityIndex];
        public int SchemaPropertyIndex { get; set; }
        public ODataSchemaProperty SchemaProperty => SchemaEntity.Properties[SchemaPropertyIndex];

        public int EntryCount => _entries.Count;
        public int EntryIndex { get; set; }
        /// <summary>The properties of the entry at EntryIndex (none when nothing was read).</summary>
        public List<ODataEntryProperty> EntryProperties =>
            EntryIndex >= 0 && EntryIndex < _entries.Count ? _entries[EntryIndex] : new List<ODataEntryProperty>();

        string Url(string path) => ServiceRootURI.TrimEnd('/') + "/" + path.TrimStart('/');

        protected override void Authorize(HttpWebRequest request)
        {
            if (string.IsNullOrEmpty(User)) return;
            if (AuthScheme == OdatasAuthSchemes.authNtlm)
            {
                var cache = new CredentialCache();
                cache.Add(request.RequestUri, "NTLM", new NetworkCredential(User, Password));
                request.Credentials = cache;
            }
            else
                request.Headers[HttpRequestHeader.Authorization] =
                    "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(User + ":" + Password));
        }

        /// <summary>Reads $metadata: every entity set with the properties of its entity type.</summary>
        public void GetSchema()
        {
            _entities.Clear();
            XDocument metadata = XDocument.Parse(Fetch(Url("$metadata"), "application/xml"));
            var types = new Dictionary<string, XElement>(StringComparer.Ordinal);
            foreach (XElement schema in metadata.Descendants().Where(e => e.Name.LocalName == "Schema"))
                foreach (XElement type in schema.Elements().Where(e => e.Name.LocalName == "EntityType"))
                {
                    string name = (string)type.Attribute("Name");
                    types[(string)schema.Attribute("Namespace") + "." + name] = type;
                    if (schema.Attribute("Alias") != null) types[(string)schema.Attribute("Alias") + "." + name] = type;
                }
            foreach (XElement set in metadata.Descendants().Where(e => e.Name.LocalName == "EntitySet"))
            {
                var entity = new ODataSchemaEntity { Name = (string)set.Attribute("Name") };
                if (types.TryGetValue((string)set.Attribute("EntityType") ?? "", out XElement type))
                    foreach (XElement property in type.Elements().Where(e => e.Name.LocalName == "Property"))
                        entity.Properties.Add(new ODataSchemaProperty
                        {
                            Name = (string)property.Attribute("Name"),
                            Attributes = string.Join(" ", property.Attributes().Where(a => !a.IsNamespaceDeclaration)
                                                                   .Select(a => a.Name.LocalName + "=\"" + a.Value + "\""))
                        });
                _entities.Add(entity);
            }
            SchemaEntityIndex = 0;
            SchemaPropertyIndex = 0;
        }

        /// <summary>Reads the entries at ResourcePath.</summary>
        public void QueryService()
        {
            _entries.Clear();
            EntryIndex = 0;
            string body = Fetch(Url(ResourcePath), "application/atom+xml, application/json, application/xml").TrimStart();
            if (body.StartsWith("{") || body.StartsWith("["))
                ReadJson(new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(body));
            else
                foreach (XElement entry in XDocument.Parse(body).Descendants(Atom + "entry"))
                {
                    XElement properties = entry.Descendants().FirstOrDefault(e => e.Name.LocalName == "properties");
                    var list = new List<ODataEntryProperty>();
                    if (properties != null)
                        foreach (XElement p in properties.Elements())
                            list.Add(new ODataEntryProperty { Name = p.Name.LocalName, Value = p.Value });
                    _entries.Add(list);
                }
        }

        void ReadJson(object answer)
        {
            // OData 4: {"value":[...]}; OData 2/3: {"d":{"results":[...]}} or {"d":[...]}; or one entry.
            object rows = answer;
            if (rows is IDictionary<string, object> top)
            {
                if (top.TryGetValue("value", out object value)) rows = value;
                else if (top.TryGetValue("d", out object d))
                    rows = d is IDictionary<string, object> dd && dd.TryGetValue("results", out object results) ? results : d;
            }
            IEnumerable list = rows is IDictionary<string, object> single ? new object[] { single } : rows as IEnumerable;
            foreach (object row in list ?? new object[0])
            {
                var properties = new List<ODataEntryProperty>();
                if (row is IDictionary<string, object> fields)
                    foreach (var field in fields)
                    {
                        if (field.Key.StartsWith("__") || field.Key.Contains("@")) continue;
                        if (field.Value is IDictionary<string, object> || field.Value is object[]) continue;
                        properties.Add(new ODataEntryProperty { Name = field.Key, Value = Convert.ToString(field.Value, System.Globalization.CultureInfo.InvariantCulture) ?? "" });
                    }
                _entries.Add(properties);
            }
        }
    }
}
