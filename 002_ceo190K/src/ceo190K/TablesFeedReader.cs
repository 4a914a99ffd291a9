using System;
using System.Diagnostics;
using System.Data.Common;
using System.Data.CData.Exchange;
namespace ceo190K {
	/// <summary>
	/// The table Feed reader implementation
	/// </summary>
	internal class TablesFeedReader : ODataService, IResponseReader, IXmlEventHandler, IJsonReaderEvents {

		/// <summary>
		/// Receives xml parser events; ReadChars() routes chunks here only when the content type resolved
		/// to "XML".
		/// </summary>
		private XmlEventReader xmlParser = null;

		private JsonEventReader jsonParser = null;

		private string currentPath = "";

		private Exception lastError = null;

		private ODataList < FeedTableEntry > entities = new ODataList < FeedTableEntry > ();

		private string textBuffer = "";

		/// <summary>
		/// -1 means no feed or entry root seen yet, 0 means inside one, 1 means its end tag has
		/// been seen; HasReadEnough() reports the last state.
		/// </summary>
		private int feedState = -1;

		/// <summary>
		/// 0 until a root feed or entry appears at the top level; 1 for feed, 2 for entry, which
		/// Y() labels "Singleton".
		/// </summary>
		private int documentKind = 0;

		private FeedTableEntry currentEntity = null;

		/// <summary>
		/// Applies to one row only: gM() clears it after attaching headers and cookies to the first
		/// emitted entity.
		/// </summary>
		private bool bulkMode = false;

		private HttpExchange contentStream = null;

		private TextBuilder contentBuffer = new TextBuilder();

		private bool outputEntities = true;

		public TablesFeedReader(OperationContext reader) {
			Context = reader;
			xmlParser = new XmlEventReader();
			xmlParser.SetHandler(this);
			xmlParser.SetValidate(false);
			xmlParser.SetKeepWhitespace(false);
			xmlParser.SetConfig("CacheContent=false");
			jsonParser = new JsonEventReader();
			jsonParser.SetHandler(this);
			jsonParser.SetReportBrackets(false);
			jsonParser.SetConfig("CacheContent=false");
		}

		/// <summary>
		/// Set the user-specified char-set used by the parsers
		/// </summary>
		/// <param name="charset"></param>
		public void SetCharset(string charset) {
			xmlParser.SetConfig("Charset=" + charset);
			jsonParser.SetConfig("Charset=" + charset);
		}

		/// <summary>
		/// Set the content mime-type; this will drive the deserializer to return the correct form of objects
		/// </summary>
		/// <param name="contentType"></param>
		public void SetContentType(string contentType) {
			// A content type containing "json" in any case wins over "xml" or "atom"; anything
			// else is kept verbatim, and ReadChars() then records an error.
			bool p = AL.IsNullOrEmpty(contentType) || !contentType.ToLower().Contains("json");
			if (!p) {
				Format = "JSON";
			} else {
				// Unlike the json test, this check is case sensitive, so "XML" alone is kept as
				// the raw type.
				p = AL.IsNullOrEmpty(contentType) || !contentType.Contains("xml") && !contentType.Contains("atom");
				if (!p) {
					Format = "XML";
				} else {
					Format = contentType;
				}
			}
		}

		/// <summary>
		/// Sets flag to apply response body as 'Bulk Mode' on following entity body
		/// </summary>
		/// <param name="enabled"></param>
		public void SetAddHeaders(bool enabled) {
			this.bulkMode = enabled;
		}

		/// <summary>
		/// Sets the content stream for the entire result set
		/// </summary>
		/// <param name="stream"></param>
		public void SetResponse(HttpExchange stream) {
			contentStream = stream;
		}

		/// <summary>
		/// Node moniker; unused
		/// </summary>
		/// <param name="moniker"></param>
		public void ac(string moniker) {
		}

		/// <summary>
		/// Process a chunk of payload data read from a response content
		/// </summary>
		/// <param name="buffer"></param>
		/// <param name="offset"></param>
		/// <param name="length"></param>
		public void ReadChars(char[] buffer, int offset, int length) {
			// Once an error is recorded, every later chunk is dropped so gM() can report the first
			// failure.
			bool p = !(lastError == null);
			if (!p) {
				p = !Format.Equals("JSON");
				if (!p) {
					jsonParser.Feed(buffer, offset, length);
					jsonParser.Parse();
				} else {
					p = !Format.Equals("XML");
					if (!p) {
						// Inside a feed or entry the raw chunk is also kept, so I() can return the
						// markup text.
						p = !(feedState == 0);
						if (!p) {
							// Only the characters between offset and offset + length are appended.
							contentBuffer.Append(new string(buffer, offset, length));
							xmlParser.Feed(buffer, offset, length);
						} else {
							// Before a root is seen the chunk is parsed first; it is buffered only
							// if that parse moved feedState off -1.
							p = !(feedState == -1);
							if (!p) {
								xmlParser.Feed(buffer, offset, length);
								p = feedState == -1;
								if (!p) {
									contentBuffer.Append(new string(buffer, offset, length));
								}
							}
						}
					} else {
						TablesFeedReader reader = this;
						string code = "500";
						string message = "Invalid markup. Expected xml or json, but instead found [{0}].";
						object[] args = new object[1] {
							Format
						};
						reader.lastError = OperationErrors.Create(code, message, args);
					}
				}
			}
		}

