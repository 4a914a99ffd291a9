/*
 * Builds, reads and collects XML addressed by slash-separated XPath steps. XPathXmlBuilder turns
 * each XPath step, with an optional [index] and @attribute, into an element tree held as a list of
 * root elements, and serializes it with an optional XML declaration. XmlContentHandler is a parse
 * callback: it tracks the path of open elements and stores the text and attribute values of
 * elements whose path matches a registered XPath, grouped by path. XmlRecordReader drives a
 * MetadataAdapter cursor and expands XPaths into indexed paths. It builds one column map per
 * matched row, merging repeated columns into lists. Every reader getter reads the cursor after the
 * last PushPath, so the order of PushPath calls decides what each read returns.
 */
using System;
using System.Text;

namespace SharePointProvider
{ 
	/// <summary> Constructs an XML document from XPath strings.</summary>
	internal class XPathXmlBuilder {
		/// <summary>
		/// Top-level elements in the order they were added; AddXPath looks for the first non-empty
		/// step of every path among them, and ToString writes each of them in this order.
		/// </summary>
		private ValueList nodeRootList;    //added to support xml documents with multiple
		//root nodes

		private XmlElement currentNode = null;    //Node currently being modified/added
		/// <summary>
		/// Read only by ToString, where true emits the XML declaration; SetHeaderEnabled sets it
		/// and it starts as true.
		/// </summary>
		private bool overwriteNode = true;    //Whether or not to write the XML declaration
		/// <summary>
		/// Switches on the Row branches in AddXPath, where repeated elements are placed as Row
		/// children of one root; SetRowMode sets it.
		/// </summary>
		private bool singleRootElement = false;    //Whether or not repeated elements are
        //written as Row elements of a single root (default is false)
        public XPathXmlBuilder()
        {
            nodeRootList = new ValueList();
        }

		/// <summary> Adds the specified XPath to the XML document, overwriting
		/// existing values.
		/// </summary>
        public void AddValue(System.String xpath, System.String value_Renamed)
        {
            // Always passes true, which reaches every XmlElement created for the path and, for an
            // existing final node, SetRawMode.
            AddXPath(xpath, value_Renamed, true);
        }

		/// <summary> Adds the specified XPath to the XML document.</summary>
		/// <param name="xpath">the XPath to add to the document
		/// </param>
		/// <param name="value">the value of the element located at the end of the xpath
		/// </param>
		/// <param name="overwrite">whether or not to overwrite values if the specified
		/// node already exists.
		/// </param>
		
