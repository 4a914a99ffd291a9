/*
 * Turns XML reader callbacks into rows. OnElementBegin and OnElementEnd keep the current element
 * path in xpath_dsn, and OnCharacters and OnEntity gather text in xmlstr_path. When an element's
 * path equals a configured record path or matches a wildcard pattern, pending rows are flushed and
 * xml.i is called with that path. Values and attributes go through StoreValue and StoreAttribute,
 * which write under the flatten-key column from jsdn or, with includeNulls, under the raw path,
 * and FlushRecords sends rows to the sink or through background when set. mU must run before any
 * event, and WS afterwards to flush and rethrow any exception the callbacks stored in error.
 */
using System;
using JsonWriterSink = RssDataProvider.ConfigSource;

namespace RssDataProvider
{

	internal class XmlStream : XmlStreamBase, NativeXmlSettings
	{
		 /// <summary>
		 /// Flatten keys after NormalizeKeys, mapping a normalized path to a column name,
		 /// lowercased when lowerCaseValues is set.
		 /// </summary>
		 protected internal ClaimCollection jsdn;

		 protected internal bool includeNulls;

		 /// <summary>
		 /// Record paths without a wildcard; an element whose full path is listed here starts a
		 /// record.
		 /// </summary>
		 protected internal ObjectList xpath;
		 /// <summary>
		 /// Record paths that contain "%" (a "*" in the input), matched against element paths by
		 /// FindRepeatPath.
		 /// </summary>
		 protected internal ObjectList repeatLookAheads;
		 protected internal bool isUpdate;
		 private bool preserveWhitespace;
		 /// <summary>
		 /// When set, a record started from a matched path also gets a _repeatpath value, and a
		 /// wildcard match also gets _wildcardrepeatpath.
		 /// </summary>
		 private bool m_SupportWithPaths;

		 protected internal string m_NameSpace;

		 /// <summary>
		 /// Path whose text becomes m_MostRecentNS; RegisterPageProvider registers it with
		 /// m_NameSpace before the first row.
		 /// </summary>
		 protected internal string m_SiteXPath;

		 protected internal XmlStreamBase.NodeStack stackOfOuterNodes;

		 protected internal RowTable xml;

		 /// <summary>
		 /// Text of the element currently open; cleared when a child begins and after each element
		 /// ends.
		 /// </summary>
		 protected internal JsonBuilder xmlstr_path;

		 /// <summary>
		 /// Text the parent had gathered before a child began, put back into xmlstr_path when that
		 /// child ends.
		 /// </summary>
		 protected internal string xmlstr_append;

		 /// <summary>
		 /// When true, flatten-key values are stored as null instead of the gathered text.
		 /// </summary>
		 protected internal bool flattenOutput;

		 /// <summary>
		 /// Absolute path of the local names of the open elements, such as "/rss/channel/item".
		 /// </summary>
		 protected internal JsonBuilder xpath_dsn;

		 /// <summary>
		 /// Offset in xpath_dsn where each pushed step begins; xpstack_idx points at the top entry
		 /// and is -1 when empty.
		 /// </summary>
		 private int[] xpstack_start;

		 private int xpstack_idx;

		 protected internal bool lookForFlattenRecords = false;

		 protected internal bool lookAheads;

		 protected internal bool checkAttributes = false;

		 protected internal ClaimCollection m_AttributesToFlatten;

		 /// <summary>
		 /// Cache from element path to the repeat pattern FindRepeatPath found for it; only hits
		 /// are stored.
		 /// </summary>
		 protected internal ClaimCollection xpath_wt;

		 /// <summary>
		 /// Used as a set (values are ""): paths that received a child element, whose text
		 /// OnElementEnd does not store.
		 /// </summary>
		 protected internal ClaimCollection fek_ftsr;

		 /// <summary>
		 /// Set when "/" is a record path, so the first element starts a root record.
		 /// </summary>
		 protected internal bool handledBefore;

		 protected internal string m_MostRecentNS;