		/// <summary>
		/// Returns the complete entry string as staged in input chunks
		/// </summary>
		/// <returns></returns>
		public string I() {
			string p = "";
			// Trims anything after the first "</entry>"; the 8 is the length of that tag, so it
			// stays in the result.
			int entryEnd = contentBuffer.IndexOf("</entry>");
			bool ax = entryEnd == -1 || contentBuffer.Length() <= entryEnd + 8;
			if (!ax) {
				contentBuffer.SetLength(entryEnd + 8);
			}
			// When no feed element is buffered, the entry text is wrapped in a feed element so the
			// result has a single feed root.
			ax = !(contentBuffer.IndexOf("<feed") == -1);
			if (!ax) {
				p = string.Concat(new string[3] {
					"<feed>",
					contentBuffer.ToString(),
					"</feed>"
				});
			} else {
				p = contentBuffer.ToString();
			}
			return p;
		}

		/// <summary>
		/// Returns the content body for the result set
		/// </summary>
		/// <returns></returns>
		public string o() {
			return contentBuffer.ToString();
		}

		/// <summary>
		/// Set the container moniker (eg. atom:"feed")
		/// </summary>
		/// <param name="moniker"></param>
		public void SetProtocolVersion(string moniker) {
			SetODataVersion(moniker);
		}

		/// <summary>
		/// Sets a flag indicating if the collected entities are emitted on completion
		/// </summary>
		/// <param name="enabled"></param>
		public void G(bool enabled) {
			outputEntities = enabled;
		}

		/// <summary>
		/// Sets the reader namespace; unused for tables
		/// </summary>
		/// <param name="readerNamespace"></param>
		public void SetUrl(string readerNamespace) {
		}

		/// <summary>
		/// Returns a flag indicating if the feed or entry element has been closed
		/// </summary>
		/// <returns></returns>
		public bool HasReadEnough() {
			return feedState == 1;
		}

		/// <summary>
		/// Reset the state
		/// </summary>
		public void T() {
			feedState = -1;
			documentKind = 0;
			entities.Clear();
			currentEntity = null;
			xmlParser.Reset();
			jsonParser.Reset();
		}

		/// <summary>
		/// Completion notification
		/// </summary>
		public void gM() {
			// A stored error is rethrown as OperationException, wrapping any other exception type, before any row
			// is emitted.
			bool p = lastError == null;
			if (!p) {
				p = lastError is OperationException;
				if (!p) {
					throw new OperationException("TablesReader", AL.ErrorMessage(lastError));
				}
				throw (OperationException)lastError;
			}
			// An entity built by Y() is added last so it is sorted together with the parsed ones.
			p = currentEntity == null;
			if (!p) {
				entities.Add(currentEntity);
			}
			p = !outputEntities;
			if (!p) {
				entities = this.SortByName(entities);
				for (int index = 0; index < entities.V(); index++) {
					// Attributes copied from the service document go out first, so the fixed
					// columns below overwrite any with the same name.
					KeyCursor attributeNames = entities.j(index).p.GetKeyCursor();
					while (attributeNames.MoveNext()) {
						string key = (string)attributeNames.Key();
						string value = (string)entities.j(index).p.Get(key);
						SetValue(key, value);
					}
					SetValue("href", entities.j(index).P);
					SetValue("name", entities.j(index).G);
					SetValue("title", entities.j(index).N);
					SetValue("kind", entities.j(index).O);
					SetValue("contenttype", Format);
					OrderedNameMap headers = null, cookies = null;
					if (bulkMode) {
						headers = contentStream.ResponseHeaders();
						cookies = contentStream.Cookies();
						bulkMode = false;
					}
					// Header positions are 1-based; the cookies entry takes the next position
					// after the last header, e.g. three headers put cookies at 4.
					int position = 0;
					if (headers != null) {
						KeyCursor headerNames = headers.GetKeyCursor();
						while (headerNames.MoveNext()) {
							position++;
							string headerName = (string)headerNames.Key();
							SetIndexedValue("odata:header_name", headerName, position);
							SetIndexedValue("odata:header_value", (string)headers.Get(headerName), position);
						}
					}

					if (cookies != null) {
						TextBuilder cookieText = new TextBuilder();
						KeyCursor cookieNames = cookies.GetKeyCursor();
						while (cookieNames.MoveNext()) {
							string cookieName = (string)cookieNames.Key();
							// Cookies are joined as "a=1; b=2", with no separator before the
							// first.
							cookieText.Append(cookieText.Length() > 0 ? "; " : "").Append(cookieName).Append("=").Append(cookies.Get(cookieName));
						}
						position++;
						SetIndexedValue("odata:header_name", "cookies", position);
						SetIndexedValue("odata:header_value", cookieText.ToString(), position);
					}
					CommitRow();
				}
				p = lastError == null;
				if (!p) {
					throw lastError is OperationException ? (OperationException)lastError : new OperationException("TablesReader", AL.ErrorMessage(lastError));
				}
			}
		}