		public void  AddXPath(System.String xpath, System.String value, bool overwrite)
		{
			// A DataException raised inside, such as a bad index in GetNodeIndex, is rethrown
			// below as an ActivityException with "Error adding XPath: " in front of its text.
			try
			{
				// Tokens come from StringUtil.b with '/' and are walked left to right; empty
				// tokens are skipped, and currentNode carries the position from one token to the
				// next.
				System.String[] nodeNameTokens = StringUtil.b(xpath, false, '/');
				
				//Loop over each token (xpath element), until
				//the different element are found then create
				//all the nodes.
				for (int tokenCount = 0; tokenCount < nodeNameTokens.Length; tokenCount++)
				{
					System.String nextToken = nodeNameTokens[tokenCount];
					
					if (nextToken.Equals(""))
					{
						continue;
					}

					// Each token is split into name, index and attribute. For "item[2]", '[' is at
					// 4, so the name comes from positions 0 to 4 and the index from between the
					// brackets.
					System.String nextNodeName = GetNodeName(nextToken);
					// With no '[' the index stays 0, so an unindexed step always means the first
					// element of that name.
					int nextNodeIndex = 0;
					if (nextToken.IndexOf('[') > - 1)
					{
						nextNodeIndex = GetNodeIndex(nextToken);
					}
					System.String nextAttribute = GetAttribute(nextToken);
					
					// currentNode is null only for the first non-empty token, because it is reset
					// after every path, so that token is matched against the roots instead of
					// against children.
					if (this.currentNode == null)
					{
						//Loop over the root nodes to determine whether or not
						//portions of the xpath already exist.
						int extantNodeCount;
						// A root matches when its name equals the step and its position in the
						// root list equals the step's index. In row mode any root whose first
						// child is named "Row" matches, whatever its name.
						for (extantNodeCount = 0; extantNodeCount < this.nodeRootList.e(); extantNodeCount++)
						{
							XmlElement nextExtantNode = (XmlElement) this.nodeRootList.s(extantNodeCount);
							
							if ((nextExtantNode.GetElementName().Equals(nextNodeName) && nextNodeIndex == extantNodeCount) || (singleRootElement && nextExtantNode.GetChildren().e() > 0 && nextExtantNode.GetChild(0).GetElementName().Equals("Row")))
							{
								this.currentNode = nextExtantNode;
								
								//Break out of the loop
								break;
							}
						}
						
						// Outside row mode, empty roots with the step's name are added while
						// nodeRootList.e() is below the index, so that the new root lands at the
						// requested root position.
						while (!singleRootElement && this.nodeRootList.e() < nextNodeIndex)
						{
							this.nodeRootList.Add(new XmlElement(nextNodeName, "", "", null, overwrite));
						}
						//Since this is the first node, make sure it gets inserted
						//into the node list.
						if (this.currentNode == null)
						{
							// No root matched: a new root carrying the value and attribute becomes
							// the current node and is added to the root list.
							this.currentNode = new XmlElement(nextNodeName, value, nextAttribute, null, overwrite);
							this.nodeRootList.Add(this.currentNode);
						}
						else
						{
							// A matched root gets the value as an attribute when
							// StringUtil.kn(nextAttribute) is false; otherwise its text is left as
							// it is.
							if (!StringUtil.kn(nextAttribute))
							{
								this.currentNode.AddAttribute(nextAttribute, value);
							}
							else if (singleRootElement && nextNodeIndex > 0 && this.currentNode.GetChild(0).GetElementName().Equals("Row"))
							{
								// Row mode with an index above 0 on a root that already holds
								// Rows: a new Row child takes the value and becomes the current
								// node.
								XmlElement newNode = new XmlElement("Row", value, nextAttribute, null, overwrite);
								this.currentNode.AddChild(newNode);
								this.currentNode = newNode;
							}
						}
					}
					else
					{
						// matchCounter starts at -1, so after k same-named children it equals k-1
						// and can be compared directly with the zero-based index; matchNode keeps
						// the position of the last match.
						bool matchedNow = false;
						int matchCounter = -1;
						int matchNode = -1;
						//Loop over the child nodes of the current node
						//and try and find a pre-existing node that matches.
						for (int counter = 0; matchCounter < nextNodeIndex && counter < this.currentNode.GetChildren().e(); counter++)
						{
							// The loop stops once matchCounter reaches the index. Example:
							// children a, b, a and step "a[1]" give matchCounter 0 at position 0,
							// then 1 at position 2, so matchNode is 2.
							if (this.currentNode.GetChild(counter).GetElementName().Equals(nextNodeName))
							{
								matchedNow = true;
								matchCounter++;
								matchNode = counter;
							}
						}
						// No child has this name yet, so the whole run of same-named children up
						// to the index must be created.
						if (!matchedNow)
						{
							if (singleRootElement)
							{
								
								// In row mode, a "Row" step whose index equals nodeRootList.e()
								// wraps the raw text of every root named like the current node
								// into Row children of the first root. matchCounter is raised once
								// per wrapped root, and nodeRootList.P(1) is then called.
								if (this.nodeRootList.e() == nextNodeIndex && nextNodeName.Equals("Row"))
								{
									for (int counter = 0; counter < this.nodeRootList.e(); counter++)
									{
										XmlElement nextRoot = (XmlElement) this.nodeRootList.s(counter);
										if (nextRoot.GetElementName().Equals(currentNode.GetElementName()))
										{
											XmlElement newValue = new XmlElement("Row", nextRoot.GetRawText());
											((XmlElement) nodeRootList.s(0)).AddChild(newValue);
											matchCounter++;
										}
									}
									this.nodeRootList.P(1);
								}
							}
							// Empty same-named children are added until matchCounter is index-1,
							// so the new node lands at the index. Example: no match (-1) and index
							// 2 add two empty children, and the new node becomes the third.
							while (matchCounter < nextNodeIndex - 1)
							{
								XmlElement newNode = new XmlElement(nextNodeName, "", "", null, overwrite);
								currentNode.AddChild(newNode);
								matchCounter++;
							}
							// The value becomes the element text only when
							// StringUtil.kn(nextAttribute) is true; otherwise the text is empty
							// and the value goes to the attribute on the next line.
							XmlElement temp = new XmlElement(nextNodeName, (StringUtil.kn(nextAttribute))?value:"", null, null, overwrite);
							temp.AddAttribute(nextAttribute, (!StringUtil.kn(nextAttribute))?value:"");
							
							currentNode.AddChild(temp);
							// Descending here makes the new node the parent for the following
							// token.
							this.currentNode = temp;
						}
						else
						{
							// The indexed child already exists: an intermediate step only
							// descends, so text and attributes already on the path stay unchanged.
							if (matchCounter == nextNodeIndex)
							{
								// Only the last token writes the value, either to the attribute or
								// as text, and passes the overwrite flag to SetRawMode.
								if (tokenCount == (nodeNameTokens.Length - 1))
								{
									this.currentNode = this.currentNode.GetChild(matchNode);
									if (!StringUtil.kn(nextAttribute))
									{
										this.currentNode.AddAttribute(nextAttribute, value);
									}
									else
									{
										this.currentNode.SetText(value);
									}
									this.currentNode.SetRawMode(overwrite);
								}
								else
								{
									this.currentNode = this.currentNode.GetChild(matchNode);
								}
							}
							else if (matchCounter < nextNodeIndex)
							{
								// Fewer same-named children exist than the index needs; a Row step
								// in row mode is appended, and it becomes the current node only
								// when more tokens follow.
								if (nextNodeName.Equals("Row") && this.singleRootElement)
								{
									XmlElement newNode = new XmlElement(nextNodeName, value, nextAttribute, null, overwrite);
									this.currentNode.AddChild(newNode);
									if (tokenCount < (nodeNameTokens.Length - 1))
									{
										this.currentNode = newNode;
									}
								}
								else if (this.singleRootElement && nextNodeIndex > 0 && this.currentNode.GetChild(0).GetChildren().e() > 0 && this.currentNode.GetChild(0).GetChild(0).GetElementName().Equals("Row"))
								{
									//We are dealing with repeating tables here so we need to append the new row to the correct table.
									this.currentNode = this.currentNode.GetChild(matchNode);
									// The new Row is added under the matched table child, which
									// becomes the parent, and the Row becomes the current node.
									XmlElement newNode = new XmlElement("Row", value, nextAttribute, null, overwrite);
									currentNode.AddChild(newNode);
									this.currentNode = newNode;
								}
								else
								{
									// Same padding as for a missing name, counting from the
									// existing matches. Example: one match (0) and index 3 add two
									// empty children, and newNode2 becomes the fourth.
									while (matchCounter < nextNodeIndex - 1)
									{
										XmlElement newNode = new XmlElement(nextNodeName, "", "", null, overwrite);
										currentNode.AddChild(newNode);
										matchCounter++;
									}
									XmlElement newNode2 = new XmlElement(nextNodeName, value, nextAttribute, null, overwrite);
									currentNode.AddChild(newNode2);
									this.currentNode = newNode2;
								}
							}
							else
							{
								throw new DataException("Invalid Xpath", "XPath index is invalid." + "  You have skipped a repeated element.");
							}
						}
					}
				}
				// Cleared after each path so the next AddXPath call starts again from the roots.
				this.currentNode = null;
			}
			catch (DataException pde)
			{
				// The text from pde.j() is kept after the "Error adding XPath: " prefix.
				throw new ActivityException("Error adding XPath: " + pde.j());
			}
		}
		/// <summary> Parses the attribute name out of the XPath element passed in.</summary>
		/// <param name="nodeName">the XML element name retrieved from an XPath
		/// </param>
		/// <returns> the attribute name if found or an empty string
		/// </returns>
		private System.String GetAttribute(System.String nodeName)
		{
			// The attribute is everything after the first '@' in the token, so "item@id" gives the
			// text from position 5, and a token without '@' gives "".
			int attyStart = nodeName.IndexOf('@');
			
			if (attyStart == - 1)
			{
				return "";
			}
			
			System.String retStr = StringHelper.O(nodeName, attyStart + 1);
			
			return retStr;
		}

		

		/// <summary> Parses the index of the XML element </summary>
		/// <param name="nodeName">
		/// </param>
		private int GetNodeIndex(System.String nodeName)
		{
			// Only the first '[' and first ']' are used; if either is missing the index text stays
			// "0", so "item[" yields index 0.
			int bracketStart = nodeName.IndexOf('[');
			int bracketEnd = nodeName.IndexOf(']');
			System.String index = "0";
			if (bracketStart >= 0 && bracketEnd >= 0)
			{
				index = StringHelper.k(nodeName, bracketStart + 1, bracketEnd);
			}
			int tableIndex;
			try
			{
				// Any exception from StringUtil.kQ on the bracket text, such as a predicate like
				// [@id='x'], becomes a DataException naming the whole step.
				tableIndex = StringUtil.kQ(index);
			}
			catch (System.Exception)
			{
				throw new DataException("MIRORELXmlWriter Error", "Illegal XPath, predicate only supports indicies. XPath=" + nodeName);
			}
			
			return tableIndex;
		}

