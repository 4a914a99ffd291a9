namespace SshTransport
{
	using System;
	using System.Collections.Generic;
	using System.Text;
	/// <summary>
	/// Reader stream for XML/HTML.
	/// </summary>
	internal sealed class MarkupParser : MarkupReaderBase
	{
		private static AttributeRegex declarationPattern = new AttributeRegex("(\\w*)=(\"|')?((?:(?<=')[^']*)|(?:(?<=\")[^\"]*)|[\\w]*)\\2?");

		/// <summary>
		/// Character classes: 1 = whitespace, 2 = name start character, 4 = name character. </summary>
		public static byte[] CharClassTable;

		private const int StateContent = 0;
		private const int StateTagName = 1;
		private const int StateTagOpen = 2;
		private const int StateInTag = 3;
		private const int StateAttributeName = 4;
		private const int StateAfterAttributeName = 5;
		private const int StateBeforeValue = 6;
		private const int StateUnquotedValue = 7;
		private const int StateAfterTag = 8;
		private const int StateSingleQuotedValue = 11;
		private const int StateDoubleQuotedValue = 12;
		private const int StateEndTagOpen = 13;
		private const int StateContentEntity = 14;
		private const int StateUnquotedEntity = 15;
		private const int StateSingleQuotedEntity = 16;
		private const int StateDoubleQuotedEntity = 17;
		private const int StateEndTagClose = 18;
		private const int StateCommentOpen = 19;
		private const int StateComment = 20;
		private const int StateProcessingInstruction = 21;
		private const int StateDeclaration = 22;
		private const int StateDocType = 23;
		private const int StateCData = 24;
		private const int StateCDataOpen = 25;
		private const int StateDocTypeSingleQuote = 26;
		private const int StateDocTypeDoubleQuote = 27;
		private const int StateDocTypeSubset = 28;
		private const int StateEndTagName = 29;
		private const int StateCommentDash = 30;
		private const int StateCommentEnd = 31;

		/// <summary>
		/// the namespace scopes of the open elements </summary>
		private NamespaceScopes namespaceScopes;

		/// <summary>
		/// <seealso cref="SetExtraNameStartChars"/> </summary>
		private string extraNameStartChars;

		/// <summary>
		/// <seealso cref="SetExtraNameChars"/> </summary>
		private string extraNameChars;

		/// <summary>
		/// the node found for the last looked up xpath </summary>
		private ElementNode cachedXPathNode;

		/// <summary>
		/// the last looked up xpath </summary>
		private string cachedXPath;

		/// <summary>
		/// start of the raw text not yet handled </summary>
		private int rawStart;

		/// <summary>
		/// end of the markup last handled </summary>
		private int markupEnd;

		/// <summary>
		/// number of characters removed from the front of the buffer </summary>
		private int discardedLength;

		/// <summary>
		/// start of the pending text </summary>
		private int textStart;

		/// <summary>
		/// end of the pending text </summary>
		private int textEnd;

		/// <summary>
		/// start of the current name or value </summary>
		private int tokenStart;

		/// <summary>
		/// end of the current name or value </summary>
		private int tokenEnd;

		/// <summary>
		/// start of the current entity name </summary>
		private int entityStart;

		/// <summary>
		/// end of the current entity name </summary>
		private int entityEnd;

		/// <summary>
		/// offset of the current element's start tag </summary>
		private int elementOffset;

		static MarkupParser()
		{
			// The table has an entry for every char value, so charClasses[c] never goes out of
			// range.
			CharClassTable = new byte[65536];
			CharClassTable[' '] |= 1;
			CharClassTable['\t'] |= 1;
			CharClassTable['\n'] |= 1;
			CharClassTable['\r'] |= 1;
			CharClassTable['\f'] |= 1;
			// 6 sets both 2 and 4, because a character that can start a name can also continue it.
			CharClassTable[':'] |= 6;
			CharClassTable['_'] |= 6;
			MarkRange('A', 'Z', 6);
			MarkRange('a', 'z', 6);
			MarkRange(0xC0, 0xD6, 6);
			MarkRange(0xD8, 0xF6, 6);
			MarkRange(0xF8, 0x2FF, 6);
			MarkRange(0x370, 0x37D, 6);
			MarkRange(0x37F, 0x1FFF, 6);
			MarkRange(0x200C, 0x200D, 6);
			MarkRange(0x2070, 0x218F, 6);
			MarkRange(0x2C00, 0x2FEF, 6);
			MarkRange(0x3001, 0xD7FF, 6);
			MarkRange(0xF900, 0xFDCF, 6);
			MarkRange(0xFDF0, 0xFFFD, 6);
			// Flag 4 alone: these characters can continue a name but cannot start one.
			CharClassTable['-'] |= 4;
			CharClassTable['.'] |= 4;
			CharClassTable[0xB7] |= 4;
			MarkRange('0', '9', 4);
			MarkRange(0x300, 0x36F, 4);
			MarkRange(0x203F, 0x2040, 4);
		}

		private static void MarkRange(int first, int last, byte flags)
		{
			for (int i = first; i <= last; i++)
			{
				CharClassTable[i] |= flags;
			}
		}

		private byte[] charClasses = CharClassTable;

		/// <summary>
		/// the current parser state </summary>
		private int state = 0;

		private NameAtomizer nameAtomizer = null;

		/// <summary>
		/// the name of the element currently being read </summary>
		private string elementName = null;

		/// <summary>
		/// the attribute currently being read </summary>
		private string attributeName = null;

		/// <summary>
		/// the buffer used to parse the data into </summary>
		protected internal System.Text.StringBuilder textBuffer = null;

		/// <summary>
		/// true if namespaces are resolved and the tag structure is checked </summary>
		private bool resolveNamespaces = false;

		/// <summary>
		/// true if a node tree is built while parsing </summary>
		private bool buildTree = false;

		/// <summary>
		/// true if the parsed content is kept in the buffer </summary>
		private bool cacheContent = true;

		/// <summary>
		/// true if HTML style comments are accepted </summary>
		private bool htmlComments = false;

		/// <summary>
		/// a list of all the unclosed tags in the document  </summary>
		protected internal NodeList elementStack = null;

		/// <summary>
		/// a list containing all the namespaces in the current subdocument </summary>
		protected internal NodeList namespaceDeclarations = null;

		/// <summary>
		/// true if caching namespaces </summary>
		private bool collectNamespaces = true;

		/// <summary>
		/// the current xpath position. </summary>
		private string selectedPath = "";

		/// <summary>
		/// <seealso cref="SetResolveXPathOnSet"/> </summary>
		private bool resolveXPathOnSet = true;

		/// <summary>
		/// a list containing all the attributes of the current element in the subdocument  </summary>
		protected internal NodeList attributeList = null;

		/// <summary>
		/// the root node of the current subdocument  </summary>
		protected internal ElementNode domRoot = null;

		/// <summary>
		/// the node currently being parsed  </summary>
		protected internal ElementNode currentNode = null;

		/// <summary>
		/// Bit 1 covers attribute prefixes and bit 2 element prefixes. The starting value 3 ignores
		/// both kinds of bad prefix.
		/// </summary>
		private int prefixOptions = 3;

		/// <summary>
		/// true if line breaks in the content are reported </summary>
		private bool reportWhitespace = true;

		/// <summary>
		/// if in SCRIPT tag, remember to ignore tags </summary>
		private bool inScript = false;

		/// <summary>
		/// <seealso cref="SetPreserveWhitespace"/> </summary>
		private bool preserveWhitespace = false;

		private bool errorOnEmptyAttributes = false;

		/// <summary>
		/// this is a pointer into textBuffer and the actual reading point for the parser </summary>
		private int position = 0;

		/// <summary>
		/// collects an attribute value that contains entities </summary>
		private TextBuilder valueBuilder = new TextBuilder();

		/// <summary>
		/// true if the current attribute value contains entities </summary>
		private bool hasEntityInValue = false;

		/// <summary>
		/// Pointer to a <seealso cref="ParseEventSink"/> result holder. </summary>
		private ParseEventSink eventSink = null;

		private bool checkPendingException = true;

		/// <summary>
		/// <seealso cref="SetAllowLeadingDigit"/> </summary>
		private bool allowLeadingDigit = false;

		/// <summary>
		/// true if '&amp;' is not treated as the start of an entity </summary>
		private bool ignoreEntities = false;

		/// <summary>
		/// <seealso cref="SetKeepQualifiedNames"/> </summary>
		private bool keepQualifiedNames = true;

		/// <summary>
		/// <seealso cref="SetEntityEvaluation"/> </summary>
		private bool disableEntityEvent = false;

		/// <summary>
		/// <seealso cref="SetKeepAttributeNodes"/> </summary>
		private bool attributeEventsOnly = false;

		/// <summary>
		/// manage the options used for the object content insertion
		/// </summary>
		private int processingOptions = 0;

		/// <summary>
		/// the encoding named in the XML declaration </summary>
		private string declaredEncoding = "";

		/// <summary>
		/// List of elements yet to be closed. </summary>
		private System.Collections.Generic.Stack<ElementInfo> openElements = new System.Collections.Generic.Stack<ElementInfo>();

		/// <summary>
		/// Create a stream reader object. </summary>
		/// <param name="obj"> the result holder that receives the parse events </param>
		/// <param name="enc"> the encoding </param>
		public MarkupParser(object obj, object enc) : base(enc)
		{
			if (obj is ParseEventSink)
			{
				eventSink = (ParseEventSink) obj;
			}
			Initialize();
		}

		/// <summary>
		/// Dispose of the object. </summary>
		public override void ResetState(bool suppress)
		{
			elementStack = null;
			namespaceScopes = null;
			attributeList = null;
			namespaceDeclarations = null;
			nameAtomizer = null;
			this.domRoot = null;
			currentNode = null;
			textBuffer = null;
			base.ResetState(suppress);
		}

		/// <summary>
		/// Get a string representation of the specified property. </summary>
		protected internal override string ReadFeature(ParserFeature propertyID)
		{
			if (propertyID.H("IgnoreBadAttributePrefixes"))
			{
				if (propertyID.H())
				{
					return this.IsIgnoreBadAttributePrefixes() + "";
				}
				SetIgnoreBadAttributePrefixes(propertyID.P());
			}
			else if (propertyID.H("IgnoreBadElementPrefixes"))
			{
				if (propertyID.H())
				{
					return this.IsIgnoreBadElementPrefixes() + "";
				}
				this.SetIgnoreBadElementPrefixes(propertyID.P());
			}
			else if (propertyID.H("CacheContent"))
			{
				if (propertyID.H())
				{
					return this.IsCacheContent() + "";
				}
				SetCacheContent(propertyID.P());
			}
			else if (propertyID.H("DisableEvalEntityEvent"))
			{
				if (propertyID.H())
				{
					return this.IsEntityEvaluation() + "";
				}
				SetEntityEvaluation(propertyID.P());
			}
			else if (propertyID.H("HTMLComments"))
			{
				if (propertyID.H())
				{
					return htmlComments + "";
				}
				htmlComments = propertyID.P();
			}
			else if (propertyID.H("ResolveXPathOnSet"))
			{
				if (propertyID.H())
				{
					return resolveXPathOnSet + "";
				}
				resolveXPathOnSet = propertyID.P();
			}
			else if (propertyID.H("CustomNamespace"))
			{
				if (propertyID.H())
				{
					return "";
				}
				DeclareNamespace(propertyID.K());
			}
			else if (propertyID.H("PreserveWhitespace"))
			{
				if (propertyID.H())
				{
					return preserveWhitespace + "";
				}
				preserveWhitespace = propertyID.P();
			}
			else if (propertyID.H("ErrorOnEmptyAttr"))
			{
				if (propertyID.H())
				{
					return errorOnEmptyAttributes + "";
				}
				errorOnEmptyAttributes = propertyID.P();
			}
			else if (propertyID.H("HasXPath") && !propertyID.H())
			{
				return IsValidXPath(propertyID.K()) + "";
			}
			else if (propertyID.H("CheckPendingException"))
			{
				if (propertyID.H())
				{
					return checkPendingException + "";
				}
				checkPendingException = propertyID.P();
			}
			else if (propertyID.H("AllowLeadingDigit"))
			{
				if (propertyID.H())
				{
					return IsAllowLeadingDigit() + "";
				}
				this.SetAllowLeadingDigit(propertyID.P());
			}
			else if (propertyID.H("XContents") && propertyID.H())
			{
				return GetCurrentContent();
			}
			else if (propertyID.H("RawText") && propertyID.H())
			{
				return this.GetMarkupText();
			}
			else if (propertyID.H("StringProcessingOptions"))
			{
				if (propertyID.H())
				{
					return this.GetProcessingOptions() + "";
				}
				this.SetProcessingOptions(propertyID.G());
			}
			else if (propertyID.H("CurrentElementOffset") && propertyID.H())
			{
				// When content is not cached, the buffer no longer starts at the beginning of the
				// document, so the characters removed so far are added. Example: 1000 characters
				// removed and an offset of 12 give 1012.
				return (!IsCacheContent()) ? ((discardedLength + elementOffset) + "") : (elementOffset + "");
			}
			else
			{
				return base.ReadFeature(propertyID);
			}
			return "";
		}

		/// <returns> whether whitespace-only element content is kept </returns>
		protected internal bool IsPreserveWhitespace()
		{
			return preserveWhitespace;
		}

		/// <summary>
		/// Controls whether whitespace-only element content and trailing whitespace
		/// before a tag are kept as text.
		/// </summary>
		protected internal void SetPreserveWhitespace(bool aa)
		{
			preserveWhitespace = aa;
		}

		/// <returns> whether element names keep their prefixes </returns>
		protected internal bool IsKeepQualifiedNames()
		{
			return keepQualifiedNames;
		}

		/// <summary>
		/// Sets whether element names keep their prefixes. </summary>
		protected internal void SetKeepQualifiedNames(bool aa)
		{
			keepQualifiedNames = aa;
		}

		/// <returns> whether the entity reference event is disabled </returns>
		protected internal bool IsEntityEvaluation()
		{
			return disableEntityEvent;
		}

		/// <summary>
		/// Sets whether the entity reference event is disabled. </summary>
		protected internal void SetEntityEvaluation(bool aa)
		{
			disableEntityEvent = aa;
		}

		/// <returns> whether attributes are only reported instead of collected </returns>
		protected internal bool IsKeepAttributeNodes()
		{
			return attributeEventsOnly;
		}

		/// <summary>
		/// Sets whether attributes are only reported instead of collected. </summary>
		protected internal void SetKeepAttributeNodes(bool aa)
		{
			attributeEventsOnly = aa;
		}

		/// <returns> the processing options </returns>
		protected internal int GetProcessingOptions()
		{
			return processingOptions;
		}

		/// <summary>
		/// Sets the processing options. </summary>
		protected internal void SetProcessingOptions(int aa)
		{
			processingOptions = aa;
		}

		/// <summary>
		/// Sets namespace prefix - uri mapping. </summary>
		public void DeclareNamespace(string customNamespace)
		{
			string prefix, value;
			NamespaceEntry newNamespace;
			int len;
			System.Collections.IEnumerator enm;
			ElementInfo openElement;


			// Input without a ':' is ignored.
			int loc = customNamespace.IndexOf(":");


			if (loc > -1)
			{
				prefix = EncodingUtil.D(customNamespace, 0, loc);
				value = EncodingUtil.JU(customNamespace, loc + 1);
				newNamespace = new NamespaceEntry(value, prefix);
				if (collectNamespaces)
				{
					namespaceDeclarations.Add(newNamespace);
				}
				// While elements are open, those with this prefix and no namespace yet get the
				// value. Otherwise the declaration goes into the current scope.
				len = openElements.Count;
				if (len > 0)
				{
					enm = openElements.GetEnumerator();
					while (enm.MoveNext())
					{
						openElement = (ElementInfo) enm.Current;
						if (openElement.eic.Equals(prefix) && openElement.S.Equals(""))
						{
							openElement.S = value;
						}
					}
				}
				else
				{
					namespaceScopes.P(newNamespace);
				}
			}
		}

		/// <returns> whether the selected path is replaced by the node's own path </returns>
		public bool IsResolveXPathOnSet()
		{
			return resolveXPathOnSet;
		}

		/// <summary>
		/// Sets whether the selected path is replaced by the node's own path. </summary>
		public void SetResolveXPathOnSet(bool aa)
		{
			resolveXPathOnSet = aa;
		}

		/// <summary>
		/// Sets whether to ignore incorrectly assigned (unmatched) attribute prefixes.
		/// </summary>
		/// <param name="ignore"> If true, unmatched attribute prefixes are reported as an error event
		/// and no exception is thrown.</param>
		public void SetIgnoreBadAttributePrefixes(bool ignore)
		{
			// Sets or clears only bit 1 and leaves the element bit as it is.
			prefixOptions = ignore ? (prefixOptions | 1) : (prefixOptions & ~1);
		}

		/// <returns> whether to ignore incorrectly assigned (unmatched) attribute prefixes.</returns>
		public bool IsIgnoreBadAttributePrefixes()
		{
			return (prefixOptions & 1) != 0;
		}

		/// <summary>
		/// Sets whether to ignore incorrectly assigned (unmatched) element prefixes.
		/// </summary>
		/// <param name="ignore"> If true, unmatched element prefixes are reported as an error event
		/// and no exception is thrown.</param>
		public void SetIgnoreBadElementPrefixes(bool ignore)
		{
			// Sets or clears only bit 2 and leaves the attribute bit as it is.
			prefixOptions = ignore ? (prefixOptions | 2) : (prefixOptions & ~2);
		}

		/// <returns> whether to ignore incorrectly assigned (unmatched) element prefixes</returns>
		public bool IsIgnoreBadElementPrefixes()
		{
			return (prefixOptions & 2) != 0;
		}

		/// <returns> the current data read by the document as a string </returns>
		public string GetMarkupText()
		{
			return textBuffer.ToString(rawStart, markupEnd - rawStart);
		}

		/// <returns> the current text component the document is processing </returns>
		public string GetContentText()
		{
			return textBuffer.ToString(textStart, textEnd - textStart);
		}

		/// <returns> the current name token </returns>
		public string GetNameText()
		{
			return textBuffer.ToString(tokenStart, tokenEnd - tokenStart);
		}

		/// <returns> the current attribute value </returns>
		public string GetValueText()
		{
			if (hasEntityInValue)
			{
				if (tokenStart < tokenEnd)
				{
					valueBuilder.BC(textBuffer.ToString(tokenStart, tokenEnd - tokenStart));
				}
				return valueBuilder.r();
			}
			else
			{
				return tokenEnd <= tokenStart ? "" : textBuffer.ToString(tokenStart, tokenEnd - tokenStart);
			}
		}

		/// <returns> the substring of textBuffer </returns>
		public string Substring(int start, int end)
		{
			return textBuffer.ToString(start, end - start);
		}

		/// <summary>
		/// Initializes all document-level variables, and sets the encoding to utf-8. </summary>
		private void Initialize()
		{

			elementStack = new NodeList();
			namespaceScopes = new NamespaceScopes();
			attributeList = new NodeList();
			namespaceDeclarations = new NodeList();

			ResetParser();
		}

		/// <summary>
		/// Initializes all parsing-level variables. </summary>
		private void ResetParser()
		{
			this.state = 0;
			inScript = false;
			elementName = "";
			attributeName = "";
			this.position = 0;
			elementOffset = 0;
			this.rawStart = 0;
			markupEnd = 0;
			discardedLength = 0;
			textStart = 0;
			textEnd = 0;
			tokenStart = 0;
			tokenEnd = 0;
			entityStart = 0;
			this.entityEnd = 0;

			elementStack.Clear();
			namespaceScopes.P();
			this.domRoot = null;
			currentNode = null;

			attributeList.Clear();
			namespaceDeclarations.Clear();
			nameAtomizer = new NameAtomizer();
			textBuffer = new System.Text.StringBuilder();

			O("utf-8");
		}

		/// <summary>
		/// Finishes the current node, or clears it, when <seealso cref="SetBuildTree"/> is enabled.
		/// </summary>
		/// <param name="finishDOM"> true to remove the current node and move to its parent </param>
		public void FinishNode(bool finishDOM)
		{
			ElementNode n;

			// Needs a tree and a current node. Without them the call fails with error 210.
			if (!buildTree || this.currentNode == null)
			{
				throw new ParseException(210, "BuildDOM must have been enabled when parsing the file");
			}

			if (finishDOM)
			{
				// When finishing, the node is detached from its parent and the parent becomes
				// current. At the root, the current node becomes null.
				if (this.currentNode.c() != null)
				{
					n = this.currentNode.c();
					n.m(this.currentNode);
					this.currentNode = n;
				}
				else
				{
					this.currentNode = null;
				}
			}
			else
			{
				this.currentNode.X();
			}
			// The tree has changed, so any cached path lookup is cleared.
			cachedXPathNode = null;
			cachedXPath = "";
		}

		/// <summary>
		/// Process the given Character Data as if it were read from the XML data.
		/// </summary>
		public void WriteText(string data)
		{
			AppendMarkup(data);
		}

		/// <summary>
		/// Starts over with a new document. </summary>
		public void Advance()
		{
			ResetToStart();
		}

		/// <summary>
		/// Set to false if the parsed content should not be kept in the buffer.
		/// If set to true, <seealso cref="GetCurrentContent"/> will be available. True by default.
		/// </summary>
		public void SetCacheContent(bool cacheContent)
		{
			this.cacheContent = cacheContent;
		}

		/// <returns> true if the parsed content is kept in the buffer.
		/// If set to true, <seealso cref="GetCurrentContent"/> will be available. True by default.
		/// </returns>
		public bool IsCacheContent()
		{
			return cacheContent;
		}

		/// <returns> the attributes of the current node, or the document list of attributes </returns>
		public NodeList GetAttributeList()
		{
			// A selected node has its own attribute list. Otherwise the list being built is
			// returned.
			return (this.currentNode != null) ? this.currentNode.ehy : attributeList;
		}

		/// <summary>
		/// Adds an attribute description to the attribute list. </summary>
		internal void AddAttribute(string namespaceURI, string qName, string namespacePrefix, string value)
		{
			attributeList.Add(new AttributeInfo(namespaceURI, qName, namespacePrefix, value));
		}

		/// <returns> the child nodes of the current node </returns>
		public NodeList GetChildNodes()
		{
			if (this.currentNode == null)
			{
				return new NodeList();
			}
			else
			{
				return this.currentNode.A();
			}
		}

		/// <returns> the in-scope namespaces list </returns>
		public NodeList GetNamespaceDeclarations()
		{
			return namespaceDeclarations;
		}

		/// <returns> the additional name start characters, or an empty string if none are set </returns>
		public string GetExtraNameStartChars()
		{
			return (extraNameStartChars == null) ? "" : extraNameStartChars;
		}

		/// <summary>
		/// Adds characters that may start and continue a name.
		/// </summary>
		public void SetExtraNameStartChars(string NmToken)
		{
			if ((!(NmToken != null)) || NmToken.Length == 0)
			{
				return;
			}
			EnsureOwnCharClasses();

			for (int i = 0; i < NmToken.Length; i++)
			{
				// Each character can both start and continue a name.
				this.charClasses[NmToken[i]] |= 2 | 4;
			}
			extraNameStartChars = NmToken;
		}

		/// <returns> the additional characters set with <seealso cref="SetExtraNameChars"/>, or an empty string if none are set </returns>
		public string GetExtraNameChars()
		{
			return (extraNameChars == null) ? "" : extraNameChars;
		}

		/// <summary>
		/// Adds characters that may continue a name.
		/// </summary>
		public void SetExtraNameChars(string nt)
		{
			if ((!(nt != null)) || nt.Length == 0)
			{
				return;
			}
			EnsureOwnCharClasses();

			for (int i = 0; i < nt.Length; i++)
			{
				// Each character can continue a name.
				this.charClasses[nt[i]] |= 4;
			}
			extraNameChars = nt;
		}

		/// <summary>
		/// Whether to allow digits in tag names. </summary>
		/// <returns> whether digits are allowed in tag names </returns>
		public bool IsAllowLeadingDigit()
		{
			return allowLeadingDigit;
		}

		/// <summary>
		/// If true, digits are allowed in tag names. This feature is needed to handle inputted XML files
		/// that have generic identifiers (element or attribute names) beginning with numbers. </summary>
		public void SetAllowLeadingDigit(bool digitsAllowed)
		{
			// Passing false does not remove digits that were already added. It only changes the
			// flag.
			if (digitsAllowed)
			{
				this.EnsureOwnCharClasses();

				// ':' comes right after '9', so this covers '0' to '9'.
				for (int i = '0'; i < ':'; i++)
				{
					this.charClasses[i] |= 2;
				}
			}

			allowLeadingDigit = digitsAllowed;
		}

		/// <returns> whether line breaks in the content are reported </returns>
		public bool IsReportWhitespace()
		{
			return reportWhitespace;
		}

		/// <summary>
		/// Sets whether line breaks in the content are reported.
		/// </summary>
		public void SetReportWhitespace(bool report)
		{
			reportWhitespace = report;
		}

		/// <summary>
		/// Setting this to true makes the parser build a node tree as it is parsing a file.
		/// It also enables namespace resolution and content caching; setting it to false disables content caching.
		/// </summary>
		public void SetBuildTree(bool buildDOM)
		{
			buildTree = buildDOM;
			// Building a tree also needs namespace resolution and cached content, because nodes
			// keep offsets into the buffer.
			if (buildDOM)
			{
				resolveNamespaces = true;
				cacheContent = true;
			}
			else
			{
				cacheContent = false;
			}
		}

		/// <summary>
		/// True if resolving namespaces.
		/// </summary>
		public void SetResolveNamespaces(bool enumerateNamespaces)
		{
			resolveNamespaces = enumerateNamespaces;
		}

		/// <summary>
		/// The current read position in the buffer.
		/// </summary>
		public int GetPosition()
		{
			return this.position;
		}

		/// <summary>
		/// Appends a string to the character buffer and parses it.
		/// </summary>
		public void AppendMarkup(string data)
		{
			cachedXPath = "";
			// Without caching, characters that have already been handled are removed before
			// appending, so the buffer holds only text that is still pending.
			if (cacheContent)
			{
				this.textBuffer.Append(data);
			}
			else
			{

				CompactBuffer();
				this.textBuffer.Append(data);
			}
			int j = data.Length;
			// The parser goes on from where it stopped and reads up to the new end of the buffer.
			Process(this.position + j);
		}

		/// <summary>
		/// Appends to the in-memory character array and parses it. </summary>
		/// <param name="buf"> characters to append to the buffer </param>
		/// <param name="ofs"> starting point in buf </param>
		/// <param name="count"> # of characters to include in buf </param>
		public void AppendChars(char[] buf, int ofs, int count)
		{
			if ((buf == null) || (ofs < 0))
			{
				return;
			}
			cachedXPath = "";
			// A count that runs past the end of buf is cut to the characters that are there.
			if (ofs + count > buf.Length)
			{
				count = buf.Length - ofs;
			}
			if (cacheContent)
			{
				this.textBuffer.Append(buf, ofs, count);
			}
			else
			{

				CompactBuffer();
				this.textBuffer.Append(buf, ofs, count);
			}
			cachedXPath = "";
			Process(this.position + count);
		}

		/// <summary>
		/// Starts a new document while still using the same instance.
		/// </summary>
		public void ResetToStart()
		{
			// If no text is pending and the parser is in a content state, the text runs up to the
			// current position. This way the end of the document is flushed before the reset.
			if (!((textStart < textEnd) || ((this.state != StateAfterTag) && (this.state != StateContent) && (this.state != StateContentEntity))))
			{
				textEnd = this.position;
			}

			FlushText(0);
			ResetParser();
			selectedPath = "";
			cachedXPath = "";
			cachedXPathNode = null;
			this.j(null);
		}

		/// <returns> the text of the current element's start tag </returns>
		public string GetCurrentPrefix()
		{

			if ((this.currentNode == null) || (!cacheContent))
			{
				return "";
			}
			// These offsets point into the buffer and are valid only while content is cached.
			return GetRange(this.currentNode.p, this.currentNode.eia);
		}

		/// <returns> the content of the current element </returns>
		public string GetCurrentContent()
		{

			if ((this.currentNode == null) || (!cacheContent))
			{
				return "";
			}
			return GetRange(this.currentNode.eib, this.currentNode.q);
		}

		/// <returns> the buffer text between the given positions </returns>
		public string GetRange(int start, int end)
		{
			return textBuffer.ToString(start, end - start);
		}

		/// <summary>
		/// Returns the name of the current element.
		/// </summary>
		public string GetCurrentName()
		{
			if (this.currentNode == null)
			{
				return "";
			}
			return this.currentNode.D();
		}

		/// <summary>
		/// Returns a value of the current element.
		/// </summary>
		public string GetCurrentValue()
		{
			if (this.currentNode == null)
			{
				return "";
			}
			return this.currentNode.i();
		}

		/// <summary>
		/// Returns the name of the parent of the current element.
		/// </summary>
		public string GetParentName()
		{
			return (this.currentNode == null || this.currentNode.c() == null) ? "" : this.currentNode.c().D();
		}

		/// <summary>
		/// Returns the namespace of the current element.
		/// </summary>
		public string GetCurrentNamespaceUri()
		{
			if (this.currentNode == null)
			{
				return "";
			}
			return this.currentNode.V();
		}

		/// <returns> the text collected for the current element </returns>
		public string GetCurrentTextContent()
		{
			if (this.currentNode == null)
			{
				return "";
			}
			else
			{
				return this.currentNode.ehz.ToString();
			}
		}

		/// <summary>
		/// Returns the current xpath position in the XML document
		/// </summary>
		public string GetSelectedPath()
		{
			return selectedPath;
		}

		/// <summary>
		/// Returns true if the xPath points to an element of the node tree
		/// </summary>
		public bool IsValidXPath(string xPath)
		{
			if (xPath == null || xPath.Equals("") || xPath.Equals("."))
			{
				return false;
			}
			if (this.domRoot == null)
			{
				return false;
			}
			return (FindNode(xPath)) != null;
		}

		/// <summary> 
		/// Finds the node that matches the given xPath expression (if any)
		/// </summary>
		/// <param name="xPath"> - the xPathExpression being sought </param>
		/// <returns> the node that the given expression highlights </returns>
		public ElementNode FindNode(string xPath)
		{
			// The cached result is used only for absolute paths, because a relative path depends
			// on the current node.
			if (xPath.Equals(cachedXPath) && cachedXPath.StartsWith("/"))
			{
				return cachedXPathNode;
			}
			cachedXPath = xPath;


			bool xPathRoot = false;
			if (xPath.StartsWith("/"))
			{
				xPathRoot = true;
				xPath = EncodingUtil.JU(xPath, 1);
			}
			ElementNode result = null;
			// A relative path starts at the current node, or at the root when there is no current
			// node.
			if (xPathRoot || this.currentNode == null)
			{
				result = this.domRoot;
			}
			else
			{
				result = this.currentNode;
			}

			PathSplitter expr = new PathSplitter(xPath, "/");
			// The path is walked only when it has steps and a root node exists. Otherwise the
			// starting node or null is returned.
			if (expr.S() && (result != null))
			{
				result = result.U(expr, xPathRoot);
			}

			cachedXPathNode = result;
			return result;
		}

		/// <summary>
		/// If the XPath points to a valid element, selects it, otherwise throws an exception.
		/// </summary>
		public void ValidateXPath(string xpath)
		{
			if (xpath == null || xpath.Equals("") || xpath.Equals("."))
			{
				return;
			}

			bool retVal = SelectNode(xpath);
			if (!retVal)
			{
				throw new ParseException(207, "Invalid XPath.");
			}
		}

		/* Sets all the node-related members to match the position determined by the xPath expression
		   Returns true if a such an element exists, false otherwise. */
		public bool SelectNode(string xPath)
		{
			if (xPath == null || xPath.Equals("") || xPath.Equals("."))
			{
				return false;
			}
			if (this.domRoot == null)
			{
				throw new ParseException(210, "DOM tree unavailable (set BuildDOM to true and reparse).");
			}
			ElementNode sub = FindNode(xPath);
			if (sub != null)
			{
				currentNode = sub;
				// Selecting a node also makes its attributes and namespaces the current lists.
				attributeList = currentNode.ehy;
				namespaceDeclarations = currentNode.ehx;

				if (resolveXPathOnSet)
				{
					// When enabled, the expression that was passed in is replaced with the node's
					// own path.
					xPath = sub.S();
				}

				selectedPath = xPath;
			}
			return sub != null;
		}

		private void ReportEntityText(string data)
		{

			if (data.Length <= 0)
			{
				return;
			}

			ReportText(data);

			if (buildTree && this.currentNode != null)
			{
				this.currentNode.ehz += data;
			}

			// The entity text has been reported, so the raw and pending text start after it.
			this.rawStart = markupEnd;
			textStart = textEnd;
		}

		/// <summary>
		/// Notify the user of any pending text.
		/// </summary>
		/// <param name="type"> - how the pending text is reported </param>
		private void FlushText(int type)
		{
			if (textStart < textEnd)
			{
				string data;
				switch (type)
				{
				case 0:
					data = this.GetContentText();
					ReportText(data);
					if (buildTree && this.currentNode != null)
					{
						this.currentNode.ehz += data;
					}
					break;
				case 1:
					ReportCharacters(this.GetContentText());
					break;
				case 2:
					// Before a tag, trailing whitespace is split off. The text part is reported as
					// text and the whitespace as ignorable characters, unless whitespace is
					// preserved.
					int ndx = textEnd;
					if (!preserveWhitespace)
					{
						while (ndx > textStart && ((charClasses[textBuffer[ndx - 1]] & 1) != 0))
						{
							ndx--;
						}
					}
					if (ndx > textStart)
					{
						data = textBuffer.ToString(textStart, ndx - textStart);
						ReportText(data);
						if (buildTree && this.currentNode != null)
						{
							this.currentNode.ehz += data;
						}
					}
					if (ndx < textEnd)
					{
						ReportCharacters(textBuffer.ToString(ndx, textEnd - ndx));
					}
					break;
				case 3:
					// At a newline, only the text before the trailing whitespace is reported.
					// textStart stays at the whitespace, so the whitespace is reported with the
					// next text.
					int i = textEnd;
					while (i > textStart && ((charClasses[textBuffer[i - 1]] & 1) != 0))
					{
						i--;
					}
					if (i > textStart)
					{
						data = textBuffer.ToString(textStart, i - textStart);
						ReportText(data);
						rawStart = markupEnd;
						if (buildTree && this.currentNode != null)
						{
							this.currentNode.ehz += data;
						}
					}
					textStart = i;
					return;
				}
				rawStart = markupEnd;
				textStart = textEnd;
			}
			else if (preserveWhitespace || this.state != StateAfterTag)
			{
				textStart = this.position;
			}
		}

		/// <summary>
		/// Appends the character for a predefined or numeric entity name to n. </summary>
		private void DecodeEntity(System.Text.StringBuilder data, int start, int end, TextBuilder n)
		{
			// Only the five predefined names and numeric references are decoded. Any other name
			// adds nothing.
			int idx = end - start;
			if (idx == 2 && data[start] == 'l' && data[start + 1] == 't')
			{
				n.BC('<');
			}
			else if (idx == 2 && data[start] == 'g' && data[start + 1] == 't')
			{
				n.BC('>');
			}
			else if (idx == 3 && data[start] == 'a' && data[start + 1] == 'm' && data[start + 2] == 'p')
			{
				n.BC('&');
			}
			else if (idx == 4 && data[start] == 'a' && data[start + 1] == 'p' && data[start + 2] == 'o' && data[start + 3] == 's')
			{
				n.BC('\'');
			}
			else if (idx == 4 && data[start] == 'q' && data[start + 1] == 'u' && data[start + 2] == 'o' && data[start + 3] == 't')
			{
				n.BC('"');
			}
			else if (idx > 0 && data[start] == '#')
			{
				try
				{
					// "#x" is read as hexadecimal and "#" alone as decimal. If the number cannot
					// be parsed, nothing is added, and the caller then keeps the raw reference.
					if (data[start + 1] == 'x')
					{
						n.BC((char) EncodingUtil.GD((data.ToString(start + 2, end - (start + 2)))));
					}
					else
					{
						n.BC((char) int.Parse((data.ToString(start + 1, end - (start + 1)))));
					}
				}
				catch (System.Exception)
				{
				}
			}
		}

		/// <returns> the text for the entity that ends with c </returns>
		private string ResolveEntity(char c)
		{
			TextBuilder sb = new TextBuilder(16);
			// Entities are decoded only when building a tree or when processingOptions is 1.
			// Otherwise the raw reference is passed through.
			if (buildTree || processingOptions == 1)
			{
				DecodeEntity(textBuffer, entityStart, this.entityEnd, sb);
			}

			// An unknown entity is kept as written. "&nbsp;" stays "&nbsp;", and the ';' is added
			// only if it was present.
			if (sb.O() == 0)
			{
				string sbr = Substring(entityStart, this.entityEnd);
				sb.BC('&');
				sb.BC(sbr);
				if (c == ';')
				{
					sb.BC(c);
				}
			}

			// The sink may replace the resolved text before it is used.
			if (!disableEntityEvent)
			{
				string sbr = Substring(entityStart, this.entityEnd);
				this.ReportEntityReference(sbr, sb);
			}

			string ts = sb.r();
			return ts;
		}

		private void EndElementName()
		{
			// Names are taken through the atomizer, so repeated names share one string instance.
			elementName = nameAtomizer.H(textBuffer, tokenStart, tokenEnd);
			tokenStart = this.position;
			attributeName = "";
			if (resolveNamespaces)
			{
				// A namespace scope is opened for each element name, before its attributes are
				// read, so xmlns attributes land in this element's scope.
				this.namespaceScopes.f();
				elementStack.E(elementName);
			}
		}

		private void EndAttributeName()
		{
			attributeName = nameAtomizer.H(textBuffer, tokenStart, tokenEnd);
			tokenStart = this.position;
		}

		private void EndAttribute()
		{
			if (resolveNamespaces && attributeName.StartsWith("xmlns"))
			{
				// attribute string represents a namespace declaration (xmlns)
				string prefix = "";

				int loc = attributeName.IndexOf(":");

				// "xmlns:p" declares prefix p. A plain "xmlns" declares the default prefix, the
				// empty string.
				if (loc > 0)
				{
					prefix = EncodingUtil.JU(attributeName, loc + 1);
				}
				// The value is taken from the raw token, so entities are not decoded in namespace
				// URIs.
				string value = GetNameText();
				NamespaceEntry namespaceNode = new NamespaceEntry(value, prefix);
				if (collectNamespaces)
				{
					namespaceDeclarations.Add(namespaceNode);
				}

				namespaceScopes.P(namespaceNode);

				// Attributes with this prefix may come before the xmlns declaration in the same
				// tag, so their namespace is filled in afterwards.
				for (int i = 0; i < attributeList.U(); i++)
				{
					AttributeInfo att = (AttributeInfo) attributeList.y(i);
					if (att != null)
					{
						if (prefix.Equals(att.H()))
						{
							att.E(value);
						}
					}

				}

				ReportNamespace(prefix, value);

			}
			else
			{
				if (attributeEventsOnly)
				{
					ReportXmlDeclaration(attributeName, GetValueText());
				}
				else
				{
					ElementInfo splitAttribute;
					try
					{
						// If the attribute prefix cannot be resolved, the attribute is still
						// added, with only its full name.
						splitAttribute = SplitAttributeName(attributeName);
					}
					catch (ParseException)
					{
						splitAttribute = new ElementInfo(attributeName);
					}
					AddAttribute(splitAttribute.H, splitAttribute.S, splitAttribute.eic, GetValueText());
				}
			}
			attributeName = "";
			tokenStart = this.position;
			hasEntityInValue = false;
		}

		private void EmptyElement()
		{
			// An empty element reports its start and end events together. The start is not pushed,
			// so the end uses the same name.
			StartElement(true);
			EndElement(true);
		}

		private void StartElement(bool push)
		{
			ElementInfo en;

			// SCRIPT is matched case-insensitively and only by length and name.
			if (elementName.Length == 6 && EncodingUtil.JS("SCRIPT", elementName))
			{
				// Once set, the SCRIPT flag stays until a matching end tag is seen.
				inScript = true;
			}

			if (buildTree || resolveNamespaces)
			{
				if (resolveNamespaces)
				{
					en = this.ResolveElement(elementName, true);
				}
				else
				{
					en = new ElementInfo(keepQualifiedNames ? elementName : StripPrefix(elementName));
				}

				this.ReportStartTag(en.S, en.H, elementName, push);
				if (buildTree)
				{
					// The node records the offset of its start tag and the position after it.
					// Those offsets are used later for prefix and content text.
					currentNode = new ElementNode(currentNode, en, attributeList, namespaceDeclarations, elementOffset, this.position);
					if (currentNode.c() == null)
					{
						this.domRoot = currentNode;
					}
					else
					{
						currentNode.c().c(currentNode);
					}
					// A failed lookup that was cached may now succeed, because a new node has been
					// added.
					if (cachedXPathNode == null && (cachedXPath != null && cachedXPath.Length > 0))
					{
						cachedXPath = "";
					}
				}
			}
			else
			{
				this.ReportStartTag("", keepQualifiedNames ? elementName : StripPrefix(elementName), elementName, push);
			}

			this.rawStart = markupEnd;
		}

		private void EndElement(bool pop)
		{
			FlushText(0);
			// For an empty element the name comes from the start tag. Otherwise it comes from the
			// end tag token.
			string elemName = pop ? elementName : nameAtomizer.H(textBuffer, tokenStart, tokenEnd);

			if (inScript && EncodingUtil.JS(elemName, "SCRIPT"))
			{
				inScript = false;
			}

			if (buildTree || resolveNamespaces)
			{
				ElementInfo en;
				if (resolveNamespaces)
				{
					en = this.ResolveElement(elemName, false);
				}
				else
				{
					en = new ElementInfo(keepQualifiedNames ? elemName : StripPrefix(elemName));
				}

				if (buildTree && currentNode != null)
				{
					currentNode.eia = this.position;

					if (pop)
					{
						// An empty element has no content, so its content end equals its content
						// start.
						currentNode.q = currentNode.eib;
					}
					else
					{
						currentNode.q = elementOffset;
					}

					// When whitespace is preserved, an element that holds only whitespace gets
					// that whitespace as its value.
					if (preserveWhitespace && (currentNode.m().Length == 0))
					{
						if (currentNode.q > currentNode.eib)
						{
							bool hasData = true;
							for (int i = currentNode.eib; i < currentNode.q; i++)
							{
								if ((charClasses[textBuffer[i]] & 1) == 0)
								{
									hasData = false;
								}
							}
							string data = GetRange(currentNode.eib, currentNode.q);
							if (hasData)
							{
								currentNode.D(data);
							}
						}
					}
				}

				// The parent is read before the end event, so the node the event refers to is
				// still the current node.
				ElementNode oldES = currentNode == null ? null : currentNode.c();
				this.ReportEndTag(en.S, en.H, elemName, pop);
				if (buildTree && oldES != null)
				{
					currentNode = oldES;
				}
				if (resolveNamespaces)
				{
					// When namespaces are resolved, each end tag must match the innermost open
					// element. If it does not, parsing stops with error 201.
					if (elementStack.V() || (!elemName.Equals(elementStack.H())))
					{
						throw new ParseException(201, "Unbalanced element tag: " + elemName);
					}
					elementStack.V(elementStack.U() - 1);
					List<NamespaceEntry> l = this.namespaceScopes.K();
					if (l != null)
					{
						NamespaceEntry n = null;
						for (int i = 0; i < l.Count; i++)
						{
							n = l[i];
							// The end of each prefix declared on this element is reported before
							// its scope is closed.
							ReportNamespaceEnd(n.U());
						}
					}
					this.namespaceScopes.V();
				}
			}
			else
			{
				this.ReportEndTag("", keepQualifiedNames ? elemName : StripPrefix(elemName), elemName, pop);
			}

			tokenStart = this.position;
			rawStart = markupEnd;
		}

		private void ProcessComment()
		{
			FlushText(0);
			ReportComment(GetNameText());
			rawStart = markupEnd;
		}

		private void ProcessXmlDeclaration()
		{
			FlushText(0);

			string text;
			if (tokenStart < tokenEnd)
			{
				text = Substring(tokenStart, tokenEnd);
			}
			else
			{
				text = "";
			}

			// The part after the first space is read as name=value pairs. With "xml version='1.0'
			// encoding='UTF-8'", encoding is set to UTF-8.
			int loc = text.IndexOf(" ");
			if (loc > -1)
			{

				string declaration = EncodingUtil.JU(text, loc + 1);
				AttributeMatch tan = declarationPattern.H(declaration);
				if (tan.V())
				{
					do
					{
						string name = tan.r(1);
						string value = tan.r(3);

						if (EncodingUtil.JS(name, "encoding"))
						{
							declaredEncoding = value;
						}
						if (attributeEventsOnly)
						{
							ReportXmlDeclaration(name, value);
						}
						else
						{
							attributeList.Add(new AttributeInfo(name, "", "", value));
						}
					} while (tan.P());
				}
			}
			ReportXmlDecl(text);
			// The declaration's pairs are put into the attribute list only for the event, and are
			// removed again afterwards.
			if (!attributeEventsOnly)
			{
				attributeList.Clear();
			}

			rawStart = markupEnd;
			tokenStart = this.position;
		}

		private void ProcessDocType()
		{
			FlushText(0);
			ReportProcessingInstruction(GetNameText());

			rawStart = markupEnd;
		}

		private void ProcessCData()
		{
			string name = GetNameText();
			string value = "";
			if (textEnd > textStart)
			{
				value = GetContentText();
			}

			ReportCData(name.Trim(), value);
			// Only real CDATA sections add text to the current node. Other bracketed declarations
			// do not.
			if (buildTree && name.Equals("CDATA") && currentNode != null)
			{
				currentNode.ehz += value;
			}
			rawStart = markupEnd;
			textStart = this.position;
			tokenStart = this.position;
		}

		/// <returns> the name parts of the element with the given name; pushes it on the open element stack if push is true </returns>
		private ElementInfo ResolveElement(string elemName, bool push)
		{
			ElementInfo en = null;
			if (push)
			{
				en = SplitElementName(elemName);
				openElements.Push(en);
				return en;
			}
			else
			{
				try
				{
					en = openElements.Peek();
				}
				catch (System.Exception)
				{
					throw new ParseException(201, "Unbalanced element tag: " + elemName);
				}
				// An entry is taken off the open element stack only when the end tag matches it. A
				// mismatch is resolved without changing the stack.
				if (en.p.Equals(elemName))
				{
					openElements.Pop();
					return en;
				}
				else
				{
					en = SplitElementName(elemName);
					return en;
				}
			}
		}

		/// <summary>
		/// returns a pairing with namespace and name
		/// </summary>
		private ElementInfo SplitElementName(string obj)
		{
			string n = obj;
			int loc = n.IndexOf(':');
			string prefix, namespaceURI;

			// The part before the colon is looked up as the prefix. Without a colon, the empty
			// prefix is looked up.
			if (loc > 0)
			{
				prefix = EncodingUtil.JU(n, loc + 1);
				n = EncodingUtil.D(n, 0, loc);
			}
			else
			{
				prefix = n;
				n = "";
			}

			namespaceURI = LookupElementNamespace(n);

			ElementInfo result = new ElementInfo(n, prefix, namespaceURI, obj);
			return result;
		}

		/// <summary>
		/// returns the nsURI related to the prefix
		/// </summary>
		private string LookupElementNamespace(string n)
		{
			NamespaceEntry lookup = namespaceScopes.X(n);
			if (lookup == null)
			{
				string msg = "Unknown element prefix (can't find namespace).";
				// An unknown prefix throws error 202 unless bad element prefixes are ignored. In
				// that case an error event is sent and the namespace is empty.
				if (!IsIgnoreBadElementPrefixes())
				{
					throw new ParseException(202, msg);
				}
				else
				{
					ReportError(202, msg);
					return "";
				}
			}
			else
			{
				return lookup.U();
			}
		}

		/// <summary>
		/// returns the nsURI related to the prefix
		/// </summary>
		private string LookupAttributeNamespace(string n)
		{
			// An attribute without a prefix is in no namespace, and so is never an error.
			if (n == null || n.Length == 0)
			{
				return "";
			}

			NamespaceEntry lookup = namespaceScopes.X(n);
			if (lookup == null)
			{
				string msg = "Unknown attribute prefix (can't find namespace).";
				if (!IsIgnoreBadAttributePrefixes())
				{
					throw new ParseException(203, msg);
				}
				else
				{
					ReportError(203, msg);
					return "";
				}
			}
			else
			{
				return lookup.U();
			}
		}

		/// <summary>
		/// returns just the element name from the full <namespace:element> string
		/// </summary>
		private string StripPrefix(string n)
		{
			int loc = n.IndexOf(':');
			if (loc > 0)
			{
				return EncodingUtil.JU(n, loc + 1);
			}
			else
			{
				return n;
			}
		}

		/// <summary>
		/// called from append, removes some parsed data from the buffer
		/// </summary>
		private void CompactBuffer()
		{
			// Runs only when the content is not cached. In content state, text not yet reported
			// may lie before rawStart, so the buffer is cut at textStart so that text is kept.
			// Otherwise it is cut at rawStart.
			if (this.state == 0 && (textStart < rawStart))
			{
				textBuffer.Remove(0, textStart);
				rawStart = textStart;
				discardedLength += textStart;
			}
			else if (rawStart > 0)
			{
				int minPtr = rawStart < textBuffer.Length ? rawStart : textBuffer.Length;
				textBuffer.Remove(0, minPtr);
				discardedLength += minPtr;
			}

			// Every offset is moved back by the number of characters removed, and an offset that
			// falls inside the removed part becomes 0. Example: with rawStart 40, a textStart of
			// 45 becomes 5 and a tokenStart of 30 becomes 0.
			if (rawStart > 0)
			{
				tokenStart = tokenStart < rawStart ? 0 : tokenStart - rawStart;
				tokenEnd = tokenEnd < rawStart ? 0 : tokenEnd - rawStart;
				textStart = textStart < rawStart ? 0 : textStart - rawStart;
				textEnd = textEnd < rawStart ? 0 : textEnd - rawStart;
				markupEnd = markupEnd < rawStart ? 0 : markupEnd - rawStart;
				this.position = this.position < rawStart ? 0 : this.position - rawStart;
				elementOffset = elementOffset < rawStart ? 0 : elementOffset - rawStart;
				entityStart = entityStart < rawStart ? 0 : entityStart - rawStart;
				this.entityEnd = this.entityEnd < rawStart ? 0 : this.entityEnd - rawStart;
				rawStart = 0;
			}
		}

		/// <summary>
		/// returns the pieces of the attribute name and namespace: scheme - namespace URI, element - just the attribute name
		/// </summary>
		private ElementInfo SplitAttributeName(string n)
		{
			string att = n;
			string ns = "";
			string prefix = "";
			int loc = n.IndexOf(':');
			if (loc > 0)
			{

				prefix = EncodingUtil.D(n, 0, loc);
				if (prefix.Equals("xml"))
				{
					ns = "http://www.w3.org/XML/1998/namespace";
				}
				att = EncodingUtil.JU(n, loc + 1);
			}

			if (!prefix.Equals("xml"))
			{
				ns = LookupAttributeNamespace(prefix);
			}
			ElementInfo result = new ElementInfo(prefix, att, ns, n);
			return result;
		}

		/// <summary>
		/// read till <i>aa</i>
		/// </summary>
		private void Process(int aa)
		{
			Parse(aa);
			// Any exception stored by the base class is raised after parsing, when this check is
			// enabled.
			if (checkPendingException)
			{
				base.S();
			}
		}

		/// <summary>
		/// Parses the buffer up to the given position.
		/// </summary>
		/// <param name="limit"> the position to stop at </param>
		private void Parse(int limit)
		{
			while (this.position != limit)
			{
				// The character is read and the position moved past it, so every handler treats
				// position - 1 as the current character and position - 2 as the one before it.
				char c = textBuffer[this.position++];
				switch (this.state)
				{
				case StateAfterTag:
					ReadAfterTag(c, limit);
					break;
				case StateContent:
					ReadContent(c, limit);
					break;
				case StateContentEntity:
					ReadContentEntity(c, limit);
					break;
				case StateUnquotedEntity:
					ReadUnquotedEntity(c, limit);
					break;
				case StateSingleQuotedEntity:
					ReadQuotedEntity(c, limit, StateSingleQuotedValue);
					break;
				case StateDoubleQuotedEntity:
					ReadQuotedEntity(c, limit, StateDoubleQuotedValue);
					break;
				case StateProcessingInstruction:
					// A processing instruction or XML declaration ends only at "?>", so a lone '>'
					// inside it does not end it. The loop returns at the limit and resumes with
					// the next appended chunk.
					while (c != '>' || textBuffer[this.position - 2] != '?')
					{
						if (this.position == limit)
						{
							return;
						}
						c = textBuffer[this.position++];
					}
					markupEnd = this.position;
					// Leaves out the closing "?>", so the token holds the text from after "<?" up
					// to the '?'.
					tokenEnd = this.position - 2;
					ProcessXmlDeclaration();
					this.state = StateAfterTag;
					break;
				case StateCommentOpen:
					if (c == '-')
					{
						tokenStart = this.position;
						this.state = StateComment;
					}
					else
					{
						this.state = StateDocType;
					}
					break;
				case StateComment:
					while (c != '-')
					{
						if (this.position == limit)
						{
							return;
						}
						c = textBuffer[this.position++];
					}
					this.state = StateCommentDash;
					break;
				case StateCommentDash:
					if (c == '-')
					{
						// The '>' that must follow "--" has not been read yet, so the markup end
						// is set one past the current position to include it.
						markupEnd = this.position + 1;
						// Leaves out the two dashes, so the comment text runs from after "<!--" to
						// before "--".
						tokenEnd = this.position - 2;
						ProcessComment();
						this.state = StateCommentEnd;
					}
					else
					{
						this.state = StateComment;
					}
					break;
				case StateCommentEnd:
					// In HTML comment mode a further '-' or whitespace after "--" is accepted. A
					// '-' goes back to the comment-open state; any other character still has to be
					// '>'.
					if (htmlComments)
					{
						if (c == '-')
						{
							this.state = StateCommentOpen;
							break;
						}
						if (char.IsWhiteSpace(c))
						{
							break; // ignore any white space in comment
						}
					}
					if (c != '>')
					{
						throw new ParseException(204, "Invalid XML: extra characters in comment declaration.");
					}
					textStart = this.position;
					this.state = StateAfterTag;
					break;
				case StateCDataOpen:
					ReadCDataOpen(c, limit);
					break;
				case StateCData:
					// CDATA ends only at "]]>", so single ']' or '>' characters inside the section
					// are kept as data.
					while ((c != '>') || (textBuffer[this.position - 2] != ']') || (textBuffer[this.position - 3] != ']'))
					{
						if (this.position == limit)
						{
							return;
						}
						c = textBuffer[this.position++];
					}
					markupEnd = this.position;
					// Leaves out the closing "]]>". With textStart just after "<![CDATA[", the
					// text is only the section content.
					textEnd = this.position - 3;
					ProcessCData();
					this.state = StateContent;
					break;
				case StateDeclaration:
					switch (c)
					{
					case '[':
						tokenStart = this.position;
						this.state = StateCDataOpen;
						break;
					case '-':
						this.state = StateCommentOpen;
						break;
					case '>':
						textStart = this.position;
						this.state = StateAfterTag;
						break;
					default:
						this.state = StateDocType;
						break;
					}
					break;
				case StateDocType:
					ReadDocType(c, limit);
					break;
				case StateDocTypeSubset:
					while (c != ']')
					{
						if (this.position == limit)
						{
							return;
						}
						c = textBuffer[this.position++];
					}
					this.state = StateDocType;
					break;
				case StateDocTypeSingleQuote:
					while (c != '\'')
					{
						if (this.position == limit)
						{
							return;
						}
						c = textBuffer[this.position++];
					}
					this.state = StateDocType;
					break;
				case StateDocTypeDoubleQuote:
					while (c != '"')
					{
						if (this.position == limit)
						{
							return;
						}
						c = textBuffer[this.position++];
					}
					this.state = StateDocType;
					break;
				case StateTagOpen:
					ReadTagOpen(c, limit);
					break;
				case StateTagName:
					ReadTagName(c, limit);
					break;
				case StateInTag:
					ReadInTag(c, limit);
					break;
				case StateAttributeName:
					ReadAttributeName(c, limit);
					break;
				case StateAfterAttributeName:
					ReadAfterAttributeName(c, limit);
					break;
				case StateBeforeValue:
					ReadBeforeValue(c, limit);
					break;
				case StateUnquotedValue:
					ReadUnquotedValue(c, limit);
					break;
				case StateSingleQuotedValue:
					ReadQuotedValue(c, limit, '\'', StateSingleQuotedEntity);
					break;
				case StateDoubleQuotedValue:
					ReadQuotedValue(c, limit, '"', StateDoubleQuotedEntity);
					break;
				case StateEndTagOpen:
					ReadEndTagOpen(c, limit);
					break;
				case StateEndTagName:
					ReadEndTagName(c);
					break;
				case StateEndTagClose:
					// A stray character after an end tag name is an error when namespaces are
					// resolved. Otherwise everything up to the next '>' is skipped.
					if (resolveNamespaces)
					{
						throw new ParseException(204, "Invalid XML markup.");
					}
					if (c == '>')
					{
						this.state = StateContent;
					}
					break;
				}
			}
		}

		private void ReadAfterTag(char c, int limit)
		{
			// Whitespace directly after a tag is skipped first. The loop returns at the limit so a
			// chunk that ends in whitespace is resumed later.
			while ((charClasses[c] & 1) != 0)
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			// Whitespace after a tag goes out as ignorable characters, not as text. When
			// whitespace is preserved and text follows, it is kept and becomes part of the text.
			if (c == '<' || !preserveWhitespace)
			{
				markupEnd = this.position - 1;
				textEnd = this.position - 1;
				tokenStart = this.position - 1;
				FlushText(1);
			}
			this.state = StateContent;
			// The first non-whitespace character has already been read, so it goes straight to the
			// content reader instead of being read again.
			ReadContent(c, limit);
		}

		private void ReadContent(char c, int limit)
		{
			while (true)
			{
				switch (c)
				{
				case '&':
					// With entities ignored, '&' stays as plain text. Otherwise the text before it
					// ends at the '&' and the entity name starts after it.
					if (!ignoreEntities)
					{
						textEnd = this.position - 1;
						entityStart = this.position;
						this.state = StateContentEntity;
						return;
					}
					break;
				case '<':
					markupEnd = this.position - 1;
					textEnd = this.position - 1;
					tokenStart = this.position;
					FlushText(2);
					this.state = StateTagOpen;
					if (!attributeEventsOnly)
					{
						// Each start tag gets a new attribute list, because nodes in the tree keep
						// a reference to the list they were built with.
						attributeList = new NodeList();
					}
					return;
				// When line breaks are reported, content is flushed at each newline. Trailing
				// whitespace stays pending, so a line can be reported in several pieces.
				case '\n':
					if (reportWhitespace)
					{
						markupEnd = this.position;
						textEnd = this.position;
						FlushText(3);
					}
					break;
				}
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
		}

		private void ReadContentEntity(char c, int limit)
		{
			// Entity names are made of name characters and '#', so "&#65;" and "&#x41;" are both
			// read whole.
			while ((charClasses[c] & 4) != 0 || c == '#')
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			markupEnd = this.position;
			this.entityEnd = this.position - 1;
			FlushText(0);
			string text = ResolveEntity(c);
			textEnd = this.position;
			ReportEntityText(text);
			this.state = StateContent;
			// An entity that does not end with ';' has already read one character too many. Moving
			// back lets that character be parsed again as content. For example, in "&amp<b>" the
			// '<' still opens a tag.
			if (c != ';')
			{
				textStart--;
				this.position--;
			}
		}

		private void ReadUnquotedEntity(char c, int limit)
		{
			while ((charClasses[c] & 4) != 0 || c == '#')
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			markupEnd = this.position;
			this.entityEnd = this.position - 1;
			string text = ResolveEntity(c);
			// Text of the value read before the entity is moved into the builder first, so the
			// value keeps its order.
			if (tokenEnd > tokenStart)
			{
				// Text before an unquoted entity is moved into the builder. That builder holds the
				// whole value.
				valueBuilder.BC(Substring(tokenStart, tokenEnd));
			}
			valueBuilder.BC(text);
			this.state = StateUnquotedValue;
			if (c != ';')
			{
				this.position--;
				return;
			}
			tokenStart = this.position;
		}

		private void ReadQuotedEntity(char c, int limit, int valueState)
		{
			while ((charClasses[c] & 4) != 0 || c == '#')
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			markupEnd = this.position;
			this.entityEnd = this.position - 1;
			string text = ResolveEntity(c);
			valueBuilder.BC(Substring(tokenStart, tokenEnd));
			valueBuilder.BC(text);
			// Both ends are reset so the same text is not appended twice. The next part of the
			// value starts after the ';', or at the character that ended the entity.
			tokenStart = tokenEnd = this.entityEnd;
			this.state = valueState;
			if (c != ';')
			{
				this.position--;
				return;
			}
			tokenStart = this.position;
		}

		private void ReadCDataOpen(char c, int limit)
		{
			while (true)
			{
				if (c == '[')
				{
					this.state = StateCData;
					textStart = this.position;
					// Puts the end of the section name before the second '['. For "<![CDATA[", the
					// name is "CDATA".
					tokenEnd = this.position - 1;
					return;
				}
				// A declaration that ends with "]>" before any second '[' is reported as CDATA
				// with no content.
				if (c == '>' && textBuffer[this.position - 2] == ']')
				{
					markupEnd = this.position;
					tokenEnd = this.position - 2;
					ProcessCData();
					this.state = StateContent;
					return;
				}
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
		}

		private void ReadDocType(char c, int limit)
		{
			// Quoted parts and an internal subset in brackets are skipped in their own states, so
			// a '>' inside them does not end the DOCTYPE.
			while (this.state == StateDocType)
			{
				switch (c)
				{
				case '>':
					markupEnd = this.position;
					tokenEnd = this.position - 1;
					ProcessDocType();
					this.state = StateAfterTag;
					break;
				case '[':
					this.state = StateDocTypeSubset;
					break;
				case '"':
					this.state = StateDocTypeDoubleQuote;
					break;
				case '\'':
					this.state = StateDocTypeSingleQuote;
					break;
				default:
					if (this.position == limit)
					{
						return;
					}
					c = textBuffer[this.position++];
					break;
				}
			}
		}

		private void ReadTagOpen(char c, int limit)
		{
			// elementOffset points at the '<', which is one character before the character just
			// read.
			elementOffset = this.position - 2;
			// A '<' that is not followed by a name start character, '/', '?' or '!' is plain text.
			// The position moves back so the next character is read as content.
			if ((charClasses[c] & 2) == 0 && (c != '/') && (c != '?') && (c != '!'))
			{
				textStart = this.position - 2;
				this.state = StateContent;
				this.position--;
				return;
			}
			this.state = StateTagName;
			ReadTagName(c, limit);
		}

		private void ReadTagName(char c, int limit)
		{
			while ((charClasses[c] & 4) != 0)
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}

			markupEnd = this.position;

			switch (c)
			{
			case '!':
				tokenStart = this.position;
				FlushText(0);
				this.state = StateDeclaration;
				return;
			case '?':
				tokenStart = this.position;
				FlushText(0);
				this.state = StateProcessingInstruction;
				return;
			case '/':
				// A '/' counts as an end tag only directly after '<'. Otherwise it is the "/>" of
				// an empty tag, handled below.
				if (textBuffer[this.position - 2] == '<')
				{
					this.state = StateEndTagOpen;
					tokenStart = this.position;
					return;
				}
				break;
			}

			// Inside a SCRIPT element, start tags are not parsed. The '<' and the name go back
			// into the text, and only "</" can leave this state.
			if (inScript)
			{
				textStart--;
				this.state = StateContent;
				this.position--;
				return;
			}

			tokenEnd = this.position - 1;
			EndElementName();
			if (c == '>')
			{
				textStart = this.position;
				// empty element processing
				if (textBuffer[this.position - 2] == '/')
				{
					EmptyElement();
				}
				else
				{
					StartElement(false);
				}
				this.state = StateAfterTag;
			}
			else
			{
				this.state = StateInTag;
			}
		}

		private void ReadInTag(char c, int limit)
		{
			// textStart follows each whitespace or '/' so that the text after the tag starts after
			// the '>'.
			while ((charClasses[c] & 1) != 0 || c == '/')
			{
				textStart = this.position;
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}

			if (c == '>')
			{
				markupEnd = this.position;
				textStart = this.position;
				if (textBuffer[this.position - 2] == '/')
				{
					// this was an empty element tag
					EmptyElement();
				}
				else
				{
					StartElement(false);
				}
				this.state = StateAfterTag;
			}
			else
			{
				// The attribute name begins at the character just read.
				tokenStart = this.position - 1;
				this.state = StateAttributeName;
			}
		}

		private void ReadAttributeName(char c, int limit)
		{
			while (true)
			{
				bool space = (charClasses[c] & 1) != 0;
				bool end_ele = c == '>';
				bool equal_s = c == '=';
				bool stop = c == '/';

				if (space || end_ele || equal_s || stop)
				{
					tokenEnd = this.position - 1;
					EndAttributeName();
					if (space)
					{
						this.state = StateAfterAttributeName;
						tokenStart = this.position;
					}
					else if (equal_s)
					{
						this.state = StateBeforeValue;
					}
					else
					{
						//"> or />"
						tokenEnd = this.position - 1;

						EndAttribute();
						if (end_ele)
						{
							textStart = this.position;
							// A '/' right before '>' makes the tag empty, whether it follows a
							// name or a value.
							if (textBuffer[this.position - 2] == '/')
							{
								// end of an empty element tag
								EmptyElement();
							}
							else
							{
								StartElement(false);
							}
							this.state = StateAfterTag;
						}
						else
						{
							this.state = StateAfterAttributeName;
						}
					}
					return;
				}

				if (this.position == limit)
				{
					return;
				}

				c = textBuffer[this.position++];
			}
		}

		private void ReadAfterAttributeName(char c, int limit)
		{
			while ((charClasses[c] & 1) != 0)
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			// After whitespace, anything other than '=' or '>' ends an attribute that has no
			// value. Its value is then empty, because tokenStart equals tokenEnd.
			tokenStart = this.position - 1;
			switch (c)
			{
			case '>':
				markupEnd = this.position;
				tokenEnd = this.position - 1;
				EndAttribute();
				if (textBuffer[this.position - 2] == '/')
				{
					// end tag in start
					EmptyElement();
				}
				else
				{
					StartElement(false);
				}
				this.state = StateAfterTag;
				break;
			case '=':
				this.state = StateBeforeValue;
				break;
			default:
				tokenEnd = this.position - 1;
				EndAttribute();
				tokenStart = this.position - 1;
				this.state = StateAttributeName;
				break;
			}
		}

		private void ReadBeforeValue(char c, int limit)
		{
			while ((charClasses[c] & 1) != 0)
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			switch (c)
			{
			case '>':
				// An attribute with '=' but no value is an error when namespaces are resolved.
				// Otherwise it is stored with an empty value.
				if (resolveNamespaces)
				{
					throw new ParseException(204, "Invalid XML markup.");
				}
				markupEnd = this.position;
				tokenEnd = this.position - 1;
				EndAttribute();
				if (textBuffer[this.position - 2] == '/')
				{
					// end tag in start
					EmptyElement();
				}
				else
				{
					StartElement(false);
				}
				this.state = StateAfterTag;
				break;
			case '\'':
				this.state = StateSingleQuotedValue;
				tokenStart = this.position;
				break;
			case '"':
				this.state = StateDoubleQuotedValue;
				tokenStart = this.position;
				break;
			case '&':
				this.state = StateUnquotedEntity;
				entityStart = this.position;
				hasEntityInValue = true;
				// Clears the builder before an unquoted value that starts with an entity, so no
				// text from an earlier value remains.
				valueBuilder.S(0);
				break;
			default:
				tokenStart = this.position - 1;
				this.state = StateUnquotedValue;
				break;
			}
		}

		private void ReadUnquotedValue(char c, int limit)
		{
			while (true)
			{
				bool end_ele = c == '>';
				if (c == '&')
				{
					if (!hasEntityInValue)
					{
						hasEntityInValue = true;
						valueBuilder.S(0);
					}
					tokenEnd = this.position - 1;
					this.state = StateUnquotedEntity;
					entityStart = this.position;
					return;
				}
				if ((charClasses[c] & 1) != 0 || end_ele)
				{
					tokenEnd = this.position - 1;
					// In "a=b/>" the '/' belongs to the empty tag, not to the value, so the value
					// ends one character earlier.
					bool stop = textBuffer[this.position - 2] == '/';
					if (end_ele && stop)
					{
						tokenEnd = this.position - 2;
					}
					markupEnd = this.position;
					EndAttribute();
					if (end_ele)
					{
						textStart = this.position;
						if (stop)
						{
							// end of an empty element tag
							EmptyElement();
						}
						else
						{
							StartElement(false);
						}
						this.state = StateAfterTag;
					}
					else
					{
						this.state = StateInTag;
					}
					return;
				}
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
		}

		private void ReadQuotedValue(char c, int limit, char quote, int entityState)
		{
			while (true)
			{
				if (c == '&')
				{
					if (!ignoreEntities)
					{
						// The builder is cleared only at the first entity of a value. Later
						// entities in the same value add to what it already holds.
						if (!hasEntityInValue)
						{
							hasEntityInValue = true;
							valueBuilder.S(0);
						}
						tokenEnd = this.position - 1;
						entityStart = this.position;
						this.state = entityState;
						return;
					}
				}
				else if (c == quote)
				{
					tokenEnd = this.position - 1;
					EndAttribute();
					this.state = StateInTag;
					return;
				}
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
		}

		private void ReadEndTagOpen(char c, int limit)
		{
			// A '/' that is not followed by a name start character makes "</" plain text.
			// textStart moves back to include the '<'.
			if ((textBuffer[this.position - 2] == '/') && ((charClasses[c] & 2) == 0))
			{
				textStart--;
				this.state = StateContent;
				this.position--;
				return;
			}
			while ((charClasses[c] & 4) != 0)
			{
				if (this.position == limit)
				{
					return;
				}
				c = textBuffer[this.position++];
			}
			this.state = StateEndTagName;
			tokenEnd = this.position - 1;
			ReadEndTagName(c);
		}

		private void ReadEndTagName(char c)
		{
			// The end tag name ends at the first non-whitespace character. If that is not '>', the
			// rest is handled by the end-tag-close state.
			if ((charClasses[c] & 1) == 0)
			{
				markupEnd = this.position;
				EndElement(false);
				this.state = c != '>' ? StateEndTagClose : StateAfterTag;
			}
		}

		/// <summary>
		/// Makes a private copy of the shared character class table before it is changed.
		/// </summary>
		private void EnsureOwnCharClasses()
		{
			// The static table is shared by all instances, so it is copied before the first
			// change. Changes then affect only this parser.
			if (charClasses == CharClassTable)
			{
				charClasses = new byte[CharClassTable.Length];
				ArrayCopyUtil.i(CharClassTable, 0, charClasses, 0, CharClassTable.Length);
			}
		}

		/// <summary>
		/// Calls the Character Data event in the result holder with the passed data.
		/// </summary>
		public void ReportText(string data)
		{
			if (eventSink != null)
			{
				eventSink.Ik(data);
			}
		}

		/// <summary>
		/// Calls the namespace declaration event in the result holder with the passed data.
		/// </summary>
		public void ReportNamespace(string data, string data2)
		{
			if (eventSink != null)
			{
				eventSink.JZ(data, data2);
			}
		}

		/// <summary>
		/// Calls the end of namespace scope event in the result holder with the passed data.
		/// </summary>
		public void ReportNamespaceEnd(string data)
		{
			if (eventSink != null)
			{
				eventSink.IB(data);
			}
		}

		/// <summary>
		/// Calls the ignorable characters event in the result holder with the passed data.
		/// </summary>
		public void ReportCharacters(string data)
		{
			if (eventSink != null)
			{
				eventSink.Ia(data);
			}
		}

		/// <summary>
		/// Calls the entity event in the result holder, which may replace the resolved text in buf.
		/// </summary>
		public void ReportEntityReference(string name, TextBuilder buf)
		{
			if (eventSink != null)
			{
				// A one-element array lets the sink pass back new text, which then replaces the
				// builder's contents.
				string[] normalizedName = new string[1];
				normalizedName[0] = buf.r();

				eventSink.Ja(name, normalizedName);
				buf.S(0);
				buf.BC(normalizedName[0]);
			}
		}

		/// <summary>
		/// Calls the start element event in the result holder with the passed data.
		/// </summary>
		public void ReportStartTag(string qName, string a, string newName, bool push)
		{
			if (eventSink != null)
			{
				eventSink.QI(qName, a, newName, push);
			}
		}

		/// <summary>
		/// Calls the end element event in the result holder with the passed data.
		/// </summary>
		public void ReportEndTag(string a, string b, string c, bool push)
		{
			if (eventSink != null)
			{
				eventSink.Qx(a, b, c, push);
			}
		}

		/// <summary>
		/// Attribute values are not passed to the result holder.
		/// </summary>
		public void ReportXmlDeclaration(string data, string data2)
		{
		}

		/// <summary>
		/// Calls the XML declaration event in the result holder with the passed data.
		/// </summary>
		public void ReportXmlDecl(string data)
		{
			if (eventSink != null)
			{
				eventSink.IZ(data);
			}
		}

		/// <summary>
		/// Calls the comment event in the result holder with the passed data.
		/// </summary>
		public void ReportComment(string data)
		{
			if (eventSink != null)
			{
				eventSink.It(data);
			}
		}

		/// <summary>
		/// Calls the CDATA event in the result holder with the passed data.
		/// </summary>
		public void ReportCData(string a, string data)
		{
			if (eventSink != null)
			{
				eventSink.JC(a, data);
			}
		}

		/// <summary>
		/// Calls the DocType event in the result holder with the passed data.
		/// </summary>
		public void ReportProcessingInstruction(string data)
		{
			if (eventSink != null)
			{
				eventSink.IC(data);
			}
		}

		/// <summary>
		/// Calls the exception event in the result holder with the passed data.
		/// </summary>
		public override void ReportError(int errNum, string data)
		{
			if (eventSink != null)
			{
				eventSink.Jx(errNum, data);
			}
		}
	}
}
