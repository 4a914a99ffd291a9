/*
 * Builds a QueryNode model of an OData service from its $metadata XML, which arrives in character
 * chunks through IMetadataContentSink and goes through MetadataReader; the reader calls back
 * OnStartElement, OnCharacters and OnEndElement. Those callbacks keep a slash-joined element path
 * and "current" schema, entity, association and complex type, and attach each child element to
 * them. Element handlers catch every exception into parseError. FinalizeModel must run after all
 * content is fed: it rethrows that error, resolves deferred type references, relations and
 * entity-set bindings, then records capability flags in a static per-URL cache that the static
 * CachedSupports methods and GetCachedVersion read.
 */
using System;
using System.Globalization;
namespace ODataProvider
{
	internal class ODataMetadataParser:ODataService, IMetadataContentSink, IXmlEventHandler
	{
		/// <summary>
		/// Lowercase names of Property attributes that are not copied into a property's Aliases. It
		/// is shared by all instances and filled once by the constructor.
		/// </summary>
		private static ItemCollection<string> knownPropertyAttributes=new ItemCollection<string>();
		/// <summary>
		/// Shared across instances. It is keyed by service URL with a trailing slash and written
		/// under its own lock in FinalizeModel.
		/// </summary>
		private static StringDictionary<string, ReaderOptions> capabilityCache=new StringDictionary<string, ReaderOptions>();
		/// <summary>
		/// When false, OnStartElement skips keys, properties, annotations, navigation properties,
		/// constraints and complex/enum types, and FinalizeModel skips the deferred type
		/// references.
		/// </summary>
		private bool resolveTargets;
		internal MetadataReader Reader=null;
		/// <summary>
		/// Path of open elements with namespace prefixes stripped, for example
		/// "/Edmx/DataServices/Schema". Exact checks use EqualsIgnoreCase; suffix checks use
		/// case-sensitive EndsWith.
		/// </summary>
		private string elementPath="";
		/// <summary>
		/// Latest text handed to OnCharacters. It is not cleared, and OnEndElement reads it as the
		/// text of the element being closed.
		/// </summary>
		private string annotationValue="";
		/// <summary>
		/// ReaderState entries for properties whose non-Edm type was not yet among the current
		/// schema's ComplexTypes. FinalizeModel resolves them against every schema.
		/// </summary>
		private EventQueue pendingTypeRefs=new EventQueue();
		/// <summary>
		/// Once set, further chunks are dropped, start elements are skipped and the element path
		/// stops being popped. FinalizeModel throws it.
		/// </summary>
		private System.Exception parseError=null;
		private ResponseEnvelope currentAssociation=null;
		private TableSchema currentEntity=null;
		private TableDefinition currentComplexType=null;
		private MetadataCache currentSchema=null;
		private QueryNode metadata=null;
		private string serviceUrl=null;
		private string payloadFormat="XML";
		/// <summary>
		/// Capability flags read from EntityContainer annotations: Required for aggregate, Enabled
		/// for filter, Verbose for groupby. FinalizeModel sets Label to the detected version.
		/// </summary>
		private ReaderOptions capabilities=new ReaderOptions();
		/// <summary>
		/// True between the start of a PropertyValue with Property="Transformations" and its end
		/// tag. While it is set, closing String elements turn on capability flags.
		/// </summary>
		private bool inTransformations=false;
		private bool getAnnotations=false;
		private bool getFunctions=false;
		public ODataMetadataParser(CommandArguments arguments)
		{
			base.Context=arguments;
			string url=arguments.GetVariable("url");
			if(!StringHelper.IsNullOrEmpty(arguments.GetVariable("")))
			{
				url=arguments.GetVariable("");
			}
			// The trailing slash makes this URL match the cache keys built by the static lookups,
			// which append one the same way: "svc" becomes "svc/".
			if(!url.EndsWith("/"))
			{
				url+="/";
			}
			// Double-checked locking: the outer test avoids taking the lock on every construction,
			// and the inner test stops a second thread adding the names twice.
			if(knownPropertyAttributes.r()==0)
			{
				lock(knownPropertyAttributes)
				{
					if(knownPropertyAttributes.r()==0)
					{
						knownPropertyAttributes.Add("name");
						knownPropertyAttributes.Add("type");
						knownPropertyAttributes.Add("nullable");
						knownPropertyAttributes.Add("unicode");
						knownPropertyAttributes.Add("maxlength");
					}
				}
			}
			serviceUrl=url;
			metadata=new QueryNode();
			metadata.Title=url;
			// Both flags default to false, so annotations and functions are skipped unless the
			// caller asks for them.
			getAnnotations=StringHelper.ToBool(arguments.GetVariable("getannotations"),false);
			getFunctions=StringHelper.ToBool(arguments.GetVariable("getfunctions"),false);
			Reader=new MetadataReader();
			Reader.SetCallback(this);
			Reader.SetFlag(false);
			Reader.SetOptionA(false);
			// Reader options are passed as "Name=value" text, in the same form SetCharset uses.
			Reader.ConvertValue("CacheContent=false");
		}
		/// <summary>
		/// Must be called before content is fed, because each start element and FinalizeModel read
		/// the flag.
		/// </summary>
		public void SetResolveTargets(bool value)
		{
			resolveTargets=value;
		}
		public void SetCharset(string charset)
		{
			Reader.ConvertValue("Charset="+charset);
		}
		/// <summary>
		/// Seeds the base version. Version attributes on the edmx and DataServices elements may
		/// raise it later.
		/// </summary>
		public void ForwardText(string version)
		{
			SetODataVersion(version);
		}
		/// <summary>
		/// Always false, so this sink never asks the feeder to stop early.
		/// </summary>
		public bool ShouldStopReading()
		{
			return false;
		}
		/// <summary>
		/// This and the other empty callbacks ignore their events. Only element starts, element
		/// ends and text build the model.
		/// </summary>
		public void OnFlagChanged(bool value)
		{
		}
		public void OnContextChanged(HttpRequestHandler request)
		{
		}
		public void OnDocumentNameChanged(string name)
		{
		}
		/// <summary>
		/// The match is case-sensitive. "application/xml" maps to "XML", while "application/json"
		/// is kept as is and makes HandleCharacters record an error.
		/// </summary>
		public void SetPayloadFormat2(string format)
		{
			if(format.Contains("xml")||format.Contains("atom"))
			{
				payloadFormat="XML";
			}
			else
			{
				payloadFormat=format;
			}
		}
		public override QueryNode GetMetadata()
		{
			return metadata;
		}
		public void OnValueChanged(string value)
		{
		}
		/// <summary>
		/// Chunks reach the reader only while no error is stored. The first chunk of a non-XML
		/// payload stores a 500 error, which FinalizeModel throws, and later chunks are dropped.
		/// </summary>
		public void HandleCharacters(char[] buffer,int offset,int count)
		{
			if(parseError==null)
			{
				if(payloadFormat.Equals("XML"))
				{
					Reader.WriteChars(buffer,offset,count);
				}
				else
				{
					parseError=ErrorFactory2.Create("500","Invalid XML markup. Expected xml, but instead found [{0}].",payloadFormat);
				}
			}
		}
		/// <summary>
		/// Null or empty input gives "-1.0". A URL not in the cache gives null. Otherwise it
		/// returns the version text stored by FinalizeModel.
		/// </summary>
		public static string GetCachedVersion(string url)
		{
			if(!(StringHelper.IsNullOrEmpty(url)||url.EndsWith("/")))
			{
				url+="/";
			}
			else
			{
				if(StringHelper.IsNullOrEmpty(url))
				{
					return "-1.0";
				}
			}
			return capabilityCache.ContainsKey(url)?capabilityCache.e(url).Label:null;
		}
		/// <summary>
		/// Reports the aggregate flag cached for the URL after adding a trailing slash. An empty or
		/// uncached URL gives false.
		/// </summary>
		public static bool CachedSupportsAggregate(string url)
		{
			if(!(StringHelper.IsNullOrEmpty(url)||url.EndsWith("/")))
			{
				url+="/";
			}
			else
			{
				if(StringHelper.IsNullOrEmpty(url))
				{
					return false;
				}
			}
			return capabilityCache.ContainsKey(url)?capabilityCache.e(url).Required:false;
		}
		/// <summary>
		/// Reports the groupby flag cached for the URL. An empty or uncached URL gives false.
		/// </summary>
		public static bool CachedSupportsGroupBy(string url)
		{
			if(!(StringHelper.IsNullOrEmpty(url)||url.EndsWith("/")))
			{
				url+="/";
			}
			else
			{
				if(StringHelper.IsNullOrEmpty(url))
				{
					return false;
				}
			}
			return capabilityCache.ContainsKey(url)?capabilityCache.e(url).Verbose:false;
		}
		/// <summary>
		/// Reports the cached Exists flag for the URL. An empty or uncached URL gives false.
		/// </summary>
		public static bool CachedSupportsSearch(string url)
		{
			if(!(StringHelper.IsNullOrEmpty(url)||url.EndsWith("/")))
			{
				url+="/";
			}
			else
			{
				if(StringHelper.IsNullOrEmpty(url))
				{
					return false;
				}
			}
			return capabilityCache.ContainsKey(url)?capabilityCache.e(url).Exists:false;
		}
		public void FinalizeModel()
		{
			// A non-CompileException is wrapped with the "xml" code, so callers only see
			// CompileException.
			if(parseError!=null)
			{
				if(parseError is CompileException)
				{
					throw ((CompileException)parseError);
				}
				throw new CompileException("xml",StringHelper.GetMessage(parseError));
			}
			metadata.Rank=ODataVersion;
			// Column sorting is on unless the "sortcolumns" variable says false.
			bool sortColumns=StringHelper.ToBool(base.Context.GetVariable("sortcolumns"),true);
			// There is no break after a match, so when several schemas hold the type name, the
			// last schema's ApplyComplexType call sets the target.
			if(resolveTargets)
			{
				for(int i=0; i<pendingTypeRefs.F(); i++)
				{
					ReaderState state=(ReaderState)pendingTypeRefs.vS(i);
					SortInfo column=state.dot;
					foreach(MetadataCache schema in metadata.Items)
					{
						if(schema.ComplexTypes.ContainsKey(state.Text))
						{
							ApplyComplexType(schema.ComplexTypes.e(state.Text),column,state.Element);
						}
					}
				}
			}
			foreach(MetadataCache schema in metadata.Items)
			{
				schema.AssociationSets.Sort(new ColumnInfo3());
				KeyEnumerator keys=schema.Entities.b();
				while(keys.Dn())
				{
					string key=(string)keys.DS();
					TableSchema entity=schema.Entities.e(key);
					foreach(SortInfo column in entity.Columns)
					{
						// Key refs are stored as Namespace.Name (see the PropertyRef handler), so
						// both the bare and the qualified column name are checked.
						if(entity.Keys.Contains(column.SortKey)||entity.Keys.Contains(schema.Namespace+"."+column.SortKey))
						{
							column.IsHidden=true;
						}
					}
					ResolveRelations(entity);
				}
				// Attaching association constraints to v3 relations also happens inside this
				// branch, so it does not run when sortcolumns is false.
				if(sortColumns)
				{
					keys=schema.Entities.b();
					while(keys.Dn())
					{
						string key=(string)keys.DS();
						TableSchema entity=schema.Entities.e(key);
						entity.Columns.Sort(new SortInfo());
						entity.Relations.Sort(new SortableEntry());
						foreach(SortableEntry relation in entity.Relations)
						{
							// Only relations that name a Relationship and have no constraint yet
							// are handled. The association's Context holds the Principal and
							// Dependent roles and property refs.
							if(!(StringHelper.IsNullOrEmpty(relation.Notes)||(relation.Children!=null&&relation.Children.r()!=0)))
							{
								foreach(MetadataCache other in metadata.Items)
								{
									// The qualified Namespace.Name form is tried first because
									// associations are stored under that key. The first schema
									// that matches ends the search.
									if(other.Actions.ContainsKey(other.Namespace+"."+relation.Notes))
									{
										if(relation.Children==null)
										{
											relation.Children=new ItemCollection<QueryPart>();
										}
										relation.Children.Add(other.Actions.e(other.Namespace+"."+relation.Notes).Context);
										break;
									}
									if(other.Actions.ContainsKey(relation.Notes))
									{
										if(relation.Children==null)
										{
											relation.Children=new ItemCollection<QueryPart>();
										}
										relation.Children.Add(other.Actions.e(relation.Notes).Context);
										break;
									}
								}
							}
						}
					}
				}
				// Links each entity set without a Parent to its entity type. It tries
				// "Namespace.Caption", then Caption as is, then strips a leading schema alias.
				// Example: with alias "self" and namespace "Demo", "self.Product" misses the first
				// two checks, is cut to "Product", and matches "Demo.Product".
				foreach(ColumnInfo3 entitySet in schema.AssociationSets)
				{
					if(entitySet.Parent==null)
					{
						foreach(MetadataCache other in metadata.Items)
						{
							TableSchema entity=null;
							if(other.Entities.ContainsKey(other.Namespace+"."+entitySet.Caption))
							{
								entity=other.Entities.e(other.Namespace+"."+entitySet.Caption);
							}
							else if(other.Entities.ContainsKey(entitySet.Caption))
							{
								entity=other.Entities.e(entitySet.Caption);
							}
							else if(entitySet.Caption.StartsWith(other.ServiceVersion+"."))
							{
								string typeName=entitySet.Caption;
								typeName=TextHelper.Substring(typeName,other.ServiceVersion.Length+1);
								if(other.Entities.Contains(typeName))
								{
									entity=other.Entities.e(typeName);
								}
								else if(other.Entities.Contains(other.Namespace+"."+typeName))
								{
									entity=other.Entities.e(other.Namespace+"."+typeName);
								}
							}
							if(entity!=null)
							{
								entitySet.Parent=entity;
								break;
							}
						}
					}
				}
			}
			lock(capabilityCache)
			{
				// Only the first finished parse of a URL is cached. Later parses of the same URL
				// leave the stored flags unchanged.
				if(!capabilityCache.ContainsKey(serviceUrl))
				{
					capabilities.Label=string.Concat(metadata.Rank);
					capabilityCache.O(serviceUrl,capabilities);
				}
			}
		}
		/// <summary>
		/// Fills in each navigation relation's target type and whether it points to a collection.
		/// V4 reads this from the Type attribute; v3 goes through the association named by
		/// Relationship.
		/// </summary>
		private void ResolveRelations(TableSchema entity)
		{
			foreach(SortableEntry relation in entity.Relations)
			{
				if(ODataVersion >= 4)
				{
					string typeName=relation.Description;
					if(typeName.StartsWith("Collection("))
					{
						// The arguments pick out the text between "Collection(" (11 characters)
						// and the final ")". For example, "Collection(NS.Order)" gives "NS.Order",
						// and IsSelected marks the relation as many-valued.
						relation.Description=TextHelper.Substring(typeName,11,typeName.Length-1);
						relation.IsSelected=true;
					}
				}
				else
				{
					foreach(MetadataCache schema in metadata.Items)
					{
						if(relation.Notes!=null&&schema.Actions.ContainsKey(relation.Notes))
						{
							ResponseEnvelope association=schema.Actions.e(relation.Notes);
							// The association End whose Role equals the relation's ToRole gives
							// the target entity type. Its type is looked up first as written, then
							// qualified with each schema's namespace.
							foreach(NameValueEntry end in association.Entries)
							{
								if(end.Source.Equals(relation.Label))
								{
									foreach(MetadataCache other in metadata.Items)
									{
										if(other.Entities.ContainsKey(end.Name))
										{
											relation.Description=other.Entities.e(end.Name).Name;
											relation.Category=other.Namespace;
											break;
										}
										if(other.Entities.ContainsKey(other.Namespace+"."+end.Name))
										{
											relation.Description=other.Entities.e(other.Namespace+"."+end.Name).Name;
											relation.Category=other.Namespace;
											break;
										}
									}
									// Multiplicity "0..1" or "1" means a single target. Any other
									// value, such as "*", marks a collection.
									if(end.Value.Equals("0..1")||end.Value.Equals("1"))
									{
										relation.IsSelected=false;
									}
									else
									{
										relation.IsSelected=true;
									}
									break;
								}
							}
							break;
						}
					}
				}
			}
		}
		/// <summary>
		/// Swaps a leading schema alias for the namespace. With Alias "self" and Namespace
		/// "Demo.Model", "self.Address" becomes "Demo.Model.Address". The name is unchanged if it,
		/// the namespace or the alias is empty.
		/// </summary>
		private string ResolveAlias(string name)
		{
			if(!(StringHelper.IsNullOrEmpty(name)||StringHelper.IsNullOrEmpty(currentSchema.Namespace)||StringHelper.IsNullOrEmpty(currentSchema.ServiceVersion))&&name.StartsWith(currentSchema.ServiceVersion+"."))
			{
				string original=name;
				name=currentSchema.Namespace+"."+TextHelper.Substring(original,currentSchema.ServiceVersion.Length+1);
			}
			return name;
		}
		public void OnCharacters(string value)
		{
			annotationValue=value;
		}
		public void OnMeta(string value)
		{
		}
		public void OnProcessingInstruction(string value)
		{
		}
		public void OnError(int index,string value)
		{
		}
		public void OnEvalEntity(string name,string[] values)
		{
		}
		public void OnEndPrefixMapping(string value)
		{
		}
		public void OnComment(string value)
		{
		}
		public void OnIgnorableWhitespace(string value)
		{
		}
		public void OnStartPrefixMapping(string prefix,string uri)
		{
		}
		public void OnSpecialSection(string name,string value)
		{
		}
		/// <summary>
		/// Branches are tested in order and only the first match runs. Element-name checks use the
		/// name as given, with its prefix, while the path holds stripped names. Elements that need
		/// currentSchema, currentEntity or currentAssociation fail before those exist, and the
		/// catch stores the error.
		/// </summary>
		public void OnStartElement(string namespaceUri,string localName,string elementName,bool isEmpty)
		{
			try
			{
				if(parseError==null)
				{
					elementPath=elementPath+"/"+StripPrefix(elementName);
					if(StringHelper.EqualsIgnoreCase(elementPath,"/edmx"))
					{
						// Only a Version of exactly "4.0" sets version 4 here.
						string version=Reader.ParseValue("Version");
						if(!StringHelper.IsNullOrEmpty(version)&&version.Equals("4.0"))
						{
							ODataVersion=4;
							WriteLog(8,"Set detected ODataVersion based on $metadata to: "+ODataVersion);
						}
					}
					else if(StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices"))
					{
						// Both attributes start at -1, so a missing one cannot change the version,
						// and the version is only ever raised. Example: current 2,
						// DataServiceVersion "1.0" and MaxDataServiceVersion "3.0" give 3.
						double dataServiceVersion=-1;
						double maxVersion=-1;
						string dataServiceVersionText=Reader.ParseValue("DataServiceVersion");
						string maxVersionText=Reader.ParseValue("MaxDataServiceVersion");
						if(!StringHelper.IsNullOrEmpty(dataServiceVersionText))
						{
							dataServiceVersion=StringHelper.R(dataServiceVersionText,dataServiceVersion,CultureInfo.InvariantCulture);
						}
						if(!StringHelper.IsNullOrEmpty(maxVersionText))
						{
							maxVersion=StringHelper.R(maxVersionText,maxVersion,CultureInfo.InvariantCulture);
						}
						if(dataServiceVersion>ODataVersion)
						{
							ODataVersion=dataServiceVersion;
						}
						if(maxVersion>ODataVersion)
						{
							ODataVersion=maxVersion;
						}
						WriteLog(8,"Set detected ODataVersion based on $metadata to: "+ODataVersion);
					}
					else if(elementName.Equals("Schema"))
					{
						MetadataCache schema=new MetadataCache();
						schema.Namespace=Reader.ParseValue("Namespace");
						// The Alias attribute is kept in ServiceVersion. ResolveAlias and the
						// entity-set binding in FinalizeModel read it there.
						schema.ServiceVersion=Reader.ParseValue("Alias");
						currentSchema=schema;
						metadata.Items.Add(schema);
					}
					else if(elementName.Equals("EntityType"))
					{
						TableSchema entity=new TableSchema();
						// Abstract goes to IsReadOnly and BaseType to Path. Every attribute is
						// also copied into Properties, and the entity is registered under
						// Namespace.Name.
						entity.IsReadOnly=StringHelper.ToBool(Reader.ParseValue("Abstract"),false);
						entity.Path=Reader.ParseValue("BaseType");
						entity.Name=Reader.ParseValue("Name");
						for(int i=0; i<Reader.GetCountB(); i++)
						{
							entity.Properties.O(Reader.GetNameB(i),Reader.GetDescriptionB(i));
						}
						entity.Description=currentSchema.Namespace;
						currentEntity=entity;
						currentSchema.Entities.O(currentSchema.Namespace+"."+entity.Name,entity);
					}
					else if(elementName.Equals("EntitySet"))
					{
						ColumnInfo3 entitySet=new ColumnInfo3();
						// Caption holds the EntityType attribute as written, which may be
						// qualified or aliased. FinalizeModel resolves it to a TableSchema.
						entitySet.Caption=Reader.ParseValue("EntityType");
						entitySet.Name=Reader.ParseValue("Name");
						currentSchema.AssociationSets.Add(entitySet);
						currentSchema.Associations.O(entitySet.Caption,entitySet);
					}
					else if(elementName.Equals("Singleton"))
					{
						ColumnInfo3 entitySet=new ColumnInfo3();
						entitySet.Caption=Reader.ParseValue("Type");
						entitySet.Name=Reader.ParseValue("Name");
						// Singletons join the entity-set list marked hidden, but unlike entity
						// sets they are not added to Associations.
						entitySet.IsHidden=true;
						currentSchema.AssociationSets.Add(entitySet);
					}
					else if(elementName.Equals("NavigationPropertyBinding"))
					{
						ColumnInfo3 entitySet=currentSchema.AssociationSets.h(currentSchema.AssociationSets.r()-1);
						entitySet.Attributes.O(Reader.ParseValue("Path"),Reader.ParseValue("Target"));
					}
					else if(getFunctions&&(elementName.Equals("Function")||elementName.Equals("Action")))
					{
						TableInfo2 function=new TableInfo2();
						function.Name=Reader.ParseValue("Name");
						function.Path=Reader.ParseValue("EntitySetPath");
						function.Name=Reader.ParseValue("Name");
						// Actions start with IsSystem true. IsBound, when present, goes to
						// IsReadOnly, and the import handler below uses that flag to skip bound
						// functions.
						function.IsSystem=elementName.Equals("Action");
						string isBound=Reader.ParseValue("IsBound");
						if(!StringHelper.IsNullOrEmpty(isBound))
						{
							function.IsReadOnly=StringHelper.ToBool(isBound,function.IsView);
						}
						currentSchema.Functions.Add(function);
					}
					else if(elementPath.EndsWith("/EntityContainer/Annotation"))
					{
						// ApplySupported turns on the aggregate flag. The Transformations branch
						// below runs only after this flag is set.
						if("Org.OData.Aggregation.V1.ApplySupported".Equals(Reader.ParseValue("Term")))
						{
							capabilities.Required=true;
						}
					}
					else if(capabilities.Required&&elementPath.EndsWith("/EntityContainer/Annotation/Record/PropertyValue"))
					{
						if("Transformations".Equals(Reader.ParseValue("Property")))
						{
							inTransformations=true;
						}
					}
					else if(getFunctions&&(elementName.Equals("FunctionImport")||elementName.Equals("ActionImport")))
					{
						// An import is merged into an unbound function of the same name in this
						// schema, or added as a new entry. Catalog, Description and Path are
						// filled only where still empty, so values from the Function or Action
						// definition take precedence.
						TableInfo2 function=null;
						string functionName=Reader.ParseValue("Name");
						foreach(TableInfo2 candidate in currentSchema.Functions)
						{
							if(candidate.Name.Equals(functionName)&&!candidate.IsReadOnly)
							{
								function=candidate;
								break;
							}
						}
						if(function==null)
						{
							function=new TableInfo2();
							function.Name=Reader.ParseValue("Name");
							currentSchema.Functions.Add(function);
						}
						function.IsTemporary=true;
						if(StringHelper.IsNullOrEmpty(function.Catalog))
						{
							function.Catalog=Reader.ParseValue("ReturnType");
						}
						if(StringHelper.IsNullOrEmpty(function.Description))
						{
							function.Description=Reader.ParseValue("EntitySet");
						}
						if(StringHelper.IsNullOrEmpty(function.Path))
						{
							function.Path=Reader.ParseValue("EntitySetPath");
						}
						string isBindable=Reader.ParseValue("IsBindable");
						string isComposable=Reader.ParseValue("IsComposable");
						string isSideEffecting=Reader.ParseValue("IsSideEffecting");
						// V3 attributes override the flags only when present. Otherwise the
						// existing values stand.
						if(!StringHelper.IsNullOrEmpty(isBindable))
						{
							function.IsView=StringHelper.ToBool(isBindable,function.IsView);
						}
						if(!StringHelper.IsNullOrEmpty(isComposable))
						{
							function.IsHidden=StringHelper.ToBool(isComposable,function.IsHidden);
						}
						if(!StringHelper.IsNullOrEmpty(isSideEffecting))
						{
							function.IsSystem=StringHelper.ToBool(isSideEffecting,function.IsSystem);
						}
						function.Schema=Reader.ParseValue("HttpMethod");
					}
					else if(getFunctions&&elementName.Equals("ReturnType")&&(elementPath.EndsWith("FunctionImport/ReturnType")||elementPath.EndsWith("ActionImport/ReturnType")||elementPath.EndsWith("Function/ReturnType")||elementPath.EndsWith("Action/ReturnType")))
					{
						NameValuePair returnType=new NameValuePair();
						returnType.Value=Reader.ParseValue("EntitySet");
						returnType.Alias=Reader.ParseValue("EntitySetPath");
						returnType.Key=ResolveAlias(Reader.ParseValue("Type"));
						TableInfo2 function=currentSchema.Functions.s();
						function.Catalog=returnType.Key;
						function.Description=returnType.Value;
						function.Path=returnType.Alias;
					}
					else if(getFunctions&&elementName.Equals("Parameter")&&(elementPath.EndsWith("FunctionImport/Parameter")||elementPath.EndsWith("ActionImport/ReturnType")||elementPath.EndsWith("Function/Parameter")||elementPath.EndsWith("Action/Parameter")))
					{
						ColumnMetadata2 parameter=new ColumnMetadata2();
						parameter.Kind=Reader.ParseValue("Type");
						string maxLength=Reader.ParseValue("MaxLength");
						string nullable=Reader.ParseValue("Nullable");
						string precision=Reader.ParseValue("Precision");
						string scale=Reader.ParseValue("Scale");
						string srid=Reader.ParseValue("SRID");
						// Optional facets are copied only when present, so missing ones keep the
						// parameter's defaults.
						if(!StringHelper.IsNullOrEmpty(maxLength))
						{
							parameter.Precision=StringHelper.ToInt(maxLength);
						}
						if(!StringHelper.IsNullOrEmpty(nullable))
						{
							parameter.IsKey=StringHelper.ToBool(nullable,parameter.IsKey);
						}
						if(!StringHelper.IsNullOrEmpty(precision)&&StringHelper.WO(precision))
						{
							parameter.Scale=StringHelper.ToInt(precision);
						}
						if(!StringHelper.IsNullOrEmpty(scale)&&StringHelper.WO(scale))
						{
							parameter.MaxLength=StringHelper.ToInt(scale);
						}
						if(!StringHelper.IsNullOrEmpty(srid))
						{
							parameter.Position=StringHelper.ToInt(srid);
						}
						parameter.Text=Reader.ParseValue("Mode");
						parameter.Name=Reader.ParseValue("Name");
						TableInfo2 function=currentSchema.Functions.s();
						function.Columns.Add(parameter);
					}
					else if(elementName.Equals("Association"))
					{
						ResponseEnvelope association=new ResponseEnvelope();
						association.Name=Reader.ParseValue("Name");
						currentAssociation=association;
						// Registered as Namespace.Name, the form in which v3 NavigationProperty
						// Relationship values are looked up.
						currentSchema.Actions.O(currentSchema.Namespace+"."+association.Name,association);
					}
					else if(elementPath.EndsWith("Association/End"))
					{
						if(currentSchema.Actions.q()>0)
						{
							NameValueEntry end=new NameValueEntry();
							end.Value=Reader.ParseValue("Multiplicity");
							end.Source=Reader.ParseValue("Role");
							// Type is resolved from alias to namespace so that ResolveRelations
							// can match it against entity keys. Role is what a navigation
							// property's ToRole is compared with.
							end.Name=ResolveAlias(Reader.ParseValue("Type"));
							currentAssociation.Entries.Add(end);
						}
					}
					else if(elementPath.EndsWith("Association/ReferentialConstraint/Principal"))
					{
						// The constraint's roles and property refs are collected into the
						// association's Context, which FinalizeModel attaches to matching
						// relations.
						currentAssociation.Context.Namespace=Reader.ParseValue("Role");
					}
					else if(elementPath.EndsWith("Association/ReferentialConstraint/Dependent"))
					{
						currentAssociation.Context.Type=Reader.ParseValue("Role");
					}
					else if(elementPath.EndsWith("Association/ReferentialConstraint/Principal/PropertyRef"))
					{
						currentAssociation.Context.Prefix=Reader.ParseValue("Name");
					}
					else if(elementPath.EndsWith("Association/ReferentialConstraint/Dependent/PropertyRef"))
					{
						currentAssociation.Context.Text=Reader.ParseValue("Name");
					}
					else if(resolveTargets)
					{
						// Key refs are stored as Namespace.Name. A Property is marked as key only
						// if its Key element came earlier in the document.
						if(elementName.Equals("PropertyRef")&&StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/key/propertyref"))
						{
							currentEntity.Keys.Add(currentSchema.Namespace+"."+Reader.ParseValue("Name"));
						}
						else if(elementName.Equals("Property")&&StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/property"))
						{
							SortInfo property=new SortInfo();
							property.SortKey=Reader.ParseValue("Name");
							// The type is normalized through ODataFormatter and the text is kept
							// as given. Nullable defaults to true and MaxLength is kept as text.
							property.Name=ODataFormatter.NormalizeEdmType(Reader.ParseValue("Type"));
							property.Ascending=StringHelper.ToBool(Reader.ParseValue("Nullable"),true);
							property.Prefix=Reader.ParseValue("MaxLength");
							if(!StringHelper.IsNullOrEmpty(Reader.ParseValue("Scale"))&&StringHelper.WO(Reader.ParseValue("Scale")))
							{
								property.Limit=StringHelper.ToInt(Reader.ParseValue("Scale"),property.Limit);
							}
							if(!StringHelper.IsNullOrEmpty(Reader.ParseValue("Precision"))&&StringHelper.WO(Reader.ParseValue("Precision")))
							{
								property.Offset=StringHelper.ToInt(Reader.ParseValue("Precision"),property.Offset);
							}
							for(int i=0; i<Reader.GetCountB(); i++)
							{
								// Names are lowercased before the lookup. For example, "Nullable"
								// is skipped, while "Precision" is copied into Aliases.
								if(knownPropertyAttributes.IndexOf(Reader.GetNameB(i).ToLower())==-1)
								{
									property.Aliases.O(Reader.GetNameB(i),Reader.GetDescriptionB(i));
								}
							}
							if(currentEntity.Keys.Contains(currentSchema.Namespace+"."+property.SortKey))
							{
								property.IsKey=true;
							}
							else
							{
								property.IsKey=false;
							}
							currentEntity.Columns.Add(property);
							currentEntity.ColumnMap.O(property.SortKey,property);
							string typeName=property.Name;
							// A "Collection(T)" type is unwrapped to T, and IsDescending records
							// that the property is many-valued.
							if(property.Name.IndexOf("Collection(")==0)
							{
								typeName=TextHelper.Substring(typeName,11,typeName.Length-1);
								property.Name=typeName;
								property.IsDescending=true;
							}
							ResolvePropertyType(property,typeName);
						}
						else if(elementName.Equals("Annotation"))
						{
							if(getAnnotations)
							{
								// Only annotations placed directly on an entity type, or on one of
								// its properties, are kept. All of their attributes go into a new
								// OptionGroup.
								bool onProperty=StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/property/annotation");
								bool onEntity=StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/annotation");
								if(onProperty||onEntity)
								{
									OptionGroup annotation=new OptionGroup();
									for(int i=0; i<Reader.GetCountB(); i++)
									{
										annotation.Options.O(Reader.GetNameB(i),Reader.GetDescriptionB(i));
									}
									if(onProperty)
									{
										SortInfo property=currentEntity.Columns.s();
										if(property.Children==null)
										{
											property.Children=new ItemCollection<OptionGroup>();
										}
										property.Children.Add(annotation);
									}
									else if(getAnnotations&&onEntity)
									{
										if(currentEntity.Groups==null)
										{
											currentEntity.Groups=new ItemCollection<OptionGroup>();
										}
										currentEntity.Groups.Add(annotation);
									}
								}
							}
						}
						else if(elementName.Equals("NavigationProperty"))
						{
							SortableEntry navigation=new SortableEntry();
							navigation.SortName=Reader.ParseValue("Name");
							// The attribute set depends on the version detected so far from the
							// edmx and DataServices elements. V4 reads Partner, Type and Nullable,
							// with Nullable defaulting to true. V3 keeps ToRole, FromRole and
							// Relationship for ResolveRelations.
							if(ODataVersion >= 4)
							{
								if(!StringHelper.IsNullOrEmpty(Reader.ParseValue("containstarget")))
								{
									navigation.IsHidden=StringHelper.ToBool(Reader.ParseValue("containstarget"),false);
								}
								navigation.Path=Reader.ParseValue("Partner");
								navigation.Description=Reader.ParseValue("Type");
								navigation.IsEnabled=StringHelper.ToBool(Reader.ParseValue("Nullable"),true);
							}
							else
							{
								navigation.Label=Reader.ParseValue("ToRole");
								navigation.Url=Reader.ParseValue("FromRole");
								navigation.Notes=Reader.ParseValue("Relationship");
							}
							currentEntity.Relations.Add(navigation);
						}
						else if(elementName.Equals("ReferentialConstraint"))
						{
							// A v4 constraint pairs Property with ReferencedProperty under a
							// navigation entry. A column of the same name gets that navigation as
							// its Filter, which links the foreign-key column to it.
							if(ODataVersion >= 4)
							{
								if(currentEntity.Relations.r()>0)
								{
									SortableEntry navigation=currentEntity.Relations.s();
									QueryPart constraint=new QueryPart();
									constraint.Name=Reader.ParseValue("Property");
									constraint.Path=Reader.ParseValue("ReferencedProperty");
									if(navigation.Children==null)
									{
										navigation.Children=new ItemCollection<QueryPart>();
									}
									navigation.Children.Add(constraint);
									if(currentEntity.ColumnMap.ContainsKey(constraint.Name))
									{
										currentEntity.ColumnMap.e(constraint.Name).Filter=navigation;
									}
								}
							}
						}
						else if(elementName.Equals("ComplexType"))
						{
							TableDefinition complexType=new TableDefinition();
							complexType.Name=Reader.ParseValue("Name");
							// BaseType is kept in Alias, and ApplyComplexType follows it up the
							// inheritance chain.
							complexType.Alias=Reader.ParseValue("BaseType");
							complexType.Schema=currentSchema.Namespace;
							currentComplexType=complexType;
							currentSchema.ComplexTypes.O(complexType.Schema+"."+complexType.Name,currentComplexType);
						}
						else if(elementName.Equals("EnumType"))
						{
							// Enum types are stored alongside complex types under Namespace.Name,
							// so properties of enum type resolve the same way. IsFlags goes to
							// IsNullable.
							Int32ColumnDefinition enumType=new Int32ColumnDefinition();
							enumType.Name=Reader.ParseValue("Name");
							string isFlags=Reader.ParseValue("IsFlags");
							string underlyingType=Reader.ParseValue("UnderlyingType");
							if(!StringHelper.IsNullOrEmpty(isFlags))
							{
								enumType.IsNullable=StringHelper.ToBool(isFlags,false);
							}
							if(!StringHelper.IsNullOrEmpty(underlyingType))
							{
								enumType.TypeName=underlyingType;
							}
							enumType.Schema=currentSchema.Namespace;
							currentComplexType=enumType;
							currentSchema.ComplexTypes.O(enumType.Schema+"."+enumType.Name,currentComplexType);
						}
						else if(elementName.Equals("Property")&&StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/complextype/property"))
						{
							// Unlike an entity property, a complex-type property keeps its Type
							// text unnormalized.
							SortInfo property=new SortInfo();
							property.SortKey=Reader.ParseValue("Name");
							property.Name=Reader.ParseValue("Type");
							property.Ascending=StringHelper.ToBool(Reader.ParseValue("Nullable"),true);
							property.Prefix=Reader.ParseValue("MaxLength");
							property.IsKey=false;
							ResolvePropertyType(property,property.Name);
							currentComplexType.Columns.Add(property);
						}
					}
				}
			}
			catch(System.Exception ex)
			{
				parseError=ex;
			}
		}
		public void OnEndElement(string namespaceUri,string localName,string elementName,bool isEmpty)
		{
			try
			{
				elementName=StripPrefix(elementName);
				// These checks run before the path is popped, so the path still ends with the
				// closing element's name.
				if(getAnnotations&&elementName.Equals("EnumMember")&&!StringHelper.IsNullOrEmpty(annotationValue)&&StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/property/annotation/enummember"))
				{
					OptionGroup annotation=currentEntity.Columns.s().Children.s();
					if(annotation.Names==null)
					{
						annotation.Names=new ItemCollection<string>();
					}
					annotation.Names.Add(annotationValue);
				}
				else if(getAnnotations&&elementName.Equals("String")&&!StringHelper.IsNullOrEmpty(annotationValue))
				{
					if(StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/property/annotation/string"))
					{
						SortInfo property=currentEntity.Columns.s();
						if(property.Children==null)
						{
							property.Children=new ItemCollection<OptionGroup>();
						}
						property.Children.s().Options.O("String",annotationValue);
					}
					else if(getAnnotations&&StringHelper.EqualsIgnoreCase(elementPath,"/edmx/dataservices/schema/entitytype/annotation/string"))
					{
						if(currentEntity.Groups==null)
						{
							currentEntity.Groups=new ItemCollection<OptionGroup>();
						}
						currentEntity.Groups.s().Options.O("String",annotationValue);
					}
				}
				if(parseError==null)
				{
					// Drops the last segment, so "/Edmx/DataServices/Schema" becomes
					// "/Edmx/DataServices".
					elementPath=TextHelper.Substring(elementPath,0,elementPath.LastIndexOf('/'));
				}
				if(inTransformations)
				{
					// Closing the PropertyValue ends the Transformations region. Each String
					// closed inside it sets the flag for its value.
					if(elementName.Equals("PropertyValue"))
					{
						inTransformations=false;
					}
					else if(elementName.Equals("String"))
					{
						if(annotationValue.Equals("aggregate"))
						{
							capabilities.Required=true;
						}
						else if(annotationValue.Equals("filter"))
						{
							capabilities.Enabled=true;
						}
						else if(annotationValue.Equals("groupby"))
						{
							capabilities.Verbose=true;
						}
					}
				}
			}
			catch(System.Exception ex)
			{
				parseError=ex;
			}
		}
		/// <summary>
		/// Edm primitive types need no lookup. A type already defined in the current schema is
		/// applied at once; any other type is queued with its alias resolved, for FinalizeModel to
		/// search every schema.
		/// </summary>
		private void ResolvePropertyType(SortInfo property,string typeName)
		{
			if(!property.Name.StartsWith("Edm."))
			{
				if(currentSchema.ComplexTypes.ContainsKey(property.Name))
				{
					ApplyComplexType(currentSchema.ComplexTypes.e(property.Name),property,currentEntity);
					if(property.Target is Int32ColumnDefinition)
					{
						// Enum-typed properties get ".Edm.String" appended, so "NS.Color" becomes
						// "NS.Color.Edm.String".
						property.Name+=".Edm.String";
					}
				}
				else
				{
					ReaderState state=new ReaderState();
					state.Element=currentEntity;
					state.dot=property;
					state.Text=ResolveAlias(property.Name);
					pendingTypeRefs.Add(state);
				}
			}
		}
		/// <summary>
		/// Sets Target, then follows the BaseType chain across all schemas. Each step overwrites
		/// Target, so it ends on the farthest base found: Address based on Location leaves
		/// Location.
		/// </summary>
		private void ApplyComplexType(TableDefinition complexType,SortInfo property,TableSchema entity)
		{
			property.Target=complexType;
			if(!StringHelper.IsNullOrEmpty(complexType.Alias))
			{
				TableDefinition baseType=null;
				foreach(MetadataCache schema in metadata.Items)
				{
					if(schema.ComplexTypes.ContainsKey(complexType.Alias))
					{
						baseType=schema.ComplexTypes.e(complexType.Alias);
						break;
					}
				}
				if(baseType!=null)
				{
					ApplyComplexType(baseType,property,entity);
				}
			}
		}
		/// <summary>
		/// Removes everything up to and including the first colon, so "edmx:Edmx" becomes "Edmx".
		/// Names without a colon are returned unchanged.
		/// </summary>
		private string StripPrefix(string name)
		{
			string result;
			if(name.IndexOf(':')!=-1)
			{
				result=TextHelper.Substring(name,name.IndexOf(':')+1);
			}
			else
			{
				result=name;
			}
			return result;
		}
		public void OnDocumentEnd()
		{
		}
	
		// The content sink the REST response handler feeds (IMetadataContentSink), under this reader's names.
		void IMetadataContentSink.tD(string url) { OnDocumentNameChanged(url); }
		void IMetadataContentSink.tv(bool value) { OnFlagChanged(value); }
		void IMetadataContentSink.tJ(HttpRequestHandler handler) { OnContextChanged(handler); }
		void IMetadataContentSink.tn(string charset) { SetCharset(charset); }
		void IMetadataContentSink.tf(string contentType) { SetPayloadFormat2(contentType); }
		void IMetadataContentSink.tt(string version) { ForwardText(version); }
		/// <summary>
		/// Every chunk of the response enters here.
		/// </summary>
		void IMetadataContentSink.gx(char[] buffer, int offset, int count) { HandleCharacters(buffer, offset, count); }
		bool IMetadataContentSink.fy() { return ShouldStopReading(); }
		/// <summary>
		/// Must come after all chunks have been fed, because FinalizeModel completes the model and
		/// throws any stored error.
		/// </summary>
		void IMetadataContentSink.fo() { FinalizeModel(); }
}
}