		/// <summary> Retrieves and sets the next node name from the XPath element
		/// passed in.
		/// </summary>
		/// <param name="xpathNode">the string containing the XML element name in an XPath
		/// </param>
		/// <returns> the assigned node name
		/// </returns>
		
		private System.String GetNodeName(System.String xpathNode)
		{
			// The name ends at the first '[' if there is one, otherwise at the first '@',
			// otherwise it is the whole token; so "item[2]@id" and "item@id" both give the text
			// before position 4.
			int openBracketPos = xpathNode.IndexOf('[');
			
			System.String newNode;
			if (openBracketPos >= 0)
			{
				newNode = StringHelper.k(xpathNode, 0, openBracketPos);
			}
			else
			{
				if (xpathNode.IndexOf('@') >= 0)
				{
					int atChar = xpathNode.IndexOf('@');
					newNode = StringHelper.k(xpathNode, 0, atChar);
				}
				else
				{
					newNode = xpathNode;
				}
			}
			
			return newNode;
		}

		
		/// <summary> Whether or not the XML declaration is written.
		/// The initial state is true.
		/// </summary>
		public void  SetHeaderEnabled(bool overwrite)
		{
			// Only ToString reads this flag; the parameter name does not match its use, which is
			// the XML declaration switch.
			this.overwriteNode = overwrite;
		}

		/// <summary> Whether or not repeated elements are written as Row elements
		/// of a single root element.
		/// </summary>
		public void  SetRowMode(bool singleRow)
		{
			this.singleRootElement = singleRow;
		}

		

		/// <summary> Converts the built document to an xml string</summary>
		/// <returns> the built document in string form
		/// </returns>
		override public System.String ToString()
		{
			// Output is the optional declaration followed by each root written in list order with
			// an empty first argument to WriteTo; an empty root list gives just the declaration or
			// an empty string.
			TextBuffer sb = new TextBuffer();
			
			if (this.overwriteNode)
			{
				sb.fV("<?xml version=\"1.0\" encoding=\"" + "utf-8" + "\"?>");
			}
			
			for (int counter = 0; counter < this.nodeRootList.e(); counter++)
			{
				((XmlElement) nodeRootList.s(counter)).WriteTo("", sb);
			}
			return sb.ToString();
		}
	}


	/// <summary> Collects the content of elements whose paths match the
	/// registered XPaths while a document is parsed.
	/// </summary>
	internal class XmlContentHandler : IMetadataCallback {
		/// <summary>
		/// Created afresh by every Initialize call with this handler as its callback, so parse
		/// events come back to MatchPath, WriteValue and EndElement.
		/// </summary>
		protected internal MetadataAdapter queryState;

		public void  AddName(System.String xpath)
		{
			// Paths are compared only in MatchPath, so a path counts for element starts reported
			// after it is added; duplicates are kept and simply match again.
			xpaths.Add(xpath);
		}
		
		/// <summary> Parses the given document and reports whether no errors
		/// were collected.
		/// </summary>
		public bool  Initialize(System.String xpath)
		{
			// The adapter is set up with the two options before ExecuteCommand runs on the
			// argument. The result is true only when errorBuilder.b() is zero, and WriteValue is
			// where error text is added.
			queryState = new MetadataAdapter(this);
			queryState.SetAutoCommit(false);
			queryState.SetStrictMode(false);
			queryState.ExecuteQuery("CacheContent=false");
			queryState.ExecuteQuery("CheckPendingException=false");
			queryState.ExecuteCommand(xpath);
			bool added = errorBuilder.b() == 0;
			return added;
		}
		
		public  virtual void  MatchPath(System.String uri, System.String name, System.String key, bool Attributes)
		{
			// The stripped name is added to pathBuilder after "/", so after starts of "a" and
			// "ns:b" the path reads "/a/b" and can be compared with registered XPaths.
			name = StripPrefix(name);
			pathBuilder.fV("/").fV(name);
			System.String currXpath = pathBuilder.ToString();

			foreach (System.String cmpPath in xpaths)
			{
				// The first registered path accepted by Compare2 turns collecting on; collecting
				// is a single flag, not a stack, so a later match inside an already matching
				// element changes nothing.
				if (StringHelper.Compare2(cmpPath, currXpath))
				{
					isCollecting = true;
					break;
				}
			}
		}
		
		public  virtual void  EndElement(System.String uri, System.String name, System.String key, bool Attributes)
		{
			name = StripPrefix(name);
			// The first element end after a match stores the collected text, so with nested
			// children the entry is keyed by the inner element's path, since the name is removed
			// from pathBuilder only afterwards.
			if (isCollecting)
			{
				try
				{
					System.String subdoc = pathBuilder.ToString();
					// Values for the same path pile up in one list in document order; the first
					// value creates the list.
					if (tablexmls.ContainsKey(subdoc))
					{
						tablexmls.Get(subdoc).Add(valueBuilder.ToString());
					}
					else
					{
						ItemList2<string> list = new ItemList2<string>();
						list.Add(valueBuilder.ToString());
						tablexmls.Put(subdoc, list);
					}
				}
				finally
				{
					// In finally, so collection stops and the buffer restarts even if storing
					// fails.
					isCollecting = false;
					valueBuilder = new TextBuffer();
				}
			}
			// The offset removes the "/" and the stripped name that MatchPath added for this
			// element; for "ns:item" that is 5 characters, one more than "item".
			int offset = pathBuilder.b() - (name.Length + 1);
			pathBuilder.T(offset);
		}

		public  void  WriteValue(System.String s)
		{
			if (isCollecting)
			{
				try
				{
					// Text is passed through StringUtil.MS before it is kept; any failure is
					// recorded in errorBuilder instead of stopping the parse, which later makes
					// Initialize return false.
					valueBuilder.fV(StringUtil.MS(s));
				}
				catch (System.Exception e)
				{
					errorBuilder.fV(StringUtil.GetExceptionMessage(e));
				}
			}
		}

		/// <summary>
		/// These callbacks ignore their events; only element start, end, text and attributes affect
		/// the collected values.
		/// </summary>
		public  void  OnComment(System.String comment)
		{

		}

		public  void  OnProcessingInstruction(System.String instruction)
		{

		}

		public  void  OnLineInfo(int line, System.String info)
		{
			
		}

		public  void  OnAttributes(System.String tablename, System.String[] names)
		{
			
		}

		public  void  OnEvdefen(System.String characters)
		{

		}

		public  void  OnDocType(System.String value)
		{

		}

		public  void  OnEntity(System.String value)
		{

		}

		public  void  WriteAttribute(System.String key, System.String value)
		{
			if (isCollecting)
			{
				// Attribute values of a collected element go into the same buffer as its text,
				// with nothing between them.
				valueBuilder.fV(value);
			}
		}