		/// <summary>
		/// Returns a flag indicating if a feed or entry document has been detected
		/// </summary>
		/// <returns></returns>
		public bool u() {
			return !(documentKind == 0);
		}

		/// <summary>
		/// Reads the collection name (URI) information, if any, that is specified at the collection level
		/// </summary>
		/// <param name="url"></param>
		/// <param name="contentType"></param>
		public void Y(string url, string contentType) {
			// Content type decides the format here, with xml the default for anything not json.
			if (!AL.IsNullOrEmpty(contentType) && contentType.ToLower().Contains("json")) {
				Format = "JSON";
			} else {
				Format = "XML";
			}
			if (Format.Equals("XML")) {
				XmlItemReader reader = new XmlItemReader(Context);
				OrderedNameMap paths = new OrderedNameMap();
				paths.Put("/feed/title", "name");
				reader.SetMappings(paths, "/feed", false);
				reader.Parse(url);
				SimpleList<OperationItem> rows = reader.Items();
				currentEntity = new FeedTableEntry();
				// Without a feed title, the name falls back to the text after the last '/' of J.
				currentEntity.G = rows.Size() == 0 ? StringHelpers.Substring(ServiceRoot,
					ServiceRoot.LastIndexOf('/') + 1) : rows.Get(0).GetAttribute("name");
				// One trailing slash is dropped so the href matches the form of parsed entity
				// hrefs for the duplicate check in StartElement().
				currentEntity.P = ServiceRoot.EndsWith("/") ? StringHelpers.Substring(ServiceRoot, 0, ServiceRoot.Length - 1) : ServiceRoot;
				currentEntity.O = documentKind == 2 ? "Singleton" : "EntitySet";
			} else {
				throw new OperationException("OdataTablesReader", "JSON format is not supported for reading table data from feed.");
			}
		}

		/// <summary>
		/// Read a chuck of payload contnent and adds the chunk to a string buffer for later processing
		/// </summary>
		/// <param name="text"></param>
		public void Text(string text) {
			try {
				// Text is gathered only while documentKind is 0; once a feed or entry root is
				// found it is ignored.
				bool p = documentKind == 0;
				if (!p) {
					return;
				}
				p = lastError != null;
				if (!p) {
					textBuffer += text;
				}
			} catch (Exception e) {
				textBuffer = "";
				lastError = e;
			}
		}

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="text"></param>
		public void cn(string text) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="text"></param>
		public void cl(string text) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="code"></param>
		/// <param name="text"></param>
		public void R(int code, string text) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="text"></param>
		/// <param name="values"></param>
		public void eU(string text, string[] values) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="text"></param>
		public void a(string text) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="text"></param>
		public void cw(string text) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="text"></param>
		public void cd(string text) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="name"></param>
		/// <param name="value"></param>
		public void ey(string name, string value) { }

		/// <summary>
		/// Unused
		/// </summary>
		/// <param name="name"></param>
		/// <param name="value"></param>
		public void eF(string name, string value) { }