		 protected internal bool xmlns_done;

		 protected internal JsonWriterSink sink;

		 protected internal XmlReaderWrapper reader;

		 protected internal BackgroundRowPusher background;

		 protected internal string m_Node;

		 /// <summary>
		 /// Local name of the element that last matched a pattern ending in "/%", used to turn that
		 /// pattern back into a concrete path.
		 /// </summary>
		 protected internal string m_Node_Under_Consideration;

		 /// <summary>
		 /// Local name of the current element, with any prefix up to the first colon removed.
		 /// </summary>
		 protected internal string rfek;

		/// <summary>
		/// Sets up the reader, splits inputPath into plain and wildcard record paths, then resets
		/// the path state; an empty list makes "/" the only record path.
		/// </summary>
		public  virtual void mU(ItemList<string> inputPath)
		{
			 reader = new XmlReaderWrapper(this);
			 reader.SetIgnoreComments(false);
			 reader.SetIgnoreWhitespace(false);
			 reader.ReadSetting("CacheContent=False");
			 reader.ReadSetting("Charset=" + this.encoding);
			 reader.ReadSetting("StringProcessingOptions=1");
			 reader.ReadSetting("DisableEvalEntityEvent=True");
			 reader.ReadSetting("PreserveWhitespace=" + preserveWhitespace);
			 if (inputPath.Size() == 0)
			 {
				xpath.Add("/");
				handledBefore = true;
			 }
			 else
			 {
				RowEnumerator<string> it = inputPath.GetRowEnumerator();
				try
				{
					while (it.MoveNext())
					{
						string temp = it.Current;
						string formatted = XmlStreamBase.NormalizePath(temp, true);
						if (formatted.IndexOf(XmlStreamBase.keyPeriodProtector) > 0)
						{
							repeatLookAheads.Add(formatted);
						}
						else
						{
							xpath.Add(formatted);
							// A one-character normalized path can only be "/", the root.
							if (formatted.Length == 1)
							{
								handledBefore = true;
							}
						}
					}
				}
				finally
				{
					if (it != null)
					{
						((IDisposable)it).Dispose();
					}
				}
			 }
			 xml.h();
			 xpath_dsn.SetLength(0);
			 // Starts with room for 64 nesting levels; OnElementBegin doubles it when full.
			 xpstack_start = new int[64];
			 xpstack_idx = -1;
			 lookForFlattenRecords = jsdn != null && jsdn.Count > 0;
			 lookAheads = repeatLookAheads != null && repeatLookAheads.T() > 0;
		}

		/// <summary>
		/// Ends the stream: flushes any rows still held, then rethrows the exception stored by a
		/// callback, if any.
		/// </summary>
		public  virtual void WS()
		{
			 if (xml.u() || xml.V())
			 {
				xml.G();
				FlushRecords();
			 }
			 xml.h();
			 this.ThrowIfFailed();
		}

		/// <summary>
		/// This accessor, WZ, mK and mg throw FtpException on every call, pointing to
		/// XmlStreamFlatten or XmlStreamAggregate.
		/// </summary>
		public  virtual ColumnMap<string, string> WI()
		{
			throw new FtpException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}

		public  virtual ColumnMap<string, string> WZ()
		{
			throw new FtpException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}

		public  virtual void mp(ClaimCollection inf)
		{
			 ApplyFlattenKeys(inf, true);
		}

		 protected internal void ApplyFlattenKeys(ClaimCollection inf, bool compactPath)
		 {
			 jsdn = NormalizeKeys(inf, lowerCaseValues, compactPath);
			 lookForFlattenRecords = inf != null && inf.Count > 0;
			 if (lookForFlattenRecords)
			 {
				 ClaimEnumerator it = jsdn.GetKeyEnumerator();
				 while (it.MoveNext())
				 {
					string temp = (string)it.GetCurrent();
					if (temp.Contains("[@"))
					{
						 int at = temp.LastIndexOf('/');
						 int atat = StringHelper.Substring(temp, at).IndexOf("[@");
						 if (atat > 0)
						 {
							checkAttributes = true;
							if (m_AttributesToFlatten == null)
							{
								m_AttributesToFlatten = new ClaimCollection();
							}
							m_AttributesToFlatten.Put(StringHelper.Substring(temp, 0, at + atat), "");
						 }
					}
				 }
			 }
		 }