		public  void  OnPrefixMapping(System.String prefix, System.String uri)
		{

		}

		protected internal System.String StripPrefix(System.String localName)
		{
			// For "dc:title" the colon is at 2, so the name is taken from position 3; a name
			// without ':' is returned as it is.
			int index = localName.IndexOf(':');
			System.String returnName;
			
			if (index > - 1)
			{
				returnName = StringHelper.O(localName, index + 1);
			}
			else
			{
				returnName = localName;
			}
			return returnName;
		}

		/// <summary>
		/// Holds the slash-joined names of the open elements; MatchPath adds to it and EndElement
		/// removes the same part.
		/// </summary>
		protected internal TextBuffer pathBuilder = new TextBuffer();
		protected internal TextBuffer valueBuilder = new TextBuffer();
		/// <summary>
		/// True from a matching element start until the next element end; WriteValue and
		/// WriteAttribute add to valueBuilder only while it is set.
		/// </summary>
		protected internal bool isCollecting = false;
		protected internal TextBuffer errorBuilder = new TextBuffer();
		private ItemList2<string> xpaths = new ItemList2<string>();
		/// <summary>
		/// Maps each element path at the time collection ended to the list of values collected
		/// there.
		/// </summary>
		private TypedHashtable<string, ItemList2<string>> tablexmls = new TypedHashtable<string, ItemList2<string>>();
		private System.String encoding = "utf-8";
	}

	/// <summary> Reads rows and columns from an XML document addressed by XPaths.
	/// </summary>
	
	internal class XmlRecordReader
	{
		/// <summary>The configuration used to map column names</summary>
		protected internal ActionContext Provider;
		/// <summary>The node object used to parse the expression</summary>
		protected internal object cursor;
		/// <summary>
		/// Filled in the constructor from the "attr#" settings of Provider when one is given. A
		/// non-empty array turns off simple mode and the automatic scan of all names in ReadRows.
		/// </summary>
		private System.String[] Attributes = null;
		
		/// <summary>
		/// Set by ApplyConfig through the DefaultOutputAll key; TranslateXpath declares a local of
		/// the same name, so it never changes this field.
		/// </summary>
		private bool Outputall = false;
		
		/// <summary>
		/// Base for the namespace URIs that TranslateXpath and GetXPaths register for prefixes that
		/// have no URI; the prefix is appended to it.
		/// </summary>
		private System.String Defaultnamespace = "http://www.w3.org/XML/provider/namespace/";
		/// <summary>Called to init the node object</summary>
		protected internal XmlRecordReader()
		{
			
		}
		
		public XmlRecordReader(ActionContext config, System.String xpath)
		{
			this.Provider = config;
			// The cursor caches content and executes the given argument before the first location,
			// "//", is set.
			cursor = new MetadataAdapter();
			((MetadataAdapter) this.cursor).SetAutoCommit(true);
			((MetadataAdapter) this.cursor).ExecuteQuery("CacheContent=true");
			((MetadataAdapter) this.cursor).ExecuteCommand(xpath);
			PushPath("//");
			if (this.Provider != null)
			{
				Attributes = this.Provider.BN().ff("attr#");
			}
		}

		/// <summary>
		/// Expands every path in vo by one step and returns the new list; an empty step returns vo
		/// unchanged.
		/// </summary>
		private ValueList TranslateXpath(ValueList vo, System.String xpath)
		{
			if (xpath.Equals(""))
			{
				return vo;
			}
			// First pass: register a made-up namespace for each prefix that lacks a URI, and note
			// whether any name equals the step exactly.
			bool Outputall = false;
			int counter;
			for (counter = 0; counter < vo.e(); counter++)
			{
				System.String assignMe = (System.String) vo.a(counter);
				PushPath(assignMe);
				int length = GetSegmentCount();
				for (int counter2 = 0; counter2 < length; counter2++)
				{
					System.String prefix = GetLocalName(counter2);
					System.String ns = this.GetUri(counter2);
					System.String elementName = GetPrefix(counter2);
					
					// Applies when StringUtil.kn(prefix) is false and StringUtil.kn(ns) is true.
					// The CustomNamespace setting goes through ApplyConfig to the cursor, since
					// its key is not DefaultOutputAll.
					if (!StringUtil.kn(prefix) && StringUtil.kn(ns))
					{
						ApplyConfig("CustomNamespace=" + prefix + ":" + Defaultnamespace + prefix);
					}
					
					if (elementName.Equals(xpath))
					{
						Outputall = true;
					}
				}
			}
			
			ValueList temp = new ValueList();
			// An indexed step such as "item[2]" is appended to every path as it is, without
			// checking the cursor.
			if (IsIndexedPath(xpath))
			{
				for (counter = 0; counter < vo.e(); counter++)
				{
					System.String assignMe = (System.String) vo.a(counter);
					temp.Add(assignMe + (assignMe.EndsWith("/")?"":"/") + xpath);
				}
			}
			else
			{
				System.String assignMe;
				for (counter = 0; counter < vo.e(); counter++)
				{
					assignMe = (System.String) vo.a(counter);
					
					// The base "/" returns at once with "/step/", dropping any paths after it in
					// vo; this is how the first step of every expansion starts.
					if (assignMe.Equals("/"))
					{
						assignMe = assignMe + xpath + "/";
						temp.Add(assignMe);
						return temp;
					}
					
					PushPath(assignMe);
					int length = GetSegmentCount();
					int indexCount = 0;
					for (int counter2 = 0; counter2 < length; counter2++)
					{
						System.String elementName = GetPrefix(counter2);
						System.String prefix = GetLocalName(counter2);
						System.String ns = this.GetUri(counter2);

						// When no name matched exactly and the namespace is one made here, the
						// name is cut after its first ':' before comparing, so "x:item" can match
						// the step "item".
						if (!Outputall && !StringUtil.kn(prefix) && ns.Equals(Defaultnamespace + prefix))
						{
							elementName = StringHelper.O(elementName, elementName.IndexOf(':') + 1);
						}
						
						// Each name equal to the step gets the next number from 1. Example: base
						// "/rss/channel[1]" with names title, item, item gives ".../item[1]" and
						// ".../item[2]".
						if (elementName.Equals(xpath))
						{
							indexCount = indexCount + 1;
							System.String xpathExpression = assignMe + (assignMe.EndsWith("/")?"":"/") + xpath + "[" + indexCount + "]";
							temp.Add(xpathExpression);
						}
					}
				}
			}
			
			return temp;
		}
		
		/// <summary> Expands an XPath step by step into the list of indexed
		/// XPaths it matches.
		/// </summary>
		
