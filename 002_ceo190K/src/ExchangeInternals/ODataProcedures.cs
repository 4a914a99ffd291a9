using System;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// Lists the entity sets and singletons of an OData service as tables (the service document read
	/// by ODataServiceDocumentOperation): each becomes a table with its real name, href, kind and content type; the service's
	/// headers give the connection its CSRF token and OData version.
	/// </summary>
	internal class ODataEntityLister : ODataRequestBuilder, IOperation, IItemSink {
		private string entityBaseUrl;
		protected internal SimpleList<string> seenNames = new SimpleList<string>();
		internal bool useSimpleNames = false;
		internal bool allowResourceUrl = false;
		internal string contentType = "";

		public void Run(OperationContext context) {
			Initialize(context);
			K(context);
		}

		public void K(OperationContext context) {
			allowResourceUrl = Connection.BoolProperty("AllowResourceUrl", allowResourceUrl);
			Input.SetAttribute("allowresourceurl", allowResourceUrl.ToString());
			useSimpleNames = Connection.BoolProperty("UseSimpleNames", false);
			entityBaseUrl = Input.GetAttribute("url");
			if (!AL.IsNullOrEmpty(entityBaseUrl) && !entityBaseUrl.EndsWith("/")) {
				entityBaseUrl += "/";
			}
			Input.SetAttribute("addHeadersToOutput", "true");
			if (UseCsrfToken && AL.IsNullOrEmpty(Connection.GetConnectionProperty("_sapcsrftoken"))) {
				Input.AddIndexed("header:name", "X-CSRF-Token");
				Input.AddIndexed("header:value", "Fetch");
			}
			context.Run(new ODataServiceDocumentOperation(), Input, this);
		}

		public string Describe() {
			return "<mirorel:info desc='Lists the entities in OData.'><input name='*' desc='There may be several inputs.' /><output name='TableName' desc='The name of the item.' /><output name='other:TableHref' desc='The URL to the item.' /><output name='other:TableKind' desc='The kind of item.' /></mirorel:info>";
		}

		public virtual void Receive(OperationItem row) {
			string dataFormat = Connection.GetConnectionProperty("DataFormat");
			if (AL.IsNullOrEmpty(contentType) && !AL.IsNullOrEmpty(row.GetAttribute("contenttype")) && (AL.IsNullOrEmpty(dataFormat) || AL.EqualsIgnoreCase(dataFormat, "AUTO"))) {
				contentType = row.GetAttribute("contenttype");
			}
			string kind = row.GetAttribute("kind");
			string name = row.GetAttribute("name");
			string title = AL.DefaultIfEmpty(row.GetAttribute("title"), name);
			if (!seenNames.Contains(title) && !AL.IsNullOrEmpty(kind) && (kind.Equals("EntitySet") || kind.Equals("Singleton"))) {
				Context.SetOutput("TableName", bL(useSimpleNames ? AL.LastNamePart(title) : title));
				Context.SetOutput("other:TableRealName", name);
				string href = row.GetAttribute("href");
				if (AL.IsNullOrEmpty(href)) {
					href = entityBaseUrl + AL.EscapeUrl(name);
				}
				Context.SetOutput("other:TableHref", href);
				Context.SetOutput("other:TableKind", kind);
				Context.SetOutput("other:ContentType", contentType);
				if (allowResourceUrl && !AL.IsNullOrEmpty(row.GetAttribute("href")) && AL.DefaultIfEmpty(Connection.GetConnectionProperty("Url"), "").Contains(row.GetAttribute("href"))) {
					Context.SetOutput("other:IsResourceURL", "true");
					Context.SetOutput("Description", "The ResourceUrl table.");
				} else {
					Context.SetOutput("other:IsResourceURL", "false");
				}
				seenNames.Add(name);
				Context.Publish();
			}
			if (!AL.IsNullOrEmpty(row.GetAttribute("_odataserviceurl"))) {
				Connection.SetConnectionProperty("_odataserviceurl", row.GetAttribute("_odataserviceurl"));
			}
			if (!AL.IsNullOrEmpty(row.GetAttribute("_odatatablefeeddata"))) {
				Connection.SetConnectionProperty("_odatatablefeeddata", row.GetAttribute("_odatatablefeeddata"));
			}
			S(UseCsrfToken, Connection, row);
		}
	}

	/// <summary>Splits a query into one query per value of a column (the QuerySlicer of a schema).</summary>
	internal interface IQuerySlicer {
		SQLQuery[] cd(ExchangeDataConnection connection, SQLQuery query);
	}

	/// <summary>The query slicer of the EWS schema: a Folders query with several ParentFolderId values runs once per value.</summary>
	internal class EwsQuerySlicer : QuerySlicerBase {
		public override void gk() {
			m.Put("folders", new string[] { "ParentFolderId" });
		}
	}

	/// <summary>
	/// The options of each schema (ProviderOptionsExtensionClass): Initialize registers a builder per
	/// schema name (j), yq names the connection's schema, Options gives the options of that schema.
	/// </summary>
	internal class ProviderOptionsExtension {
		private readonly TypedHashtable<string, DbOptionBuilder> schemas = new TypedHashtable<string, DbOptionBuilder>();
		private IDataConnection connection;

		public virtual void Initialize() { }

		protected internal virtual string yq() { return ""; }

		protected internal void j(string schema, DbOptionBuilder options) {
			schemas.Put(schema.ToLower(), options);
		}

		public IDataConnection GetConnection() { return connection; }

		/// <summary>The options of the connection's schema, or null when the schema has none of its own.</summary>
		internal DbOption Options(IDataConnection target) {
			connection = target;
			schemas.Clear();
			Initialize();
			DbOptionBuilder options = schemas.Get(AL.DefaultIfEmpty(yq(), "").ToLower());
			return options == null ? null : options.Build();
		}
	}
}