		public  virtual void mK(bool newState)
		{
			throw new FtpException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}

		public  virtual void mg(ClaimCollection newVal)
		{
			throw new FtpException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}

		public  virtual void OnCharacters(string nodeName)
		{
			 if (this.error != null)
			 {
				return;
			 }
			 try
			 {
				xmlstr_path.Append(nodeName);
			 }
			 catch (Exception ex)
			 {
				 error = ex;
			 }
		}

		public  virtual void OnElementBegin(string ns, string nodeName, string qname, bool flatten)
		{
			 if (this.error != null)
			 {
				return;
			 }
			 // Text gathered before this child belongs to the parent; it is saved aside so the
			 // child starts with an empty buffer.
			 if (xmlstr_path.Length() > 0)
			 {
				 xmlstr_append = xmlstr_path.ToString();
				 xmlstr_path.SetLength(0);
				flattenOutput = false;
			 }
			 flattenOutput = flatten;
			 try
			 {
				// Grows the offset stack before PushPath writes the next slot.
				if (xpstack_idx == (xpstack_start.Length - 1))
				{
					DoubleXPathStack();
				}
				int colonIdx = nodeName.IndexOf(':');
				if (colonIdx > 0)
				{
					rfek = StringHelper.Substring(nodeName, colonIdx + 1);
				}
				else
				{
					rfek = nodeName;
				}
				stackOfOuterNodes.Push(rfek);

				 string elementPath = null;
				 // With no parent text pending, the parent path is marked as a container so its
				 // empty or whitespace text is not stored when it ends.
				 if (xmlstr_append == null)
				 {
					 m_Node = xpath_dsn.ToString();

					if (fek_ftsr.Contains(m_Node) == false)
					{
						fek_ftsr.Put(m_Node, "");
					}
					// Under a pattern ending in "/%", the concrete parent path is marked as well,
					// built by swapping the trailing "%" for the matched element's name.
					if (lookAheads && xml.o().Equals(m_Node) && m_Node.EndsWith("/" + XmlStreamBase.keyPeriodProtector))
					{
						 elementPath = StringHelper.Substring(m_Node, 0, m_Node.Length - 1) + m_Node_Under_Consideration;
						 fek_ftsr.Put(elementPath, "");
					}
				 }
				 else
				 {
					// A flattened parent that has text keeps its own value, so it is no longer
					// treated as a container.
					if (flatten && fek_ftsr.ContainsKey(xpath_dsn.ToString()))
					{
						fek_ftsr.Remove(xpath_dsn.ToString());
					}
				 }

				if (handledBefore && xml.u() == false && xpath_dsn.Length() == 0)
				{
					xml.i("/");
				}

				PushPath("/" + rfek);
				elementPath = xpath_dsn.ToString();
				// A wildcard match different from xml.o() starts a new record: xpath_dsn is
				// replaced by the pattern and the offset stack is rebuilt from its slashes.
				// Example: "/rss/%" has slashes at 0 and 4, giving offsets [0, 4] and xpstack_idx
				// 1, so later PopPath calls cut the pattern back step by step.
				if (lookAheads)
				{
					 string search_rfek = FindRepeatPath(elementPath);
					if (!JsonText.IsNullOrEmpty(search_rfek))
					{
						if (xml.o().Equals(search_rfek) == false)
						{
							FlushRecords();
							xml.i(search_rfek);
							if (m_SupportWithPaths)
							{
								 JsonBuilder appendPath = new JsonBuilder();

								// Concrete path of the open elements, such as "/rss/channel/item",
								// as opposed to the pattern.
								for (int i = 0;i < stackOfOuterNodes.Count();++i)
								{
									appendPath.Append("/").Append(stackOfOuterNodes.GetName(i));
								}

								xml.q(search_rfek + "[_repeatpath]", "_repeatpath", appendPath.ToString());
								xml.q(search_rfek + "[_wildcardrepeatpath]", "_wildcardrepeatpath", JsonText.Replace(search_rfek, "%", "*"));
							}
							xpath_dsn.SetLength(0);
							xpath_dsn.Append(search_rfek);
							 int idx = -1;
							xpstack_idx = -1;
							do
							{
								idx++;
								idx = search_rfek.IndexOf('/', idx);
								if (idx >= 0)
								{
									xpstack_idx++;
									xpstack_start[xpstack_idx] = idx;
								}
							} while (idx >= 0);
							m_Node_Under_Consideration = rfek;
						}
					}
				}
				 
				// elementPath is the concrete path taken before any pattern swap, so plain record
				// paths match on real names.
				if (xpath.Contains(elementPath))
				{
					FlushRecords();
					if (m_SupportWithPaths && xml.o().Equals(elementPath) == false)
					{
						xml.i(elementPath);
						xml.q(elementPath + "[_repeatpath]", "_repeatpath", elementPath);
					}
					else
					{
						xml.i(elementPath);
					}
				}
				if (isUpdate)
				{
					 AddAttributes();
				}
			 }
			 catch (Exception ex)
			 {
				 error = ex;
			 }
		}