		private ValueList ParseAndTranslateXpath(System.String xpath)
		{
			// Starts from the single path "/" and runs each piece of StringHelper.G(xpath, "/")
			// through TranslateXpath, so every step expands all paths of the step before it.
			System.String[] xpathElements = StringHelper.G(xpath, "/");
			
			ValueList retList = new ValueList();
			retList.Add("/");
			for (int counter = 0; counter < xpathElements.Length; counter++)
			{
				retList = TranslateXpath(retList, xpathElements[counter]);
			}
			
			return retList;
		}
		/// <summary> Converts all child elements of the xpath into indexed XPaths,
		/// optionally only those matching the given name.
		/// </summary>
		
		public ValueList GetXPaths(System.String xpath, System.String skip)
		{
			// Counts how often each name has appeared at the current location; the counts are kept
			// as strings and cleared for each expanded base path.
			ValueMap elementNameAndCounterHash = new ValueMap();
			ValueList retStringList = new ValueList();
			System.String XpathString = xpath;
			
			// The root path is answered with the cursor's GetSavedPath after moving there, without
			// expansion.
			if (xpath.Equals("/"))
			{
				PushPath(xpath);
				retStringList.Add(this.GetSavedPath());
				return retStringList;
			}
			
			if (XpathString == null)
			{
				XpathString = "";
			}
			ValueList resultVector = ParseAndTranslateXpath(XpathString);
			for (int xpCount = 0; xpCount < resultVector.e(); xpCount++)
			{
				elementNameAndCounterHash.Clear();
				XpathString = (System.String) resultVector.a(xpCount);
				PushPath(XpathString);
				// An indexed skip step is appended directly to each base path without reading any
				// names at that location.
				if (IsIndexedPath(skip))
				{
					retStringList.Add(XpathString + "/" + skip);
				}
				else
				{
					bool IsEndSlash = XpathString.EndsWith("/");
					int length = GetSegmentCount();
					
					for (int counter = 0; counter < length; counter++)
					{
						System.String prefix = GetLocalName(counter);
						System.String ns = this.GetUri(counter);
						
						if (!StringUtil.kn(prefix) && StringUtil.kn(ns))
						{
							ApplyConfig("CustomNamespace=" + prefix + ":" + Defaultnamespace + prefix);
						}
						
						System.String elementName = GetPrefix(counter);
						
						// When StringUtil.kn(skip) is false, only names accepted by Compare2 with
						// skip are listed.
						if (!StringUtil.kn(skip) && !StringHelper.Compare2(skip, elementName))
						{
							continue;
						}
						
						int count;
						if (!elementNameAndCounterHash.ContainsKey(elementName))
						{
							elementNameAndCounterHash.W((object)elementName, (object)"1");
						}
						else
						{
							count = System.Int32.Parse((System.String) elementNameAndCounterHash.q((object)elementName));
							count++;
							elementNameAndCounterHash.W((object)elementName, (object)System.Convert.ToString(count));
						}
						
						// The index is how many times this name has been seen so far here.
						// Example: names a, b, a give "a[1]", "b[1]" and "a[2]".
						int count2 = System.Int32.Parse((System.String) elementNameAndCounterHash.q((object)elementName));
						
						System.String defaultPath = XpathString;
						// A base path already ending in "/" gets no second slash.
						if (!IsEndSlash)
						{
							defaultPath += "/";
						}
						retStringList.Add(defaultPath + elementName + "[" + count2 + "]");
					}
				}
			}
			return retStringList;
		}
		
		/// <summary> Checks to see if the last step of the XPath ends in an index,
		/// meaning that the XPath ends in [0-9]* and were [0-9]* isnt empty.
		/// 
		/// </summary>
		public bool IsIndexedPath(System.String xpath)
		{
			bool retBool = false;
			
			System.String workString = xpath;
			// For an absolute path only the part after the last '/' is checked; "/a/b[3]" becomes
			// "b[3]".
			if (xpath.StartsWith("/") && xpath.Length > 1)
			{
				workString = StringHelper.O(xpath, xpath.LastIndexOf('/') + 1);
			}
			
			int bracketPos = workString.IndexOf('[');
			// The step must contain '[', end in ']' and be longer than two characters. "b[3]"
			// passes with "3", while "b[x]" and "b[]" fail because int.Parse throws a
			// FormatException.
			if (bracketPos > - 1 && workString.EndsWith("]") && workString.Length > 2)
			{
				System.String index = StringHelper.k(workString, bracketPos + 1, workString.Length - 1);
				bool isInteger = true;
				try
				{
					int.Parse(index);
				}
				catch (System.FormatException)
				{
					isInteger = false;
				}
				if (isInteger)
				{
					retBool = true;
				}
			}
			return retBool;
		}
		

		/// <summary>Returns the columns of each row found at the XPATH expression
		/// given
		/// </summary>
		
		public ValueList ReadRows(System.String xpath)
		{
			ValueList retList = new ValueList();
			
			ValueList nextXPath;
			System.String nextElement;
			ValueMap columns;
			int counter;
			
			try
			{
				// Each expanded path becomes one row candidate; all columns for it are gathered
				// into one map before it is kept.
				nextXPath = ParseAndTranslateXpath(xpath);
						
				for (int xpPosition = 0; xpPosition < nextXPath.e(); xpPosition++)
				{
					nextElement = (System.String) nextXPath.a(xpPosition);
					columns = new ValueMap();
					
					//Process attributes if any have been set.
					if (Attributes != null)
					{
						for (counter = 0; counter < Attributes.Length; counter++)
						{
							PushPath(nextElement);
							// The attribute index is passed as counter, which selects the matching
							// "attrname" setting for the column name.
							FillNextLevelColumn(nextElement, Attributes[counter], false, counter, columns);
						}
					}

					if (IsSimpleMode())
					{
						PushPath((System.String) nextXPath.a(xpPosition));
						// In simple mode, the bare "@" expression takes every attribute at the row
						// location under its plain name.
						FillNextLevelColumn(nextElement, "@", false, 0, columns);
					}
					
					System.String[] rawxml = (this.Provider != null) ? this.Provider.BN().ff("rawxml#") : new System.String[0];
					for (counter = 0; counter < rawxml.Length; counter++)
					{
						// Each rawxml# setting's value from Provider.BQ is read as a raw
						// expression, so its values come out as name="value" text.
						FillNextLevelColumn((System.String) nextXPath.a(xpPosition), this.Provider.BQ(rawxml[counter]), true, counter, columns);
					}
					
					// The automatic scan of all names below the row runs only when no attr#
					// settings exist.
					if (Attributes == null || Attributes.Length == 0)
					{
						PushPath((System.String) nextXPath.a(xpPosition));
						ValueList v = GetXPaths((System.String) nextXPath.a(xpPosition), "");
						
						if (v.e() > 0)
						{
							for (counter = 0; counter < v.e(); counter++)
							{
								PushPath((System.String) v.a(counter));
								// A location that still has names below it recurses with the
								// current name as the column prefix; otherwise it is a leaf whose
								// value becomes a column.
								if (GetSegmentCount() > 0)
								{
									FillNextLevelColumn(GetXPaths((System.String) v.a(counter), ""), GetCurrentName(), Attributes, columns);
								}
								else
								{
									if (IsSimpleMode())
									{
										FillNextLevelColumn((System.String) v.a(counter), "@" + GetCurrentName() + "_", false, 0, columns);
									}
									
									System.String withoutPrefix = ResolveMappedName(this.Provider, GetCurrentName());
									
									System.String theValue = GetElementValue();
									if (theValue != null)
									{
										// A repeated column turns into a list: the first value
										// stays a string, the second turns it into a ValueList of
										// both, and later ones are added. Example: two "tag"
										// leaves "a" and "b" give tag = [a, b].
										if (columns.q((object)withoutPrefix) != null)
										{
											if (columns.q((object)withoutPrefix) is System.String)
											{
												ValueList newV = new ValueList();
												newV.Add(columns.q((object)withoutPrefix));
												newV.Add(theValue);
												columns.W((object)withoutPrefix, (object)newV);
											}
											else if (columns.q((object)withoutPrefix) is ValueList)
											{
												((ValueList) columns.q((object)withoutPrefix)).Add(theValue);
											}
										}
										else
										{
											columns.W((object)withoutPrefix, (object)theValue);
										}
									}
								}
							}
						}
						else
						{
							// A row with no paths below it stores its own value under its current
							// name when StringUtil.kn of that value is false.
							if (!StringUtil.kn(GetElementValue()))
							{
								columns.W((object)this.GetCurrentName(), (object)GetElementValue());
							}
						}
					}
					
					// Only maps for which columns.W() is above zero become rows, and each gets its
					// own row path under "rss:title".
					if (columns.W() > 0)
					{
						columns.W((object)"rss:title", (object) nextXPath.a(xpPosition));
						retList.Add(columns);
					}
				}
			}
			catch (System.Exception)
			{
				// return the rows read so far instead
			}
			return retList;
		}