		/// <summary>
		/// Start of an xml element
		/// </summary>
		/// <param name="uri"></param>
		/// <param name="prefix"></param>
		/// <param name="elementName"></param>
		/// <param name="isEmpty"></param>
		public void StartElement(string uri, string prefix,
		                     string elementName,
		                     bool isEmpty) {
			try {
				bool p = !(lastError == null);
				if (!p) {
					// After the root closes, later start tags are ignored.
					p = !(feedState == 1);
					if (!p) {
						return;
					}
					// remove any prefix from element name
					elementName = StripPrefix(elementName);
					p = !(feedState == -1);
					if (!p) {
						// Only a feed or entry as the first, top-level element sets the document
						// kind; deeper ones do not.
						p = !currentPath.Equals("") || !elementName.Equals("feed") && !elementName.Equals("entry");
						if (!p) {
							p = !elementName.Equals("feed");
							if (!p) {
								documentKind = 1;
							} else {
								documentKind = 2;
							}
							feedState = 0;
						}
					}
					// Path tracking continues only for service documents; feed and entry documents
					// return here.
					p = documentKind == 0;
					if (!p) {
						return;
					}
					currentPath = currentPath + "/" + elementName;
					string path = currentPath.ToLower();
					p = !path.Equals("/service/workspace/collection") && !path.Equals("/service/workspace/singleton") && !path.Equals("/service/workspace/function-import");
					if (!p) {
						FeedTableEntry entity = new FeedTableEntry();
						for (int index = 0; index < xmlParser.AttributeCount(); index++) {
							string name = xmlParser.AttributeName(index);
							string value = xmlParser.AttributeValue(index);
							entity.p.Put(name, value);
						}
						string href = xmlParser.Attribute("href");
						// Relative hrefs are prefixed with J; any value starting with "http" is
						// kept as is.
						p = href.StartsWith("http");
						if (!p) {
							href = ServiceRoot + href;
						}
						entity.P = href;
						entity.G = xmlParser.Attribute("name");
						p = !elementName.ToLower().Equals("collection");
						if (!p) {
							entity.O = "EntitySet";
						} else {
							p = !elementName.ToLower().Equals("singleton");
							if (!p) {
								entity.O = "Singleton";
							} else {
								p = !elementName.ToLower().Equals("function-import");
								if (!p) {
									entity.O = "FunctionImport";
								}
							}
						}
						entities.Add(entity);
						// If Y() already made an entity with the same href, it is dropped so gM()
						// emits that table only once.
						p = currentEntity == null;
						if (!p) {
							p = !currentEntity.P.Equals(entity.P);
							if (!p) {
								// avoid duplicates, only want unique entity set names
								currentEntity = null;
							}
						}
					}
				}
			} catch (Exception e) {
				lastError = e;
			}
		}

		/// <summary>
		/// End of an xml element
		/// </summary>
		/// <param name="uri"></param>
		/// <param name="prefix"></param>
		/// <param name="elementName"></param>
		/// <param name="isEmpty"></param>
		public void EndElement(string uri, string prefix, string elementName,
		                     bool isEmpty) {
			try {
				bool p = documentKind == 0;
				if (!p) {
					// For feed or entry documents only the closing root tag matters: it moves
					// feedState to 1.
					p = feedState == 1 || !elementName.Equals("feed") && !elementName.Equals("entry");
					if (!p) {
						feedState = 1;
					}
					return;
				}
				string path = currentPath.ToLower();
				p = !path.Equals("/service/workspace/collection/title") && !path.Equals("/service/workspace/singleton/title") && !path.Equals("/service/workspace/function-import/title");
				if (!p) {
					// The title belongs to the entity added last in StartElement(); its text also becomes the
					// name when no name attribute was given.
					FeedTableEntry component = entities.W();
					p = !AL.IsNullOrEmpty(component.G);
					if (!p) {
						component.G = this.textBuffer;
					}
					component.N = this.textBuffer;
				}
				// remove leaf
				p = !(lastError == null);
				if (!p) {
					currentPath = StringHelpers.Substring(currentPath, 0, currentPath.LastIndexOf('/'));
				}
			} catch (Exception e) {
				lastError = e;
			}
			// Cleared after every end tag so text never carries into the next element.
			this.textBuffer = "";
		}

		/// <summary>
		/// Track the current node events for tracking queries
		/// </summary>
		/// <param name="name"></param>
		public void StartMember(string name) {
			try {
				bool p = !(lastError == null);
				if (!p) {
					p = name.Equals("");
					if (!p) {
						currentPath = currentPath + "/" + name;
					}
					// An empty name marks an array item; one under value or EntitySets starts a
					// new entity.
					p = !currentPath.ToLower().Equals("/json/value") && !currentPath.ToLower().Equals("/json/d/entitysets") && !currentPath.ToLower().Equals("/json/entitysets") || !name.Equals("");
					if (!p) {
						FeedTableEntry entity = new FeedTableEntry();
						entities.Add(entity);
					}
				}
			} catch (Exception e) {
				lastError = e;
			}
		}