		public  virtual void OnElementEnd(string ns, string nodeName, string qname, bool flatten)
		{
			 if (this.error != null)
			 {
				return;
			 }
			 if (nodeName.IndexOf(':') > 0)
			 {
				rfek = StringHelper.Substring(nodeName, nodeName.IndexOf(':') + 1);
			 }
			 else
			 {
				rfek = nodeName;
			 }
			 string path = xpath_dsn.ToString();
			 bool sinkSend = false;
			 // Closing the element that xml.o() names: its text is stored unless it is a
			 // container, and sinkSend prevents a second store below.
			 if (xml.u() == true && path.Equals(xml.o()))
			 {
				try
				{
					if (fek_ftsr.ContainsKey(path) == false)
					{
						this.StoreValue(rfek);
					}
					xml.G();
					sinkSend = true;
				}
				catch (Exception ex)
				{
					this.error = ex;
				}
			 }

			 // Only one step left on the path stack: the value is stored in a root record,
			 // otherwise pending rows are flushed, and the method returns after popping.
			 if (xpstack_idx == 0)
			 {
				try
				{
					if (handledBefore && xml.u() == true)
					{
						this.StoreValue(rfek);
					}
					else
					{
						FlushRecords();
					}
					flattenOutput = false;
					xmlstr_path.SetLength(0);
					stackOfOuterNodes.Pop();
					this.PopPath();
					return;
				}
				catch (Exception ex)
				{
					this.error = ex;
				}
			 }
			 else if (lookAheads && path.EndsWith("/" + keyPeriodProtector) == true)
			 {
				if (fek_ftsr.ContainsKey(StringHelper.Substring(path, 0, path.Length - 1) + rfek) == true)
				{
					stackOfOuterNodes.Pop();
					this.PopPath();
					return;
				}
			 }
			 else if (fek_ftsr.ContainsKey(path) == true)
			 {
				stackOfOuterNodes.Pop();
				this.PopPath();
				return;
			 }

			 try
			 {
				if (sinkSend == false)
				{
					this.StoreValue(rfek);
				}
			 }
			 catch (Exception ex)
			 {
				this.error = ex;
			 }
			 flattenOutput = false;
			 xmlstr_path.SetLength(0);
			 // Puts the parent's earlier text back so later text appends to it: "<p>Hi
			 // <b>x</b>!</p>" leaves "Hi !" for p.
			 if (this.xmlstr_append != null)
			 {
				xmlstr_path.Append(xmlstr_append);
				this.xmlstr_append = null;
			 }
			 stackOfOuterNodes.Pop();
			 this.PopPath();
		}