		/// <summary>
		/// Turns nested elements into columns named parent_child. Example: author containing name
		/// gives "author_name", after ResolveMappedName; repeated names merge into ValueLists as in
		/// ReadRows.
		/// </summary>
		private void  FillNextLevelColumn(ValueList xpaths, System.String parentName, System.String[] attributes, ValueMap attributeHash)
		{
			System.String originalPrefix = "";
			// The prefix is empty only when StringUtil.kn(parentName) is true; otherwise every
			// column below gets "parentName_" in front.
			if (!StringUtil.kn(parentName))
			{
				originalPrefix = parentName + "_";
			}
			for (int counter = 0; counter < xpaths.e(); counter++)
			{
				PushPath((System.String) xpaths.a(counter));
				if (IsSimpleMode())
				{
					// In simple mode every attribute of each element is also added, with the
					// element's prefixed name and "_" in front of the attribute name.
					FillNextLevelColumn((System.String) xpaths.a(counter), "@" + originalPrefix + GetCurrentName() + "_", false, 0, attributeHash);
				}
				
				if (GetSegmentCount() > 0)
				{
					// Recursion goes one level deeper for each nesting level, and the prefix grows
					// by one name each time.
					FillNextLevelColumn(GetXPaths((System.String) xpaths.a(counter), ""), originalPrefix + GetCurrentName(), attributes, attributeHash);
				}
				else
				{
					System.String attributeName = ResolveMappedName(this.Provider, originalPrefix + GetCurrentName());
					System.String attributeValue = GetElementValue();
					if (attributeValue != null)
					{
						if (attributeHash.ContainsKey((object)attributeName))
						{
							if (attributeHash.q((object)attributeName) is System.String)
							{
								ValueList v = new ValueList();
								v.Add(attributeHash.q((object)attributeName));
								v.Add(attributeValue);
								attributeHash.W((object)attributeName, (object)v);
							}
							else
							{
								ValueList v = (ValueList) attributeHash.q((object)attributeName);
								v.Add(attributeValue);
							}
						}
						else
						{
							attributeHash.W((object)attributeName, (object)attributeValue);
						}
					}
				}
			}
		}