		/// <summary>
		/// Track the end of the current node events for tracking queries
		/// </summary>
		/// <param name="name"></param>
		public void EndMember(string name) {
			try {
				// Children of value items fill the entity added last; name and tablename both set
				// its name.
				bool p = !currentPath.ToLower().StartsWith("/json/value/");
				if (!p) {
					FeedTableEntry entity = entities.W();
					p = !currentPath.ToLower().Equals("/json/value/name") && !currentPath.ToLower().Equals("/json/value/tablename");
					if (!p) {
						entity.G = AL.JsonUnescape(this.textBuffer, true);
					} else {
						p = !currentPath.ToLower().Equals("/json/value/title");
						if (!p) {
							entity.N = AL.JsonUnescape(this.textBuffer, true);
						} else {
							p = !currentPath.ToLower().Equals("/json/value/kind");
							if (!p) {
								entity.O = AL.JsonUnescape(this.textBuffer, true);
							} else {
								p = !currentPath.ToLower().Equals("/json/value/url");
								if (!p) {
									string url = AL.JsonUnescape(this.textBuffer, true);
									p = url.StartsWith("http");
									if (!p) {
										url = ServiceRoot + url;
									}
									entity.P = AL.JsonUnescape(url, true);
								}
							}
						}
					}
				} else {
					// Items of an EntitySets array are plain names; the href is J followed by that
					// name.
					p = !currentPath.ToLower().Equals("/json/d/entitysets") && !currentPath.ToLower().Equals("/json/entitysets") || !name.Equals("");
					if (!p) {
						FeedTableEntry entity = entities.W();
						entity.G = AL.JsonUnescape(this.textBuffer, true);
						entity.P = ServiceRoot + entity.G;
					}
				}
				// Array items did not add a path segment, so no segment is removed for them.
				p = lastError != null || name.Equals("");
				if (!p) {
					currentPath = StringHelpers.Substring(currentPath, 0, currentPath.LastIndexOf('/'));
				}
			} catch (Exception e) {
				lastError = e;
			}
			this.textBuffer = "";
		}

		/// <summary>
		///  Set the map key-value
		/// </summary>
		/// <param name="key"></param>
		/// <param name="value"></param>
		private void SetValue(string key, string value) {
			try {
				bool p = !(lastError == null);
				if (!p) {
					// Values go through AL.DecodeXmlEntities before being stored in the row.
					value = AL.DecodeXmlEntities(value);
					Context.SetOutput(key, value);
				}
			} catch (Exception e) {
				lastError = e;
			}
		}

		/// <summary>
		/// Set the map key-value for the associated column position
		/// </summary>
		/// <param name="key"></param>
		/// <param name="value"></param>
		/// <param name="position"></param>
		private void SetIndexedValue(string key, string value, int position) {
			try {
				bool p = !(lastError == null);
				if (!p) {
					value = AL.DecodeXmlEntities(value);
					Context.SetOutputAt(key, value, position);
				}
			} catch (Exception e) {
				lastError = e;
			}
		}

		private void CommitRow() {
			try {
				bool p = !(lastError == null);
				if (!p) {
					Context.Publish();
				}
			} catch (Exception e) {
				lastError = e;
			}
		}

		/// <summary>
		/// Sorting function
		/// </summary>
		/// <param name="source"></param>
		/// <returns></returns>
		private ODataList<FeedTableEntry> SortByName(ODataList<FeedTableEntry> source) {
			ODataList<FeedTableEntry> sorted = new ODataList<FeedTableEntry>();
			for (int index = 0; index < source.V(); index++) {
				FeedTableEntry entity = source.j(index);
				string name = entity.G;
				bool inserted = false;
				for (int position = 0; position < sorted.V(); position++) {
					FeedTableEntry current = sorted.j(position);
					// A name equal to an existing one is placed after it, so ties keep their input
					// order; names are compared with string.CompareTo.
					bool after = name.CompareTo(current.G) >= 0;
					if (!after) {
						sorted.Y(entity, position);
						inserted = true;
						break;
					}
				}
				bool done = inserted;
				if (!done) {
					sorted.Add(entity);
				}
			}
			return sorted;
		}

		/// <summary>  
		/// Remove the namespace prefix from an xml name  
		/// </summary>  
		/// <param name="name"></param>  
		/// <returns></returns>  
		private string StripPrefix(string name) {
			string result;
			bool noPrefix = name.IndexOf(':') == -1;
			if (!noPrefix) {
				// Keeps only the text after the first colon, e.g. "atom:feed" gives "feed".
				result = StringHelpers.Substring(name, name.IndexOf(':') + 1);
			} else {
				result = name;
			}
			return result;
		}

		public void X(string tableId) {
		}

		public void Finish() {

		}
	}
}