		public  void OnEntity(string ns, string value)
		{
			 if (this.error != null)
			 {
				return;
			 }
			 xmlstr_path.Append(value);
		}

		/// <summary>
		/// These callbacks ignore their events, so comments, whitespace, declarations and
		/// processing instructions add nothing to a row.
		/// </summary>
		public  void OnText(string id)
		{
		}

		public  void OnAttribute(int strSize, string str)
		{
		}

		public  void OnElementStart(string name, string[] values)
		{
		}

		public  void OnProcessingInstruction(string msg)
		{
		}

		public  void OnWhitespace(string msg)
		{
		}

		public  void OnEvdefen(string msg)
		{
		}

		public  void OnDeclaration(string name, string systemid)
		{
		}

		public  void OnComment(string cnt)
		{
		}

		 protected internal virtual void AddAttributes()
		 {
			 int as1 = reader.GetAttributeCount(); //attributes size
			 for (int i = 0;i < as1;i++)
			 {
				 string path_value = xpath_dsn.ToString() + "@" + reader.GetAttributeName(i);
			 	if (checkAttributes && m_AttributesToFlatten.ContainsKey(path_value))
				{
					for (int k = 0;k < as1;k++)
					{
						string size_appended = "";
						if (i == k)
						{
							continue;
						}
						size_appended = "[@" + reader.GetAttributeName(k) + "=" + reader.GetAttributeValue(k) + "]";
						string path_s_a = path_value + size_appended;
						if (jsdn.ContainsKey(path_s_a))
						{
							StoreAttribute(path_s_a, reader.GetAttributeName(i), reader.GetAttributeValue(i), true);
						}
					}
				}
				this.StoreAttribute(path_value, reader.GetAttributeName(i), reader.GetAttributeValue(i));
			 }
		 }
		 protected internal virtual void StoreValue(string keyname)
		 {
			StoreValue(keyname, false);
		 }
		/// <summary>
		/// A path that is a flatten key is stored under its column; otherwise, with includeNulls, a
		/// non-exact call and xml.u() true, it is stored under the path itself. A pattern path
		/// "/rss/%" with keyname "title" becomes "/rss/title".
		/// </summary>
		protected internal virtual void StoreValue(string keyname, bool exact)
		{
			string full = xpath_dsn.ToString();
			if (!xmlns_done && !JsonText.IsNullOrEmpty(m_SiteXPath) && m_SiteXPath.Equals(full))
			{
				m_MostRecentNS = xmlstr_path.ToString();
			}
			if (lookForFlattenRecords && jsdn.ContainsKey(full))
			{
				xml.q(full, (string)jsdn.Get(full), flattenOutput ? null : xmlstr_path.ToString());
			}
			else if (includeNulls && !exact && xml.u())
			{
				 if (lookAheads && repeatLookAheads.Contains(full) && full.EndsWith("/" + XmlStreamBase.keyPeriodProtector))
				 {
					 full = StringHelper.Substring(full, 0, full.Length - 1) + keyname;
				 }
				xml.u(full, xmlstr_path.ToString());
			}
		}

		protected internal virtual void StoreAttribute(string path, string name, string val)
		{
			StoreAttribute(path,name,val,false);
		}

		protected internal virtual void StoreAttribute(string path, string name, string val, bool exact)
		{
			string attrName = null;
			if (lookForFlattenRecords && jsdn.ContainsKey(path))
			{
				xml.q(path, (string)jsdn.Get(path), val);
			}
			else if (includeNulls && !exact && xml.u())
			{
				 if (lookAheads && path.Contains(XmlStreamBase.keyPeriodProtector))
				 {
				 	if (path.StartsWith(xml.o() + "@"))
				 	{
						attrName = name;
					}
					path = JsonText.Replace(path, XmlStreamBase.keyPeriodProtector, "");
				 }
				xml.q(path, attrName, val);
			}
		}