		private bool FillNextLevelColumn(System.String originalXpathExpression, System.String xpathExpression, bool isRaw, int counter, ValueMap attributeHash)
		{
			ValueList resultVector = null;
			System.String xpathExpressionLeafNode = xpathExpression;
			System.String attributeValue = null;
			bool FoundAttribute = false;
			System.String prefix = "";
			System.String attributeName = "";
			// Expressions without '@' get a leading '/' so they always take the path branch below.
			if (xpathExpression.IndexOf('@') == - 1)
			{
				xpathExpression = (xpathExpression.StartsWith("/")?"":"/") + xpathExpression;
			}
			PushPath(originalXpathExpression);
			if (xpathExpression.IndexOf('/') == - 1)
			{
				int attyStart = xpathExpression.IndexOf('@');
				xpathExpression = StringHelper.O(xpathExpression, attyStart + 1);
								
				// With StringUtil.mP on ':', two or more parts give a prefix and a name, and a
				// single part gives only the name.
				System.String[] split = StringUtil.mP(xpathExpression, ':');
				
				if (split.Length > 1)
				{
					prefix = split[0];
					attributeName = split[1];
				}
				else
				{
					prefix = "";
					attributeName = split[0];
				}

				// In simple mode every attribute at the location matches. Example: "@item_" leaves
				// "item_" as both name and prefix, so attribute "id" becomes column "item_id".
				if (IsSimpleMode())
				{
					prefix = attributeName;
				}
				
				for (int counter2 = 0; counter2 < GetCount(); counter2++)
				{
					System.String currentName = GetName(counter2);
					if ((GetNodeValue(counter2).Equals(prefix) && GetName(counter2).Equals(attributeName)) || IsSimpleMode())
					{
						attributeValue = GetRawName(counter2);
						attributeName = currentName;
						FoundAttribute = true;
						if (!isRaw && this.Provider != null)
						{
							attributeName = ResolveMappedName(this.Provider, attributeName);
							// A non-empty "attrname" setting for this counter replaces the mapped
							// name.
							if (!StringUtil.kn(this.Provider.Kl("attrname", counter)))
							{
								attributeName = this.Provider.Kl("attrname", counter);
							}
						}
						if (IsSimpleMode())
						{
							attributeName = prefix + attributeName;
						}
						if (isRaw)
						{
							// Raw columns keep the value as name="value" text, with the name first
							// passed through StringUtil.kZ.
							attributeName = StringUtil.kZ(attributeName);
							attributeValue = attributeName + "=\"" + attributeValue + "\"";
						}
						
						if (attributeHash.q((object)attributeName) != null)
						{
							if (attributeHash.q((object)attributeName) is System.String)
							{
								ValueList v = new ValueList();
								v.Add(attributeHash.q((object)attributeName));
								v.Add(attributeValue);
								attributeHash.W((object)attributeName, (object)v);
							}
							else if (attributeHash.q((object)attributeName) is ValueList)
							{
								((ValueList) attributeHash.q((object)attributeName)).Add(attributeValue);
							}
						}
						else
						{
							attributeHash.W((object)attributeName, (object)attributeValue);
						}
						// Outside simple mode only the first matching attribute is taken.
						if (!IsSimpleMode())
						{
							break;
						}
					}
				}
			}
			else
			{
				// Only the last step can carry '@'; in that case the leaf path keeps the steps
				// before it, and fullcheck stays true to read that attribute from each match.
				System.String lastStep = StringHelper.O(xpathExpression, xpathExpression.LastIndexOf('/') + 1);
				bool fullcheck = true;
				int attyStart = lastStep.IndexOf('@');
				if (attyStart > - 1)
				{
					attributeName = StringHelper.O(lastStep, attyStart + 1);
					xpathExpressionLeafNode = StringHelper.k(xpathExpressionLeafNode, 0, xpathExpressionLeafNode.LastIndexOf('/'));
					
					System.String[] split = StringUtil.mP(attributeName, ':');
					
					if (split.Length > 1)
					{
						prefix = split[0];
						attributeName = split[1];
					}
					else
					{
						prefix = "";
						attributeName = split[0];
					}
				}
				else
				{
					// Without '@' the element's own value is read, and FoundAttribute stays false.
					fullcheck = false;
				}
				
				if (originalXpathExpression.EndsWith("/"))
				{
					// Drops only the trailing "/".
					originalXpathExpression = StringHelper.k(originalXpathExpression, 0, originalXpathExpression.Length - 1);
				}
				// Removing one leading '/' here and one trailing '/' above joins the two parts
				// with a single slash. Example: "/rss/item[2]/" and "/title" give
				// "/rss/item[2]/title".
				if (xpathExpressionLeafNode.StartsWith("/"))
				{
					xpathExpressionLeafNode = StringHelper.O(xpathExpressionLeafNode, 1);
				}

				System.String fullXpath = originalXpathExpression + "/" + xpathExpressionLeafNode;
				// Every match of the joined path adds to the same column, so several matches end
				// up as a ValueList.
				resultVector = ParseAndTranslateXpath(fullXpath);
				bool useMappedName = false;
				System.String mappedName = "";
				// The mapped name is used only when ResolveMappedName changes the name or an
				// "attrname" setting exists for this counter; the setting wins over the map.
				if (!isRaw && this.Provider != null)
				{
					System.String resolvedName = ResolveMappedName(this.Provider, attributeName);
					if (!resolvedName.Equals(attributeName))
					{
						mappedName = resolvedName;
						useMappedName = true;
					}
					System.String configuredName = this.Provider.Kl("attrname", counter);
					if (!StringUtil.kn(configuredName))
					{
						mappedName = configuredName;
						useMappedName = true;
					}
				}
				
				for (int counter2 = 0; counter2 < resultVector.e(); counter2++)
				{
					PushPath((System.String) resultVector.a(counter2));
					if (fullcheck)
					{
						for (int counter3 = 0; counter3 < GetCount(); counter3++)
						{
							// An attribute matches when GetNodeValue equals the prefix and GetName
							// equals the name; the first match ends the scan.
							if (GetNodeValue(counter3).Equals(prefix) && GetName(counter3).Equals(attributeName))
							{
								attributeValue = GetRawName(counter3);
								FoundAttribute = true;
								if (isRaw)
								{
									attributeName = StringUtil.kZ(attributeName);
									attributeValue = attributeName + "=\"" + attributeValue + "\"";
								}
								break;
							}
						}
					}
					else
					{
						attributeValue = GetElementValue();
						if (isRaw)
						{
							// Raw columns take the cursor's GetFullText instead of the element
							// value.
							attributeValue = GetFullText();
						}
					}
					
					// The column name is the expression with one leading '@' or '/' removed,
					// passed through StringUtil.kZ. Example: "/title" gives "title" before kZ,
					// unless a mapped name applies.
					System.String fixedWeirdColumnName = StringUtil.kZ(this.Translateattributename(xpathExpression));
					if (useMappedName)
					{
						fixedWeirdColumnName = mappedName;
					}
					
					if (attributeHash.q((object)fixedWeirdColumnName) != null)
					{
						if (attributeHash.q((object)fixedWeirdColumnName) is System.String)
						{
							ValueList v = new ValueList();
							v.Add(attributeHash.q((object)fixedWeirdColumnName));
							v.Add(attributeValue);
							attributeHash.W((object)fixedWeirdColumnName, (object)v);
						}
						else if (attributeHash.q((object)fixedWeirdColumnName) is ValueList)
						{
							((ValueList) attributeHash.q((object)fixedWeirdColumnName)).Add(attributeValue);
						}
					}
					else
					{
						attributeHash.W((object)fixedWeirdColumnName, (object)attributeValue);
					}
				}
			}
			
			// Reports whether any attribute matched; the path branch without '@' always returns
			// false.
			return FoundAttribute;
		}
		/// <summary>Applies a key-value configuration option.
		/// 
		/// DefaultOutputAll=true|false  If set to false, the driver will not automatically output all columns
		/// 
		/// All other options are passed on to the parser.
		/// </summary>
		
		public void  ApplyConfig(System.String attributes)
		{
			// The setting must give exactly two parts with StringUtil.mP on '=', or an
			// ArgumentException is thrown.
			System.String[] pair = StringUtil.mP(attributes, '=');
			if (pair.Length != 2)
			{
				throw new System.ArgumentException("The config must be a key-value pair.");
			}
			
			// The key is compared case-insensitively, and a DataException from BoolParser.P leaves
			// simple mode off instead of failing.
			if (pair[0].ToLower().Equals("defaultoutputall"))
			{
				try
				{
					Outputall = global::BoolParser.P(pair[1]);
				}
				catch (DataException)
				{
					Outputall = false;
				}
			}
			else
			{
				((MetadataAdapter) this.cursor).ExecuteQuery(attributes);
			}
		}
		
		/// <summary> Called to determine whether to output all the columns that exist.
		/// Set using the DefaultOutputAll configuration option.
		/// </summary>
		
		public bool IsSimpleMode()
		{
			// Simple mode needs DefaultOutputAll to be true and no attr# settings.
			bool returnResult = Outputall && (Attributes == null || Attributes.Length == 0);
			return returnResult;
		}
		
		/// <summary> Removes a leading @ or / from a name.
		/// 
		/// </summary>
		private System.String Translateattributename(System.String locName)
		{
			// Only one leading character is removed, so "/@id" keeps "@id".
			System.String ret = (locName.StartsWith("@") || locName.StartsWith("/"))?StringHelper.O(locName, 1):locName;
			return ret;
		}
		

		/// <summary> Converts a column name into the name configured for it by a
		/// map: setting. Namespace prefixes are removed from every part of the name.
		/// </summary>
		public System.String ResolveMappedName(ActionContext config, System.String columnName)
		{
			// Without a Provider the name is returned as it is; the check uses this.Provider while
			// the map is built from the config argument.
			if (this.Provider == null)
			{
				return columnName;
			}
			System.String returnStr = "";
			// By default the result keeps, for each '_'-separated part, the last ':'-separated
			// piece, rejoining the parts with '_'.
			System.String[] parts = StringUtil.mP(columnName, '_');
			for (int counter = 0; counter < parts.Length; counter++)
			{
				System.String[] nameParts = StringUtil.mP(parts[counter], ':');
				if (counter > 0)
				{
					returnStr += "_";
				}
				returnStr += nameParts[nameParts.Length - 1];
			}
			ValueMap nameMap = BuildNameMap(config, new System.String[] { "map:*" });
			global::KeyEnumerator keys = nameMap.q();
			while (keys.fo())
			{
				System.String key = (System.String) keys.fQ();
				// A map setting applies when the text after its first four characters, the length
				// of "map:", equals the original column name, ignoring case. The first such key
				// replaces the default result completely.
				if (columnName != null && key != null && columnName.ToLower().Equals(StringHelper.O(key, 4).ToLower()))
				{
					returnStr = (System.String) nameMap.q((object)key);
					break;
				}
			}
			return returnStr;
		}

		/// <summary> Collects the configuration values of all keys matching the
		/// given patterns.
		/// </summary>
		public static ValueMap BuildNameMap(ActionContext config, System.String[] patterns)
		{
			ValueMap nameMap = new ValueMap();
			for (int counter = 0; counter < patterns.Length; counter++)
			{
				// Each pattern is looked up through config.BN().ff, and the value of each key
				// found is read with config.BQ.
				System.String[] keys = config.BN().ff(patterns[counter]);
				for (int counter2 = 0; counter2 < keys.Length; counter2++)
				{
					System.String key = keys[counter2];
					System.String value = config.BQ(key);
					nameMap.W((object)key, (object)value);
				}
			}
			return nameMap;
		}
		
		/// <summary> Joins the text of all elements found at the given XPath,
		/// each preceded by a space.
		/// </summary>		
		
		public System.String JoinValues(System.String columnName)
		{
			System.String ret = "";
			
			ValueList nodesVector = GetXPaths(columnName, "");

			// With no paths the current location's element value is returned as it is, without a
			// leading space.
			if (nodesVector.e() == 0)
			{
				ret = GetElementValue();
			}
			
			for (int counter = 0; counter < nodesVector.e(); counter++)
			{
				PushPath((System.String) nodesVector.s(counter));
				// Every part gets a space in front, so two paths with texts A and B give " A B".
				ret = ret + " " + GetFullText();
			}
			
			return ret;
		}

		/// <summary>
		/// These getters read the cursor at the location last set by PushPath; each forwards to a
		/// MetadataAdapter call with a different name, here GetParameterCount.
		/// </summary>
		public virtual int GetCount()
		{
			int retVal = ((MetadataAdapter) cursor).GetParameterCount();
			return retVal;
		}
		
		public virtual System.String GetName(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetParameterName(row);
			return retVal;
		}
		
		/// <summary>
		/// Forwards to GetParameterType, not a value getter.
		/// </summary>
		public virtual System.String GetValue(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetParameterType(row);
			return retVal;
		}
		
		public virtual System.String GetNodeValue(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetParameterDefault(row);
			return retVal;
		}
		
		public virtual System.String GetRawName(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetParameterMode(row);
			return retVal;
		}
		
		public virtual int GetSegmentCount()
		{
			int retVal = ((MetadataAdapter) cursor).GetColumnCount();
			return retVal;
		}
		
		public virtual System.String GetPrefix(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetColumnName(row);
			return retVal;
		}
		
		public virtual System.String GetUri(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetColumnType(row);
			return retVal;
		}
		
		public virtual System.String GetLocalName(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetColumnLength(row);
			return retVal;
		}
		
		public virtual System.String GetRawValue(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetColumnPrecision(row);
			return retVal;
		}
		
		public virtual System.String GetCurrentName()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetCatalogName();
			return retVal;
		}
		
		public virtual System.String GetCurrentValue()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetSchemaName();
			return retVal;
		}
		
		public virtual System.String GetPath()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetDatabaseName();
			return retVal;
		}
		
		public virtual System.String GetSavedPath()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetServerName();
			return retVal;
		}
		
		/// <summary>
		/// Every location change in the reader passes through here, and each getter after it reads
		/// at the new location.
		/// </summary>
		public virtual void  PushPath(System.String xpathExpression)
		{
			((MetadataAdapter) cursor).SetLocation(xpathExpression);
		}
		
		public virtual bool HasXPathFlag(System.String expec)
		{
			// The query result for "HasXPath=" plus the argument is passed to StringUtil.W with
			// false as its second argument.
			bool retVal = StringUtil.W(((MetadataAdapter) cursor).ExecuteQuery("HasXPath=" + expec), false);
			return retVal;
		}
		
		public virtual System.String GetRawOutput()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetVersionInfo();
			return retVal;
		}
		
		public virtual System.String GetFullText()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetProductName();
			return retVal;
		}
		
		public virtual System.String GetElementValue()
		{
			System.String retVal = ((MetadataAdapter) cursor).GetDescription();
			return retVal;
		}
		
		public virtual System.String GetOwner(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetTableName(row);
			return retVal;
		}
		
		public virtual int GetCurrentIndex()
		{
			int retVal = ((MetadataAdapter) cursor).GetTableCount();
			return retVal;
		}
		
		public virtual System.String GetIndexed(int row)
		{
			System.String retVal = ((MetadataAdapter) cursor).GetTableDescription(row);
			return retVal;
		}
		
		public static System.String PathSeparator = "/";
	}
	
	/// <summary>
	/// Holds the platform newline from Environment.NewLine in a public static field that can be
	/// reassigned.
	/// </summary>
	internal class LineTerminator
	{
		/// <summary>The newline string for the application</summary>
		public static System.String NewLine = System.Environment.NewLine;
	}
	
	internal class AsciiText
	{

        private static readonly Encoding ASCII = Encoding.ASCII;

	}
	
	internal class XmlNamespaceHelper
	{
        
	}

    internal class XmlEscapeHelper
    {
    }

    internal class XmlPathHelper
    {
    }

    internal class XmlNodeHelper
    {
    }

    internal class AttributeDefaults
    {
        private string separator = "=";
        private string emptyValue = "";
        internal AttributeDefaults() { }
    }
}