		/// <summary>
		/// Records where the step starts before appending it: "/rss" plus "/channel" saves offset
		/// 4, and PopPath truncates back to length 4.
		/// </summary>
		protected internal  void PushPath(string _tagName)
		{
			xpstack_idx++;
			xpstack_start[xpstack_idx] = xpath_dsn.Length();
			xpath_dsn.Append(_tagName);

		}

		protected internal  void PopPath()
		{
			if (xpstack_idx < 0)
			{
				return;
			}
			xpath_dsn.SetLength(xpstack_start[xpstack_idx]);
			xpstack_idx--;
		}

		 /// <summary>
		 /// Each pass sends one row; the namespace alias is registered before the first.
		 /// </summary>
		 protected internal virtual void FlushRecords()
		 {
			while (xml.V())
			{
				this.RegisterPageProvider();
				IConnectionSettings2 msg = sink.GetOutput();
				msg.SetVectorItems(true);
				msg.SetColumnNames(xml.P());
				msg.SetColumnValues(xml.x());
				if (background == null)
				{
					sink.PushRow();
				}
				else
				{
					background.Push(sink);
				}
			}
		}

		 protected internal  void RegisterPageProvider()
		 {
			// xmlns_done keeps this to one registration per stream.
			if (!xmlns_done && !JsonText.IsNullOrEmpty(m_MostRecentNS))
			{
				IAliasRegistry fo = (IAliasRegistry)sink.GetObject("PAGEPROVIDER");
				fo.Register(JsonText.NamespaceAlias(m_NameSpace, m_MostRecentNS));
				xmlns_done = true;
			}
		 }

		 private void DoubleXPathStack()
		 {
			 int moreSpace = xpstack_start.Length * 2;
			 int[] tempXpstack = new int[moreSpace];
			 int i = 0;
			 // Copies only the live entries, 0 through xpstack_idx.
			 while (i <= xpstack_idx)
			 {
				tempXpstack[i] = xpstack_start[i];
				i++;
			 }
			 xpstack_start = tempXpstack;
		 }

		 /// <summary>
		 /// Returns the first pattern in list order that matches. A pattern ending in "%" must also
		 /// have the same number of slashes, so "/rss/%" cannot match the deeper "/rss/item/title".
		 /// Misses are not cached and rescan the list each time.
		 /// </summary>
		 private string FindRepeatPath(string val_to_check)
		 {
			 string msg;
			 if (xpath_wt.ContainsKey(val_to_check))
			 {
				 msg = (string)xpath_wt.Get(val_to_check);
			 }
			 else
			 {
				 for (int i = 0;i < repeatLookAheads.T();i++)
				 {
					if (JsonText.MatchesPattern((string)repeatLookAheads.i(i), val_to_check) && (((string)repeatLookAheads.i(i)).EndsWith(keyPeriodProtector) == false || SameDepth(val_to_check,(string)repeatLookAheads.i(i))))
					{
						xpath_wt.Put(val_to_check, repeatLookAheads.i(i));
						 return (string)repeatLookAheads.i(i);
					}
				 }
				msg = null;
			 }
			 return msg;
		 }

		 /// <summary>
		 /// Both counts start at -1, so only their difference matters.
		 /// </summary>
		 private bool SameDepth(string xpq, string er)
		 {
			 int xpqSlashCnt = -1;
			 int erSlashCnt = -1;
			 for (int i = 0;i < xpq.Length;i++)
			 {
				if (xpq[i] == '/')
				{
					xpqSlashCnt++;
				}
			 }
			 for (int i = 0;i < er.Length;i++)
			 {
				if (er[i] == '/')
				{
					erSlashCnt++;
				}
			 }

			 return xpqSlashCnt == erSlashCnt;
		 }

		public static int DEFAULT_XML_FLATTENED_FIELD_LIMIT = RowTable.f;

		public static int DEFAULT_XML_OUTPUT_FIELD_LIMIT = RowTable.A;
	}

}
