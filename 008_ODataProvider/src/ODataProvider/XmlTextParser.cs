/*
 * Parses XML text that may arrive in pieces. It reports tokens as callbacks to an optional
 * ISessionHandler target and, with BuildDOM on, builds an XmlNode tree that paths can select.
 * AppendString and AppendCharRange add text to TextBuffer and run Parse, a character state machine
 * whose state and offsets survive between calls, so a tag or entity split across appends is
 * finished by the next one. Completed tokens pass through the End and Start helpers, which track
 * namespaces and open elements when checking is on and create or close nodes for the DOM.
 * VerifyEndState or FlushAndReset must follow the last append to flush trailing text.
 */
namespace ODataProvider
{
  #region Using directives.
  using System ;
  using System.Text ;
  using System.Collections ;
  using System.Collections.Generic ;
  using System.Security ;
  using System.Runtime.InteropServices ;
  #endregion Using directives.

  internal sealed class XmlTextParser : MimeContext
  {
    #region Member variables.

    /// <summary>
    /// Bits of a CharTable entry; one character may carry several.
    /// </summary>
    private const byte          FLAG_WHITESPACE = 1 ;
    private const byte          FLAG_NAME_START = 2 ;
    private const byte          FLAG_NAME_CHAR = 4 ;
    /// <summary>
    /// Name-start characters get both bits, so loops that test only FLAG_NAME_CHAR while scanning
    /// the rest of a name also accept them. Digits, '-' and '.' carry only FLAG_NAME_CHAR, so they
    /// cannot begin a tag name unless AllowLeadingDigit adds the start bit.
    /// </summary>
    private const byte          FLAG_ALPHACHAR = FLAG_NAME_START | FLAG_NAME_CHAR ;
    /// <summary>
    /// Bits of prefixOptions. When one is set, an unknown element or attribute prefix is reported
    /// through ReportError and gets an empty namespace instead of throwing.
    /// </summary>
    private const int           FLAG_IGNORE_BAD_ATTR_PREFIX = 1 ;
    private const int           FLAG_IGNORE_BAD_ELEM_PREFIX = 2 ;

    /// <summary>
    /// Parser states held in state; the values are labels only. ResetState sets state to 0, which
    /// is STATE_CONTENT, so a fresh parser starts in content. STATE_START is entered when most
    /// markup closes, so that leading whitespace can be split off.
    /// </summary>
    private const int           STATE_CONTENT = 0 ;
    private const int           STATE_TAG_NAME = 1 ;
    private const int           STATE_TAG_OPEN = 2 ;
    private const int           STATE_IN_TAG = 3 ;
    private const int           STATE_ATTR_NAME = 4 ;
    private const int           STATE_AFTER_ATTR_NAME = 5 ;
    private const int           STATE_ATTR_EQUALS = 6 ;
    private const int           STATE_ATTR_VALUE = 7 ;
    private const int           STATE_START = 8 ;
    private const int           STATE_ATTR_SQUOTE = 11 ;
    private const int           STATE_ATTR_DQUOTE = 12 ;
    private const int           STATE_END_TAG = 13 ;
    private const int           STATE_CONTENT_ENTITY = 14 ;
    private const int           STATE_ATTR_VALUE_ENTITY = 15 ;
    private const int           STATE_ATTR_SQUOTE_ENTITY = 16 ;
    private const int           STATE_ATTR_DQUOTE_ENTITY = 17 ;
    private const int           STATE_END_TAG_CLOSE = 18 ;
    private const int           STATE_COMMENT_OPEN = 19 ;
    private const int           STATE_COMMENT = 20 ;
    private const int           STATE_PI = 21 ;
    private const int           STATE_MARKUP_DECL = 22 ;
    private const int           STATE_DECL = 23 ;
    private const int           STATE_CHARDATA = 24 ;
    private const int           STATE_CHARDATA_OPEN = 25 ;
    private const int           STATE_DECL_SQUOTE = 26 ;
    private const int           STATE_DECL_DQUOTE = 27 ;
    private const int           STATE_DECL_SUBSET = 28 ;
    private const int           STATE_END_TAG_NAME = 29 ;
    private const int           STATE_COMMENT_DASH = 30 ;
    private const int           STATE_COMMENT_END = 31 ;

    /// <summary>
    /// Splits name=value pairs out of a processing instruction; it is built once in the static
    /// constructor.
    /// </summary>
    private static RegexHelper  attributePattern ;
    /// <summary>
    /// Flag bits for each UTF-16 code unit, shared by every instance. An instance reads it through
    /// charFlags until one of its setters forces a private copy.
    /// </summary>
    public static byte[]        CharTable ;

    private NamespaceManager    namespaceManager = null ;
    private String              nameStartChars = null ;
    private String              whitespaceChars = null ;
    private XmlNode             lastResolvedNode = null ;
    private String              lastResolvedPath = null ;
    /// <summary>
    /// rawStart..rawEnd spans the markup of the token being reported. Each completed event sets
    /// rawStart to rawEnd, and when content is not cached CompactBuffer may drop everything before
    /// rawStart.
    /// </summary>
    private int                 rawStart = 0 ;
    private int                 rawEnd = 0 ;
    /// <summary>
    /// Count of characters CompactBuffer has removed from the front of TextBuffer; adding it back
    /// turns a buffer offset into a stream offset.
    /// </summary>
    private int                 discardedLength = 0 ;
    /// <summary>
    /// textStart..textEnd is character data not yet reported; FlushText consumes it.
    /// </summary>
    private int                 textStart = 0 ;
    private int                 textEnd = 0 ;
    /// <summary>
    /// tokenStart..tokenEnd marks the current name, attribute value, comment body or instruction
    /// text.
    /// </summary>
    private int                 tokenStart = 0 ;
    private int                 tokenEnd = 0 ;
    /// <summary>
    /// entityStart..entityEnd is the entity name between '&amp;' and its terminator, excluding
    /// both.
    /// </summary>
    private int                 entityStart = 0 ;
    private int                 entityEnd = 0 ;
    /// <summary>
    /// Offset of the '&lt;' that opened the current tag, set in STATE_TAG_OPEN.
    /// </summary>
    private int                 elementStart = 0 ;

    /// <summary>
    /// Starts as the shared CharTable; CopyCharTable swaps in a private copy before any change made
    /// by this instance.
    /// </summary>
    private byte[]              charFlags = CharTable ;
    private int                 state = 0 ;
    private NameTable           nameTable = null ;
    private String              elementName = null ;
    private String              attributeName = null ;
    /// <summary>
    /// Holds the appended text, and every offset field indexes into it. With CacheContent on it
    /// only grows; otherwise CompactBuffer trims its front before each append.
    /// </summary>
    protected internal StringBuilder TextBuffer = null ;
    private Boolean             checkElements = false ;
    private Boolean             buildDom = false ;
    /// <summary>
    /// Must stay on while the DOM is built, because nodes keep offsets into TextBuffer that
    /// compaction would shift. SetBuildDom ties the two settings together.
    /// </summary>
    private Boolean             cacheContent = true ;
    private Boolean             htmlComments = false ;
    /// <summary>
    /// Stack of open element names used by the balance check. EndElementName fills it and
    /// EndElement checks and pops it.
    /// </summary>
    protected internal ObjectList2 OpenElements = null ;
    protected internal ObjectList2 NamespaceDecls = null ;
    private Boolean             collectNamespaces = true ;
    private String              lastXPath = "" ;
    private Boolean             resolveXPathOnSet = true ;
    /// <summary>
    /// Attributes of the tag being parsed. STATE_CONTENT replaces it with a new list at each '&lt;'
    /// unless attribute events are on, and SelectNode points it at the selected node's list.
    /// </summary>
    protected internal ObjectList2 Attributes = null ;
    protected internal XmlNode  RootNode = null ;
    protected internal XmlNode  CurrentNode = null ;
    /// <summary>
    /// Starts at 3, so both ignore flags are on by default.
    /// </summary>
    private int                 prefixOptions = 3 ;
    private Boolean             normalizeNewlines = true ;
    private Boolean             inScript = false ;
    private Boolean             preserveWhitespace = false ;
    private Boolean             errorOnEmptyAttr = false ;
    /// <summary>
    /// Index in TextBuffer of the next character to read. Parse advances it to the end index passed
    /// by Advance and stops there.
    /// </summary>
    private int                 position = 0 ;
    /// <summary>
    /// Decoded attribute value being built when the value contains entities. hasPendingValue says
    /// whether this buffer, rather than the plain token range, holds the value.
    /// </summary>
    private TextBuffer          pendingValue = new TextBuffer();
    private Boolean             hasPendingValue = false ;
    private ISessionHandler     target = null ;
    private Boolean             checkPendingException = true ;
    private Boolean             allowLeadingDigit = false ;
    private Boolean             literalEntities = false ; //Enable entity references (false = entity reference event).
    private Boolean             expandEntities = true ;
    /// <summary>
    /// When true, ResolveEntity skips OnEntity, so the target cannot replace entity text.
    /// </summary>
    private Boolean             disableEvalEntityEvents = false ;
    private Boolean             attributeEvents = false ;
    /// <summary>
    /// When it is 1, entities are decoded even without a DOM; ResolveEntity tests it together with
    /// buildDom.
    /// </summary>
    private int                 entityContext = 0 ;
    /// <summary>
    /// Set from the encoding pair of a processing instruction.
    /// </summary>
    private String              declaredEncoding = "" ;
    /// <summary>
    /// ElementTag of each open element. ResolveElementTag pushes one at each start tag and pops it
    /// at the matching end tag, so an end tag reuses the namespace resolved at its start.
    /// </summary>
    private Stack<ElementTag>   elementStack = new Stack<ElementTag>();
    #endregion Member variables.

    /// <summary>
    /// Fills CharTable once. Whitespace gets FLAG_WHITESPACE. Letters, ':', '_' and the listed
    /// Unicode ranges get both name bits. Digits, '-', '.', the middle dot and the combining ranges
    /// get only FLAG_NAME_CHAR. Code units outside every range, surrogates included, keep 0 and end
    /// any name.
    /// </summary>
    static XmlTextParser()
    {
      int code ;

      // Group 1 is the name and group 2 an optional opening quote. Group 3 is the value: up to the
      // matching quote when a quote was seen, otherwise a run of word characters; the trailing \2?
      // takes the closing quote. For version="1.0" the name is version and the value 1.0, and for
      // a=b the value is b.
      attributePattern = new RegexHelper( "(\\w*)=(\"|')?((?:(?<=')[^']*)|(?:(?<=\")[^\"]*)|[\\w]*)\\2?") ;
      CharTable = new byte[65536] ;

      CharTable[' '] |= FLAG_WHITESPACE ;
      CharTable['\t'] |= FLAG_WHITESPACE ;
      CharTable['\n'] |= FLAG_WHITESPACE ;
      CharTable['\r'] |= FLAG_WHITESPACE ;
      CharTable['\f'] |= FLAG_WHITESPACE ;

      CharTable[':'] |= FLAG_ALPHACHAR ;
      CharTable['_'] |= FLAG_ALPHACHAR ;
      for (code = 'A'; code <= 'Z'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = 'a'; code <= 'z'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u00C0'; code <= '\u00D6'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u00D8'; code <= '\u00F6'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u00F8'; code <= '\u02FF'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u0370'; code <= '\u037D'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u037F'; code <= '\u1FFF'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u200C'; code <= '\u200D'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u2070'; code <= '\u218F'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u2C00'; code <= '\u2FEF'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\u3001'; code <= '\uD7FF'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\uF900'; code <= '\uFDCF'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }
      for (code = '\uFDF0'; code <= '\uFFFD'; code++) { CharTable[code] |= FLAG_ALPHACHAR ; }

      CharTable['-'] |= FLAG_NAME_CHAR;
      CharTable['.'] |= FLAG_NAME_CHAR;
      CharTable['\u00B7'] |= FLAG_NAME_CHAR ;
      for (code = '0'; code <= '9'; code++) { CharTable[code] |= FLAG_NAME_CHAR ; }
      for (code = '\u0300'; code <= '\u036F'; code++) { CharTable[code] |= FLAG_NAME_CHAR ; }
      for (code = '\u203F'; code <= '\u2040'; code++) { CharTable[code] |= FLAG_NAME_CHAR ; }
    }

    /// <summary>
    /// Only a target that implements ISessionHandler is kept. Any other object leaves target null,
    /// and every On method then does nothing.
    /// </summary>
    public XmlTextParser( Object initTarget, Object initOptions ) : base( initOptions )
    {
      if ( initTarget is ISessionHandler ) { this.target = (ISessionHandler) initTarget  ; }
      Initialize();
    }


    /// <summary>
    /// Drops every buffer and list. Initialize, which builds them, runs only from the constructor,
    /// so after this AppendString, Flush and similar calls hit null references.
    /// </summary>
    public override void Reset( bool inFinalize )
    {
      OpenElements = null ;
      namespaceManager = null ;
      Attributes = null ;
      NamespaceDecls = null ;
      nameTable = null ;
      RootNode = null;
      CurrentNode = null;
      TextBuffer  = null ;
      base.Reset(inFinalize);
    }

    #region Properties code. (alphabetical)

    /// <summary>
    /// Handles the options this class owns and passes every other name to the base class. In each
    /// branch a true pd.m() returns the current value as text; otherwise the value from pd.s(),
    /// pd.b() or pd.c() is stored, and the branch falls through to the final empty-string return.
    /// </summary>
    protected internal override String GetOption( IParameterSource pd )
    {
      if ( pd.r( "IgnoreBadAttributePrefixes" ) ) { if ( pd.m() ) { return ( "" + GetIgnoreBadAttributePrefixes() ) ; } SetIgnoreBadAttributePrefixes( pd.s() ) ; }
      else if ( pd.r( "IgnoreBadElementPrefixes" ) ) { if ( pd.m() ) { return ( "" + GetIgnoreBadElementPrefixes() ) ; } SetIgnoreBadElementPrefixes( pd.s() ) ; }
      else if ( pd.r( "CacheContent" ) ) { if ( pd.m() ) { return ( "" + GetCacheContent() ) ; } SetCacheContent( pd.s() ) ; }
      else if (pd.r("DisableEvalEntityEvent"))
      {
        if (pd.m()) { return ("" + GetEvalEntityEvents()); }
        SetEvalEntityEvents(pd.s());
      }
      else if (pd.r("HTMLComments"))
      {
        if (pd.m()) { return ("" + htmlComments); }
        htmlComments = pd.s();
      }
      else if ( pd.r( "ResolveXPathOnSet" ) ) { if ( pd.m() ) { return ( "" + GetResolveXPathOnSet() ) ; } SetResolveXPathOnSet( pd.s() ) ; }
      else if ( pd.r( "CustomNamespace" ) ) { if ( pd.m() ) { return ( "" ) ; } AddCustomNamespace( pd.b() ) ; }
      else if ( pd.r( "PreserveWhitespace" ) ) { if ( pd.m() ) { return ( "" + preserveWhitespace ) ; } preserveWhitespace = pd.s() ; }
      else if ( pd.r( "ErrorOnEmptyAttr" ) ) { if ( pd.m() ) { return ( "" + errorOnEmptyAttr ) ; } errorOnEmptyAttr = pd.s() ; }
      else if ( pd.r( "HasXPath" ) && !pd.m() ) { return ( "" + ExistsNode( pd.b() ) ) ; }
      else if ( pd.r( "CheckPendingException" ) ) { if ( pd.m() ) { return ( "" + checkPendingException ) ; } checkPendingException = pd.s() ; }
      else if ( pd.r( "AllowLeadingDigit" ) ) { if ( pd.m() ) { return ( "" + GetAllowLeadingDigit() ) ; } SetAllowLeadingDigit( pd.s() ) ; }
      else if (pd.r("XContents") && pd.m()) { return (GetNodeContent()); }
      else if (pd.r("RawText") && pd.m()) { return (GetRawText()); }
      else if ( pd.r( "StringProcessingOptions" ) ) { if ( pd.m() ) { return ( "" + GetEntityContext() ) ; } SetEntityContext( pd.c() ) ; }
      else if (pd.r("CurrentElementOffset") && pd.m()) {
        // Without cached content, CompactBuffer shifts elementStart down by whatever it removes,
        // so the removed count is added back. With 100 characters discarded and the tag at buffer
        // index 5, this returns 105.
        if (!cacheContent) { return "" + (discardedLength + this.elementStart); }
        return "" + this.elementStart;
      }
      else
      {
        // Names not handled above end up here. So do HasXPath, XContents, RawText and
        // CurrentElementOffset when asked on the other side of pd.m(), because their conditions
        // are then false.
        return base.GetOption( pd ) ;
      }
      return "" ;
    }

    //Property code. Other.

    protected internal Boolean GetPreserveWhitespace() { return ( preserveWhitespace ) ; }
    protected internal void SetPreserveWhitespace( Boolean value ) { preserveWhitespace = value ; }
    protected internal Boolean GetExpandEntities() { return ( expandEntities ) ; }
    protected internal void SetExpandEntities( Boolean value ) { expandEntities = value ; }
    /// <summary>
    /// This pair reads and writes disableEvalEntityEvents, so true here turns OnEntity callbacks
    /// off.
    /// </summary>
    protected internal Boolean GetEvalEntityEvents() { return ( disableEvalEntityEvents ) ; }
    protected internal void SetEvalEntityEvents( Boolean value ) { disableEvalEntityEvents = value ; }
    /// <summary>
    /// Backs attributeEvents. When true, attributes go to OnAttributeChanged instead of the
    /// Attributes list, and STATE_CONTENT does not replace the list at each tag.
    /// </summary>
    protected internal Boolean GetBuildAttributeList() { return (attributeEvents); }
    protected internal void SetBuildAttributeList(Boolean value) { attributeEvents = value; }
    protected internal int GetEntityContext() { return ( entityContext ) ; }
    protected internal void SetEntityContext( int value ) { entityContext = value ; }
    #endregion Properties code. (alphabetical)

    #region EncodingClass code. (alphabetical)

    public void AddCustomNamespace( String value )
    {
      int index ;
      String prefix, uri ;
      NamespaceEntry entry ;
      int count ;

      index = value.IndexOf( ":" ) ;
      if ( index > -1 )
      {
        prefix = value.Substring( 0, index ) ;
        uri = value.Substring( index + 1 ) ;
        entry = new NamespaceEntry( uri, prefix ) ;
        if ( collectNamespaces ) { NamespaceDecls.Add( entry ) ; }

        // While elements are open, the entry only fills in open tags whose i equals the prefix and
        // whose U is empty, and it is not passed to namespaceManager. With no element open it goes
        // to namespaceManager.a, as EndAttribute does for xmlns declarations.
        count = elementStack.Count ;
        if (count > 0)
        {
          foreach(ElementTag tag in elementStack)
          {
            if (tag.i.Equals(prefix) && tag.U.Equals("")) {
              tag.U = uri;
            }
          }
        }
        else
        {
          namespaceManager.a( entry ) ;
        }
      }
    }

    ///<summary>
    ///Return if XPath should be resolved.
    ///</summary>
    public Boolean GetResolveXPathOnSet()
    {
      Boolean result ;
      result = this.resolveXPathOnSet ;
      return ( result );
    }

    ///<summary>
    ///Resolve Xpath when Set is called.
    ///</summary>
    public void SetResolveXPathOnSet( Boolean value )
    {
      this.resolveXPathOnSet = value ;
    }

    ///<summary>
    ///Enable use of attributes which don't have a prefix that has been previously defined.
    ///</summary>
    public void SetIgnoreBadAttributePrefixes( Boolean value )
    {
      // Sets or clears only its own bit and leaves the element bit untouched.
      prefixOptions = value ? prefixOptions | FLAG_IGNORE_BAD_ATTR_PREFIX : prefixOptions & ~FLAG_IGNORE_BAD_ATTR_PREFIX;
    }

    ///<summary>
    ///Gets if bad attributes prefixes are allowed.
    ///</summary>
    public Boolean GetIgnoreBadAttributePrefixes()
    {
      Boolean result ;
      result = (prefixOptions & FLAG_IGNORE_BAD_ATTR_PREFIX) != 0;
      return ( result );
    }

    ///<summary>
    ///Enable use of elements which don't have a prefix that has been previously defined.
    ///</summary>
    public void SetIgnoreBadElementPrefixes( Boolean value )
    {
      prefixOptions = value ? prefixOptions | FLAG_IGNORE_BAD_ELEM_PREFIX : prefixOptions & ~FLAG_IGNORE_BAD_ELEM_PREFIX;
    }

    ///<summary>
    ///Gets if bad element prefixes are allowed.
    ///</summary>
    public Boolean GetIgnoreBadElementPrefixes()
    {
      Boolean result ;
      result = (prefixOptions & FLAG_IGNORE_BAD_ELEM_PREFIX) != 0;
      return ( result );
    }

    ///<summary>
    ///Returns the raw text of the last token.
    ///</summary>
    public String GetRawText()
    {
      String result ;
      // Raw markup since the last completed event. During the start-element callback for a tag
      // such as <a x='1'> that directly follows another tag, this is the whole tag text. Right
      // after an event rawStart equals rawEnd, so it is empty.
      result = TextBuffer.ToString( rawStart, rawEnd - rawStart ) ;
      return (result);
    }
    ///<summary>
    ///Returns the pending text content.
    ///</summary>
    public String GetPendingText()
    {
      String result ;
      // StringBuilder.ToString throws when textEnd is below textStart, so callers check the range
      // first, as FlushText and EndCharData do.
      result = TextBuffer.ToString( textStart, textEnd - textStart ) ;
      return (result);
    }
    ///<summary>
    ///Returns the text of the current token.
    ///</summary>
    public String GetCurrentName()
    {
      String result ;
      // Unlike GetPendingValue there is no guard: a token with tokenEnd before tokenStart throws.
      result = TextBuffer.ToString( tokenStart, tokenEnd - tokenStart ) ;
      return (result);
    }

    /// <summary>
    /// With hasPendingValue, the unread tail tokenStart..tokenEnd is appended to pendingValue and
    /// the whole decoded text is returned. Each call appends the tail again, so EndAttribute calls
    /// it once per attribute and then clears the flag. Otherwise the raw token range is the value,
    /// or an empty string when the range is empty, as for an attribute with no value.
    /// </summary>
    public String GetPendingValue()
    {
      String result ;
      if (hasPendingValue)
      {
        if (tokenStart < tokenEnd) { pendingValue.Append(TextBuffer.ToString(tokenStart, tokenEnd - tokenStart)); }
        result = pendingValue.GetText();
      }
      else
      {
        result = tokenEnd <= tokenStart ? "" : TextBuffer.ToString(tokenStart, tokenEnd - tokenStart);
      }
      return result;
    }

    public String GetSubstring( int start, int end )
    {
      String text;
      text = TextBuffer.ToString( start, end - start ) ;
      return ( text );
    }
    #endregion EncodingClass code. (alphabetical)

    #region Initialization code. (alphabetical)

    /// <summary>
    /// Builds the lists and the namespace manager that ResetState later only clears.
    /// </summary>
    private void Initialize()
    {
      OpenElements = new ObjectList2();
      namespaceManager = new NamespaceManager();
      Attributes = new ObjectList2();
      NamespaceDecls = new ObjectList2();
      ResetState();
    }

    ///<summary>
    ///Set up the parser for a new file.
    ///</summary>
    private void ResetState()
    {
      // 0 is STATE_CONTENT, so the first characters of a new document are read as content.
      state = 0 ;
      inScript = false ;
      elementName = "" ;
      attributeName = "" ;
      position = 0;
      elementStart = 0;
      rawStart = 0;
      rawEnd = 0;
      discardedLength = 0;
      textStart = 0;
      textEnd = 0 ;
      tokenStart = 0;
      tokenEnd = 0;
      entityStart = 0;
      entityEnd = 0;
      OpenElements.Clear();
      namespaceManager.s();
      RootNode = null;
      CurrentNode = null;
      Attributes.Clear();
      NamespaceDecls.Clear();
      // A new TextBuffer makes earlier offsets meaningless, which is why every offset field is
      // zeroed above.
      nameTable = new NameTable() ;
      TextBuffer = new StringBuilder();
      h( "utf-8" );
    }
    #endregion Initialization code. (alphabetical)

    #region Methods code. (alphabetical)

    ///<summary>
    ///Gets the attribute count.
    ///</summary>
    internal int GetAttributeCount()
    {
      int result ;
      result = Attributes.a();
      return (result);
    }
    ///<summary>
    ///Gets the attribute name for a given index.
    ///</summary>
    internal String GetAttributeName( int index )
    {
      AttributeEntry attribute ;
      String result ;
      attribute = (AttributeEntry) Attributes.N( index ) ;
      result = attribute.X();
      return (result);
    }
    ///<summary>
    ///Gets the attribute value for a given index.
    ///</summary>
    internal String GetAttributeValue( int index )
    {
      AttributeEntry attribute ;
      String result ;
      attribute = (AttributeEntry) Attributes.N( index ) ;
      result = attribute.d();
      return (result);
    }
    ///<summary>
    ///Gets the attribute value for a given name.
    ///</summary>
    internal String GetAttributeByName( String name )
    {
      // Linear scan in list order, so with duplicate names the first one wins. Attributes may be a
      // selected node's list here. A missing name gives an empty string, or error 107 when
      // ErrorOnEmptyAttr is set.
      int index ;
      AttributeEntry attribute ;
      for ( index = 0 ; index < Attributes.a() ; index++ )
      {
        attribute = (AttributeEntry) Attributes.N( index ) ;
        if ( attribute.X().Equals( name ) ) {
          return attribute.d() ;
        }
      }
      if ( errorOnEmptyAttr ) { throw new DirectoryException( 107, "Attribute does not exist." ) ; }
      return "";
    }
    ///<summary>
    ///Close the current node, returning the parser to its parent.
    ///</summary>
    public void NavigateDom( Boolean toParent )
    {
      // Works only on a built DOM with a current node, else it throws 210. Moving up from the root
      // leaves CurrentNode null, after which the next call throws 210.
      XmlNode parent ;
      if ( !buildDom || CurrentNode == null ) {
        throw new DirectoryException( 210, "BuildDOM must have been enabled when parsing the file" ) ;
      }
      if ( toParent )
      {
        if ( CurrentNode.h() == null ) { CurrentNode = null; }
        else { parent = CurrentNode.h(); parent.i( CurrentNode ); CurrentNode = parent; }
      }
      else { CurrentNode.G(); }

      // Relative paths resolve from CurrentNode, so any cached result is dropped whenever the
      // current node moves.
      lastResolvedNode = null;
      lastResolvedPath = "" ;
    }
    ///<summary>
    ///Gets the value of the named attribute.
    ///</summary>
    public String GetAttribute( String name )
    {
      String result ;
      result = GetAttributeByName( name ) ;
      return (result);
    }
    ///<summary>
    ///Appends XML text to the parser.
    ///</summary>
    public void AppendText( String text )
    {
      AppendString( text ) ;
    }

    public void AppendChars( char[] chars, int offset, int length )
    {
      AppendCharRange( chars, offset, length ) ;
    }
    ///<summary>
    ///Resets the parser to its initial state.
    ///</summary>
    public void Flush() { FlushAndReset() ; }

    ///<summary>
    ///Returns if the path resolves to a node.
    ///</summary>
    public Boolean HasNode( String path )
    {
      Boolean result ;
      result = ExistsNode( path ) ;
      return (result);
    }

    ///<summary>
    ///Selects the node at the path, if the document has been built.
    ///</summary>
    public Boolean TrySelectNode( String path )
    {
      Boolean result ;
      // Behaves like SelectNode except that a missing DOM gives false instead of error 210; empty
      // and "." paths also give false.
      if ( path == null || path.Equals( "" ) || path.Equals( "." ) ) { result = false ; }
      else if ( RootNode == null ) { result = false ; }
      else
      {
        result = SelectNode( path ) ;
      }
      return (result);
    }

    /// <summary>
    /// Turning this off makes later appends compact TextBuffer, and makes GetNodeName and
    /// GetNodeContent return empty strings.
    /// </summary>
    public void SetCacheContent( Boolean value ) { cacheContent = value ; }
    public Boolean GetCacheContent() { Boolean result ; result = cacheContent ; return (result); }

    public ObjectList2 GetCurrentAttributes()
    {
      ObjectList2 result ;
      // After SelectNode both choices are the same list, because SelectNode points Attributes at
      // CurrentNode.l.
      result = CurrentNode != null ? CurrentNode.l : Attributes ;
      return ( result );
    }

    internal void AddAttribute( String localName, String namespaceUri, String prefix, String value ) { Attributes.Add( new AttributeEntry( localName, namespaceUri, prefix, value ) ) ; }
    public ObjectList2 GetChildNodes() { ObjectList2 result ;
      // Returns a new empty list rather than null when no node is current.
      if ( CurrentNode == null ) { result = new ObjectList2() ; }
      else { result = CurrentNode.W() ; }
      return (result);
    }

    public NamespaceEntry GetNamespaceEntry( int index )
    {
      NamespaceEntry result ;
      // Throws 202 for an index outside NamespaceDecls, which may be the selected node's list.
      ValidateNamespaceIndex( index ) ;
      result = (NamespaceEntry) NamespaceDecls.N( index ) ;
      return (result);
    }

    internal void ValidateNamespaceIndex( int index ) {
      if ( index < 0 || index >= NamespaceDecls.a() ) { throw new DirectoryException( 202, "Invalid NamespaceIndex." ) ; }
    }
    public ObjectList2 GetNamespaces()
    {
      ObjectList2 result ;
      result = NamespaceDecls;
      return (result);
    }

    public int GetNamespaceCount()
    {
      int result ;
      result = NamespaceDecls.a();
      return (result);
    }
    public String GetNameStartChars()
    {
      String result ;
      result = nameStartChars == null ? "" : nameStartChars ;
      return (result);
    }

    /// <summary>
    /// Adds both name bits to each given character. Bits are only ever added, and null or empty
    /// input leaves both the table and the stored string unchanged.
    /// </summary>
    public void SetNameStartChars( String chars )
    {
      Int32 i;
      if (chars == null || chars.Length == 0) { return; }
      CopyCharTable();
      // chars[i] is a char, so the index always falls within the 65536-entry table.
      for (i = 0; i < chars.Length; i++) { charFlags[chars[i]] |= FLAG_ALPHACHAR; }
      nameStartChars = chars;
    }

    public String GetWhitespaceChars( )
    {
      String result ;
      result = whitespaceChars == null ? "" : whitespaceChars ;
      return (result);
    }

    /// <summary>
    /// Adds FLAG_WHITESPACE to each given character in this instance's table. Those characters then
    /// count as whitespace wherever the parser skips or trims it.
    /// </summary>
    public void SetWhitespaceChars( String chars )
    {
      Int32 i;
      if (chars == null || chars.Length == 0) { return; }
      CopyCharTable();
      for (i = 0; i < chars.Length; i++) { charFlags[chars[i]] |= FLAG_WHITESPACE; }
      whitespaceChars = chars;
    }

    public Boolean GetAllowLeadingDigit()
    {
      Boolean result ;
      result = allowLeadingDigit ;
      return (result);
    }

    /// <summary>
    /// Turning this on adds FLAG_NAME_START to '0' through '9', so a tag may start with a digit.
    /// Turning it off only clears the stored flag and leaves those bits set.
    /// </summary>
    public void SetAllowLeadingDigit( Boolean allow )
    {
      Int32 i;
      if ( allow ) {
        CopyCharTable();
        // ':' is the code unit after '9', so the loop covers exactly the ten digits.
        for ( i = '0'; i < ':'; i++) { charFlags[i] |= FLAG_NAME_START ; }
      }
      allowLeadingDigit = allow ;
    }

    public Boolean GetNormalizeNewlines()
    {
      Boolean result ;
      result = normalizeNewlines ;
      return (result);
    }

    public void SetNormalizeNewlines( Boolean value )
    {
      normalizeNewlines = value ;
    }

    /// <summary>
    /// Turning the DOM on also turns on the balance check and content caching, since nodes keep
    /// offsets into TextBuffer. Turning it off disables caching but leaves the balance check as it
    /// was.
    /// </summary>
    public void SetBuildDom( Boolean value )
    {
      buildDom = value ;
      if ( value ) { checkElements = true; cacheContent = true; }
      else { cacheContent = false; }
    }

    public void SetCheckElementBalance( Boolean value )
    {
      checkElements = value ;
    }

    public int GetPosition()
    {
      int result ;
      result = position ;
      return (result);
    }

    public void ParseXml( String text, Boolean requireDom ) { ParseXmlWithReset( text, requireDom, true ) ; }

    /// <summary>
    /// The order matters: reset, force the DOM on, append, verify, then select the root with "/".
    /// If no element was parsed, that selection throws 210 even when requireDom is false.
    /// </summary>
    public void ParseXmlWithReset( String text, Boolean requireDom, Boolean reset )
    {
      if ( reset ) { FlushAndReset(); }
      this.SetBuildDom( true );
      AppendString( text );
      this.VerifyEndState( requireDom );
      ValidateXPath( "/" );
    }

    /// <summary>
    /// The cached path result is dropped first because new text can add nodes. Parsing then runs
    /// from position to position plus the new length, covering exactly the appended characters.
    /// </summary>
    public void AppendString( String text )
    {
      int length ;

      lastResolvedPath = "" ;

      if ( cacheContent ) { TextBuffer.Append( text ) ; }
      else
      {
        // Compaction happens before the append, so the offsets saved by the previous Parse are
        // shifted while they still refer to the old buffer.
        CompactBuffer() ;
        TextBuffer.Append( text ) ;
      }

      length = text.Length;
      Advance( position + length ) ;
    }

    public void AppendCharRange( char[] chars, int offset, int length )
    {
      // A null array or a negative offset is ignored. A length running past the array is cut to
      // what remains, so asking for 10 characters from offset 8 of a 12-character array appends 4.
      if ( chars == null || offset < 0 ) { return ; }

      lastResolvedPath = "" ;

      if ( offset + length > chars.Length ) {
        length = chars.Length - offset;
      }
      if ( cacheContent ) {
        TextBuffer.Append( chars, offset, length ) ;
      }
      else
      {
        CompactBuffer();
        TextBuffer.Append( chars, offset, length ) ;
      }

      lastResolvedPath = "" ;

      Advance( position + length ) ;
    }

    /// <summary>
    /// Text after the last tag has no closing '&lt;' to flush it. So when nothing is pending in a
    /// content state, the pending range is stretched to position and reported whole, untrimmed, by
    /// FlushText(0), and then all state is cleared.
    /// </summary>
    public void FlushAndReset()
    {
      if ( this.textStart >= this.textEnd && ( this.state == STATE_START || this.state == STATE_CONTENT || this.state == STATE_CONTENT_ENTITY ) ) {
        this.textEnd = position ;
      }
      this.FlushText( 0 );
      ResetState() ;
      lastXPath = "" ;
      lastResolvedPath = "";
      lastResolvedNode = null;
      N( (Exception) null );
    }

    /// <summary>
    /// Uses the same trailing-text step as FlushAndReset, but mode 2 moves trailing whitespace to
    /// OnWhitespace. The checks then run in order: open elements give 206, a DOM without a current
    /// node gives 210 when requireDom is set, and any state other than content or start gives 205,
    /// as for input that stops inside a tag, comment or entity.
    /// </summary>
    internal void VerifyEndState( Boolean requireDom )
    {
      rawEnd = position ;
      if ( this.textStart >= this.textEnd && ( this.state == STATE_START || this.state == STATE_CONTENT || this.state == STATE_CONTENT_ENTITY ) ) {
        this.textEnd = position ;
      }
      this.FlushText( 2 ) ;
      if ( checkElements )
      {
        if ( OpenElements.a() > 0 ) { throw new DirectoryException( 206, "Document contains unbalanced elements." ) ; }
      }
      if ( buildDom )
      {
        if ( requireDom && CurrentNode == null )
        {
          throw new DirectoryException( 210, "DOM tree unavailable: no XML markup was found in input text." );
        }
      }
      if ( this.state != STATE_CONTENT && this.state != STATE_START ) { throw new DirectoryException( 205, "Invalid end state for parser." ) ; }
    }

    ///<summary>Get the content of the current element only.</summary>
    public String GetNodeName()
    {
      String result ;
      if (CurrentNode == null || !cacheContent) { result = ""; }
      else {
        // Reads the TextBuffer range from CurrentNode.o to eyl; EndElement sets eyl just past the
        // closing tag. The result is empty without caching, because the offsets may no longer
        // match the buffer.
        result = GetTextRange(CurrentNode.o, CurrentNode.eyl);
      }
      return result;
    }
    ///<summary>Gets the content of the element and its children.</summary>
    public String GetNodeContent()
    {
      String result ;
      if (CurrentNode == null || !cacheContent) { result = ""; }
      else {
        // EndElement sets eyn to the '<' of the end tag, or to eym for an empty element, so <a/>
        // yields an empty string.
        result = GetTextRange(CurrentNode.eym, CurrentNode.eyn);
      }
      return result;
    }

    public String GetTextRange( int start, int end )
    {
      String text ;
      // There is no range check: an end below start throws from StringBuilder.ToString.
      text = TextBuffer.ToString( start, end - start ) ;
      return (text);
    }

    ///<summary>Get the local name of the current element.</summary>
    public String GetNodeLocalName()
    {
      String result;
      if (CurrentNode == null) { result = ""; }
      else {
        result = CurrentNode.a();
      }
      return result;
    }

    ///<summary>Get the namespace of the current element.</summary>
    public String GetNodeNamespace()
    {
      String result;
      if (CurrentNode == null) { result = ""; }
      else {
        result = CurrentNode.Y();
      }
      return result;
    }
    ///<summary>Get the element name of the parent element.</summary>
    public String GetParentName()
    {
      String result;
      if (CurrentNode == null || CurrentNode.h() == null) { result = ""; }
      else {
        result = CurrentNode.h().a();
      }
      return result;
    }
    ///<summary>Gets the offset of the current element.</summary>
    public int GetNodeOffset()
    {
      int result;
      if (CurrentNode == null) { result = 0; }
      else {
        result = CurrentNode.u();
      }
      return result;
    }
    ///<summary>Gets the prefix of the current element.</summary>
    public String GetNodePrefix()
    {
      String result;
      if (CurrentNode == null) { result = ""; }
      else {
        result = CurrentNode.V();
      }
      return result;
    }
    ///<summary>Gets the text of the current element.</summary>
    public String GetNodeText()
    {
      String result;
      if (CurrentNode == null) { result = ""; }
      else {
        // eyk collects the text reported while this node was current, including EVDEFEN sections.
        // Text inside child elements goes to the child, which is current at that time.
        result = CurrentNode.eyk.ToString();
      }
      return result;
    }

    public String GetLastXPathValue() { String result ; result = lastXPath ; return (result); }

    ///<summary>
    ///Runs an XPath query against the document.
    ///</summary>
    public Boolean ExistsNode( String path )
    {
      Boolean result ;
      // Never throws for a missing DOM and returns false instead; empty and "." paths are false
      // too.
      if ( path == null || path.Equals( "" ) || path.Equals( "." ) ) { result = false ; }
      else if ( RootNode == null ) { result = false ; }
      else
      {
        result = ( ResolveNodePath( path ) != null ) ;
      }

      return (result);
    }

    /// <summary>
    /// Only absolute paths are answered from the one-entry cache, because a relative result depends
    /// on CurrentNode. A leading '/' is stripped and the walk starts at RootNode; otherwise it
    /// starts at CurrentNode, or at RootNode when none is current. A null result is cached as well,
    /// and StartElement drops it so the path is tried again once new elements exist.
    /// </summary>
    public XmlNode ResolveNodePath( String path )
    {
      Boolean absolute = false ;
      XmlNode node = null;
      XmlNode result;

      if ( path.Equals( lastResolvedPath ) && lastResolvedPath.StartsWith( "/" ) ) {
        result = lastResolvedNode ;
      }
      else {
        lastResolvedPath = path ;
        node = null ;

        if ( path.StartsWith( "/" ) )
        {
          absolute = true;
          path = path.Substring( 1 ) ;
        }
        if ( !absolute && CurrentNode != null ) { node = CurrentNode; }
        else { node = RootNode; }

        PathSplitter splitter = new PathSplitter( path, "/" ) ;
        if ( splitter.s() && node != null ) { node = node.c( splitter, absolute ) ; }

        lastResolvedNode = node;
        result = node;
      }
      return (result);
    }

    ///<summary>Validates that the path selects a node.</summary>
    public void ValidateXPath( String path )
    {
      // Empty and "." paths pass silently. Any other path must select a node, or error 207 is
      // thrown; a missing DOM throws 210 from SelectNode.
      if ( path == null || path.Equals( "" ) || path.Equals( "." ) ) { }
      else
      {
        if ( !SelectNode( path ) ) { throw new DirectoryException( 207, "Invalid XPath." ) ; }
      }
    }

    ///<summary>Resolves an XPath and makes its node the current one.</summary>
    public Boolean SelectNode( String path )
    {
      Boolean result ;
      XmlNode node ;
      if ( path == null || path.Equals( "" ) || path.Equals( "." ) ) { result = false ; }
      else if ( RootNode == null )
      {
        throw new DirectoryException( 210, "DOM tree unavailable (set BuildDOM to true and reparse)." ) ;
      }
      else
      {
        // On success the node becomes current, and Attributes and NamespaceDecls point at its
        // lists, so the attribute and namespace getters describe the selected element. With
        // ResolveXPathOnSet, the stored last path is node.q() rather than the given path. A failed
        // lookup leaves the current node and the lists as they were.
        node = ResolveNodePath( path ) ;
        if ( node != null )
        {
          CurrentNode = node;
          Attributes = CurrentNode.l ;
          NamespaceDecls = CurrentNode.Q;
          if ( resolveXPathOnSet ) { path = node.q(); }
          lastXPath = path;
        }
        result = ( node != null ) ;
      }
      return (result);
    }
    #endregion Methods code. (alphabetical)

    #region Private implementation code. (alphabetical)

    ///<summary>
    ///Reports decoded text to the target.
    ///</summary>
    private void EmitText( String text )
    {
      // An empty string leaves rawStart and textStart where they are, so nothing is marked as
      // consumed.
      if ( text.Length <= 0 ) { return ; }
      OnText( text );
      if ( buildDom && CurrentNode != null ) { CurrentNode.eyk += text; }

      rawStart = rawEnd ;
      // Callers set textEnd just past the entity first, so this moves textStart beyond the raw
      // entity and it is not reported again as plain text.
      textStart = this.textEnd ;
    }

    /// <summary>
    /// Reports textStart..textEnd and marks it consumed. Mode 0 sends it whole as text and mode 1
    /// as ignorable whitespace. Mode 2 splits off trailing whitespace (unless PreserveWhitespace is
    /// set) and sends it as whitespace after the text. Mode 3 always trims trailing whitespace and
    /// keeps it pending. With nothing pending, textStart moves to position unless the state is
    /// STATE_START without PreserveWhitespace, which keeps whitespace after a tag collectable.
    /// </summary>
    private void FlushText( int flags )
    {
      String text;
      int end;
      if ( this.textStart < this.textEnd )
      {
        switch ( flags )
        {
          case 0:
            text = GetPendingText();
            OnText( text );
            if ( buildDom && CurrentNode != null ) { CurrentNode.eyk += text; }
            break;
          case 1:
            this.OnWhitespace( GetPendingText() );
            break;
          case 2:
            end = this.textEnd;
            // Trailing whitespace before a tag is split off here, so "x " before '<' gives the
            // text x and one space of whitespace.
            if ( !preserveWhitespace ) { while ( end > textStart && ( charFlags[(Int32) TextBuffer[end - 1] ] & FLAG_WHITESPACE ) != 0 ) --end ; }
            if ( end > textStart )
            {
              text = TextBuffer.ToString( textStart, end - textStart );
              OnText( text );
              if ( buildDom && CurrentNode != null ) { CurrentNode.eyk += text; }
            }
            if ( end < this.textEnd ) { this.OnWhitespace( TextBuffer.ToString( end, this.textEnd - end ) ); }
            break;
          // Runs at each newline when NormalizeNewlines is on. For ab, two spaces, a newline and
          // then cd followed by '<', this reports ab at the newline and leaves the spaces and
          // newline pending, so the later '<' reports them together with cd. rawStart moves only
          // when text was reported.
          case 3:
            end = this.textEnd;
            while ( end > textStart && ( charFlags[(Int32) TextBuffer[end - 1] ] & FLAG_WHITESPACE ) != 0 ) { --end ; }
            if ( end > textStart )
            {
              text = TextBuffer.ToString( textStart, end - textStart );
              OnText( text );
              rawStart = rawEnd;
              if ( buildDom && CurrentNode != null ) { CurrentNode.eyk += text; }
            }
            textStart = end;
            return;
        }
        rawStart = rawEnd;
        textStart = this.textEnd;
      }
      else if ( preserveWhitespace || this.state != STATE_START )
      {
        textStart = position;
      }
    }

    /// <summary>
    /// Compares the name in place in the buffer, without building a string, against the five
    /// predefined names. Any other name leaves result empty, and the caller then keeps the raw
    /// form.
    /// </summary>
    private void DecodeEntity( System.Text.StringBuilder buffer, int start, int end, TextBuffer result )
    {
      int length;
      length = end - start;
      if ( length == 2 && buffer[start] == 'l' && buffer[start + 1] == 't' ) { result.Append( '<' ); }
      else if ( length == 2 && buffer[start] == 'g' && buffer[start + 1] == 't' ) { result.Append( '>' ); }
      else if ( length == 3 && buffer[start] == 'a' && buffer[start + 1] == 'm' && buffer[start + 2] == 'p' ) { result.Append( '&' ); }
      else if ( length == 4 && buffer[start] == 'a' && buffer[start + 1] == 'p' && buffer[start + 2] == 'o' && buffer[start + 3] == 's' )
      {
        result.Append( '\'' ) ;
      }
      else if ( length == 4 && buffer[start] == 'q' && buffer[start + 1] == 'u' && buffer[start + 2] == 'o' && buffer[start + 3] == 't' )
      {
        result.Append( '\"' ) ;
      }
      else if ( length > 0 && buffer[start] == '#' )
      {
        // A lowercase x after '#' selects hex through ByteUtils.ParseHex; otherwise the reference
        // is read as decimal, so #65 gives 'A'. Parse failures are swallowed and leave result
        // empty, as for '&#' with no digits or an uppercase X.
        try
        {
          if ( buffer[start + 1] == 'x' ) { result.Append( (char) ByteUtils.ParseHex( buffer.ToString( start + 2, end - ( start + 2 ) ) ) ) ; }
          else { result.Append( (char) Int32.Parse( buffer.ToString( start + 1, end - ( start + 1 ) ) ) ) ; }
        }
        catch(Exception) { }
      }
    }
    /// <summary>
    /// Decoding happens only with the DOM on or with entity context 1. Otherwise, and for unknown
    /// names, the raw &amp;name is rebuilt, adding ';' only when that was the terminator, so
    /// &amp;foo; stays &amp;foo; and an unterminated &amp;foo stays &amp;foo. With the DOM on,
    /// &amp;lt; becomes &lt;.
    /// </summary>
    private String ResolveEntity( char terminator )
    {
      TextBuffer decoded = new TextBuffer(16);
      String text;

      if ( buildDom || entityContext == 1 )
      {
        DecodeEntity( this.TextBuffer, entityStart, entityEnd, decoded );
      }

      if (decoded.GetLength() == 0)
      {
        text = GetSubstring( entityStart, entityEnd );
        decoded.Append('&');
        decoded.Append( text );
        if ( terminator == ';' ) { decoded.Append( terminator ) ; }
      }

      // OnEntity gets the name without '&' or ';' together with the decoded or raw text, and may
      // replace that text.
      if ( !disableEvalEntityEvents )
      {
        String entityName;
        entityName = GetSubstring( entityStart, entityEnd );
        OnEntity( entityName, decoded ) ;
      }

      text = decoded.GetText();

      return ( text ) ;
    }

    #region Parser FSM code.
    /// <summary>
    /// Runs as soon as the tag name ends, before any attribute. With checking on it calls
    /// namespaceManager.X() and records the name, so xmlns attributes read next belong to this
    /// element and its prefix can resolve in StartElement. EndElement makes the matching
    /// namespaceManager and OpenElements calls for the same element.
    /// </summary>
    private void EndElementName()
    {
      elementName = nameTable.K( TextBuffer, tokenStart, tokenEnd ) ;
      tokenStart = position;
      attributeName = "";

      if ( checkElements )
      {
        namespaceManager.X();
        OpenElements.V( elementName );
      }
    }

    private void EndAttributeName()
    {
      attributeName = nameTable.K( TextBuffer, tokenStart, tokenEnd ) ;
      tokenStart = position;
    }

    /// <summary>
    /// There are three paths. With checking on, an xmlns or xmlns:p attribute becomes a namespace
    /// declaration instead of an attribute. With attribute events on, the pair goes to
    /// OnAttributeChanged. Otherwise the name is split into prefix and local name and stored. The
    /// name and pending value are then cleared so the next attribute starts fresh.
    /// </summary>
    private void EndAttribute()
    {
      String prefix;
      int index;
      String uri;
      NamespaceEntry entry;
      int attrIndex;
      AttributeEntry attribute;
      ElementTag tag;
      if ( checkElements && attributeName.StartsWith( "xmlns" ) )
      {
        prefix = "" ;

        index = attributeName.IndexOf( ":" ) ;
        // xmlns alone declares the default namespace with an empty prefix; xmlns:p gives prefix p.
        if ( index > 0 ) { prefix = attributeName.Substring( index + 1 ) ; }

        uri = GetCurrentName() ;
        entry = new NamespaceEntry( uri, prefix ) ;
        if ( collectNamespaces ) { NamespaceDecls.Add( entry ) ; }
        namespaceManager.a( entry ) ;

        // Attributes read earlier in the same tag may use the prefix being declared, so each entry
        // whose a() equals it is passed the URI through O().
        for (attrIndex = 0; attrIndex < Attributes.a(); attrIndex++)
        {
          attribute = (AttributeEntry) Attributes.O( attrIndex );
          if (attribute != null && prefix.Equals( attribute.a() ))
          {
            attribute.O( uri );
          }
        }
        OnNamespaceDeclaration( prefix, uri ) ;
      }
      else if ( attributeEvents ) { this.OnAttributeChanged( attributeName, GetPendingValue() ) ; }
      else
      {
        // With the ignore flag off, an unknown prefix throws 203 in CreateAttributeTag; the catch
        // still stores the attribute, using a tag built from the full name alone.
        try { tag = CreateAttributeTag( attributeName ) ; }
        catch ( DirectoryException ) { tag = new ElementTag( attributeName ) ; }
        AddAttribute( tag.eyq, tag.U, tag.i, GetPendingValue() );
      }
      attributeName = "";
      tokenStart = position;
      hasPendingValue = false;
    }

    /// <summary>
    /// An empty element gets both events back to back. EndElement uses elementName because there is
    /// no end-tag token.
    /// </summary>
    private void EmptyElement()
    {
      this.StartElement( true ) ;
      EndElement( true ) ;
    }

    /// <summary>
    /// Entering a SCRIPT element, in any letter case, sets inScript, which makes later start tags
    /// read as text until the matching end tag. With checking on, the tag comes from
    /// ResolveElementTag, which resolves the prefix against the declarations read so far, this
    /// tag's own included. Otherwise expandEntities decides whether the prefix is kept: p:a gives
    /// the local name a only when it is false.
    /// </summary>
    private void StartElement( Boolean isEmpty )
    {
      ElementTag tag;
      if ( elementName.Length == 6 && ByteUtils.EqualsIgnoreCase( "SCRIPT", elementName ) ) { inScript = true; }
      if ( buildDom || checkElements )
      {
        if ( checkElements ) { tag = ResolveElementTag( elementName, true ) ; }
        else { tag = new ElementTag( expandEntities ? elementName : StripPrefix( elementName ) ) ; }

        // The event is raised before the node is created, so during OnStartElement CurrentNode is
        // still the enclosing element.
        OnStartElement( tag.U, tag.eyq, elementName, isEmpty ) ;

        if ( buildDom )
        {
          // The node gets this tag's Attributes and NamespaceDecls lists, which is why
          // STATE_CONTENT starts a new Attributes list at each '<'. elementStart and position
          // bracket the tag's markup.
          CurrentNode = new XmlNode( CurrentNode, tag, Attributes, NamespaceDecls, elementStart, position );
          if ( CurrentNode.h() == null ) { RootNode = CurrentNode; }
          else { CurrentNode.h().K( CurrentNode ); }

          // A cached path that found nothing is dropped, because this new element may now match
          // it.
          if ( lastResolvedNode == null && lastResolvedPath != null && lastResolvedPath.Length > 0 ) { lastResolvedPath = ""; }
        }
      }
      else { OnStartElement( "", expandEntities ? elementName : StripPrefix( elementName ), elementName, isEmpty ); }
      // Marks the tag's markup as consumed; CompactBuffer may discard text up to rawStart.
      rawStart = rawEnd;
    }

    /// <summary>
    /// Text pending before the end tag is reported first, untrimmed, and still added to the closing
    /// node. For &lt;a/&gt; the name is elementName; otherwise it is the token after "&lt;/".
    /// </summary>
    private void EndElement( Boolean isEmpty )
    {
      this.FlushText( 0 );
      String name ;
      name = isEmpty ? elementName : nameTable.K( TextBuffer, tokenStart, tokenEnd ) ;

      ElementTag tag;
      Boolean allWhitespace;
      int index;
      String content;
      XmlNode parent;
      List<NamespaceEntry> removed;
      NamespaceEntry entry;
      if ( inScript && ByteUtils.EqualsIgnoreCase( name, "SCRIPT" ) ) { inScript = false; }
      if (buildDom || checkElements)
      {
        if (checkElements) { tag = ResolveElementTag( name, false ); }
        else { tag = new ElementTag( expandEntities ? name : StripPrefix( name ) ); }
        if ( buildDom && CurrentNode != null )
        {
          // eyl ends just past the closing tag, and eyn marks the '<' of the end tag, which is the
          // end of the range GetNodeContent reads from eym. For an empty element eyn equals eym,
          // giving an empty range.
          CurrentNode.eyl = position;
          if ( isEmpty ) { CurrentNode.eyn = CurrentNode.eym; }
          else { CurrentNode.eyn = this.elementStart ; }
          // Runs only with PreserveWhitespace and an empty na(). Content made wholly of whitespace
          // is passed to Z(); a single other character anywhere in the range leaves it alone.
          if ( preserveWhitespace && CurrentNode.na().Length == 0 )
          {
            if ( CurrentNode.eyn > CurrentNode.eym )
            {
              allWhitespace = true;
              for ( index = CurrentNode.eym; index < CurrentNode.eyn; index++ ) {
                if ( (charFlags[(Int32) ( TextBuffer[index] ) ] & FLAG_WHITESPACE) == 0 ) {
                  allWhitespace = false;
                }
              }
              content = GetTextRange( CurrentNode.eym, CurrentNode.eyn );
              if ( allWhitespace ) { CurrentNode.Z( content ); }
            }
          }
        }
        // The parent is read before the callback. When there is none, the root stays current after
        // its end tag, so VerifyEndState still finds a current node after a complete document.
        parent = CurrentNode == null ? null : CurrentNode.h() ;
        OnEndElement( tag.U, tag.eyq, name, isEmpty ) ;
        if ( buildDom && parent != null ) { CurrentNode = parent ; }

        if ( checkElements )
        {
          // The end-tag name must equal the recorded open name; a mismatch such as <a></b> throws
          // 201.
          if ( OpenElements.V() || !name.Equals( OpenElements.Y() ) ) {
            throw new DirectoryException( 201, "Unbalanced element tag: " + name );
          }
          OpenElements.c( OpenElements.a() - 1 );
          removed = namespaceManager.r() ;
          if ( removed != null )
          {
            entry = null;
            for ( index = 0; index < removed.Count; index++ )
            {
              entry = removed[index];
              //CallBack to interface, announcing that a namespace was removed.
              OnEndNamespace( entry.O() );
            }
          }
          namespaceManager.b() ;
        }
      }
      else { OnEndElement( "", expandEntities ? name : StripPrefix( name ), name, isEmpty ); }
      tokenStart = position ;
      rawStart = rawEnd;
    }

    /// <summary>
    /// The body passed on runs from after "&lt;!--" to the first '-' of the closing "--", so
    /// &lt;!-- hi --&gt; gives " hi ".
    /// </summary>
    private void EndComment()
    {
      this.FlushText( 0 );
      OnComment( GetCurrentName() ) ;
      rawStart = rawEnd;
    }

    /// <summary>
    /// The text runs from after '?' to before "?&gt;", for example xml version='1.0'
    /// encoding='utf-8'. Pairs after the first space are taken with attributePattern, and an
    /// encoding pair, matched in any case, sets declaredEncoding. The pairs sit in Attributes only
    /// while OnXmlDeclaration runs, unless attribute events are on. &lt;?&gt; gives an empty text,
    /// because tokenEnd falls before tokenStart.
    /// </summary>
    private void EndProcessingInstruction()
    {
      this.FlushText( 0 );

      String text ;
      if ( tokenStart < tokenEnd )
      {
        text = GetSubstring(tokenStart, tokenEnd);
      }
      else {
        text = "";
      }
      int index;
      index = text.IndexOf( " " ) ;
      if ( index > -1 )
      {
        String rest;
        PatternMatch match;
        rest = text.Substring( index + 1 ) ;
        match = attributePattern.q( rest ) ;
        if ( match.r() )
        {
          do
          {
            String name ;
            String value ;
            name = match.G( 1 ) ;
            value = match.G( 3 ) ;
            if ( ByteUtils.EqualsIgnoreCase( name, "encoding" ) ) { declaredEncoding = value ; }
            if ( attributeEvents ) { OnAttributeChanged( name, value ) ; }
            else { Attributes.Add( new AttributeEntry( name, "", "", value ) ) ; }
          }
          while ( match.s() ) ;
        }
      }
      OnXmlDeclaration( text ) ;
      if ( !attributeEvents ) { Attributes.Clear(); }
      rawStart = rawEnd;
      tokenStart = position;
    }

    /// <summary>
    /// Reports everything between "&lt;!" and the closing '&gt;' through OnDeclaration, which calls
    /// the target's OnProcessingInstruction; &lt;!DOCTYPE html&gt; gives DOCTYPE html.
    /// </summary>
    private void EndDeclaration()
    {
      this.FlushText( 0 );

      OnDeclaration( GetCurrentName() ) ;
      rawStart = rawEnd;
    }

    /// <summary>
    /// The section name is reported trimmed, but the EVDEFEN test uses it untrimmed, so only an
    /// exact name adds the text to the current node. For &lt;![EVDEFEN[a]b]]&gt; the name is
    /// EVDEFEN and the text is a]b. Pending text then restarts at position.
    /// </summary>
    private void EndCharData()
    {
      String name = GetCurrentName();
      String text = "";
      if (this.textEnd > textStart) {
        text = GetPendingText();
      }
      OnTextNode( name.Trim(), text );
      if (buildDom && name.Equals("EVDEFEN") && CurrentNode != null) { CurrentNode.eyk += text; }
      rawStart = rawEnd ;
      textStart = position;
      tokenStart = position ;
    }

    /// <summary>
    /// Start tags push a freshly resolved tag. An end tag matching the top tag's J reuses and pops
    /// it, so the namespace resolved at the start is reported again. A mismatched name is resolved
    /// anew and the stack is left as it was. An end tag with nothing on the stack throws 201 here.
    /// </summary>
    private ElementTag ResolveElementTag( String name, Boolean isStart )
    {
      ElementTag tag = null;
      ElementTag result;
      if ( isStart )
      {
        tag = CreateElementTag( name );
        elementStack.Push( tag ) ;
      }
      else
      {
        try { tag = elementStack.Peek(); }
        catch ( Exception ) { throw new DirectoryException( 201, "Unbalanced element tag: " + name ) ; }
        if ( tag.J.Equals( name ) ) { elementStack.Pop(); }
        else
        {
          tag = CreateElementTag( name );
        }
      }
      result = tag;
      return (result);
    }

    /// <summary>
    /// Splits at the first ':' when it is not the first character; p:a:b gives prefix p and local
    /// name a:b, while :a keeps the whole name with an empty prefix.
    /// </summary>
    private ElementTag CreateElementTag( String qualifiedName )
    {
      String inText = qualifiedName;
      int index = inText.IndexOf(':');
      String localName, prefix, namespaceUri;
      ElementTag tag;
      if (index > 0)
      {
        localName = inText.Substring( index + 1 );
        prefix = inText.Substring( 0, index );
      }
      else
      {
        localName = inText;
        prefix = "";
      }
      namespaceUri = this.GetElementNamespace( prefix ) ;
      tag = new ElementTag( prefix, localName, namespaceUri, qualifiedName ) ;
      return (tag);
    }

    /// <summary>
    /// The empty prefix is looked up too. Unknown prefixes throw 202 unless the element ignore flag
    /// is on; in that case the error goes to the target and the namespace is empty.
    /// </summary>
    private String GetElementNamespace( String prefix )
    {
      NamespaceEntry entry = namespaceManager.Y( prefix );
      String result;
      if ( entry == null )
      {
        String message = "Unknown element prefix (can't find namespace)." ;
        if ( !GetIgnoreBadElementPrefixes() ) { throw new DirectoryException( 202, message ) ; }

        ReportError( 202, message );
        result = "";
      }
      else { result = entry.O(); }
      return (result);
    }

    /// <summary>
    /// Unlike elements, an empty prefix is never looked up, so unprefixed attributes get an empty
    /// namespace.
    /// </summary>
    private String GetAttributeNamespace( String prefix )
    {
      NamespaceEntry entry;
      String message, result;

      if ( prefix == null || prefix.Length == 0 ) { result = "" ; }
      else
      {
        entry = namespaceManager.Y( prefix ) ;
        if ( entry == null )
        {
          message = "Unknown attribute prefix (can't find namespace)." ;
          if ( !GetIgnoreBadAttributePrefixes() ) { throw new DirectoryException( 203, message ) ; }

          ReportError( 203, message );
          result = ( "" ) ;
        }
        else { result = entry.O(); }
      }
      return (result);
    }

    private String StripPrefix( String name )
    {
      Int32 index = name.IndexOf(':');
      String result;

      if (index > 0) { result = name.Substring( index + 1 ); }
      else { result = name; }
      return ( result );
    }

    /// <summary>
    /// Drops consumed text from the front of TextBuffer and shifts every offset down by the same
    /// amount, clamping offsets that fell in the removed part to 0. In content with pending text
    /// that began before rawStart, only the text before textStart is removed, so the pending text
    /// survives. Example: rawStart 10, textStart 12 and position 25 become 0, 2 and 15, and
    /// discardedLength grows by 10.
    /// </summary>
    private void CompactBuffer()
    {
      Int32 count;

      if ( state == STATE_CONTENT && textStart < rawStart )
      {
        TextBuffer.Remove( 0, textStart ) ;
        rawStart = textStart ;
        discardedLength += textStart ;
      }
      else if ( rawStart > 0 )
      {
        count = rawStart < TextBuffer.Length ? rawStart : TextBuffer.Length;
        TextBuffer.Remove( 0, count );
        discardedLength += count ;
      }

      if (rawStart > 0) {
        tokenStart = tokenStart < rawStart ? 0 : tokenStart - rawStart;
        tokenEnd = tokenEnd < rawStart ? 0 : tokenEnd - rawStart;
        textStart = textStart < rawStart ? 0 : textStart - rawStart;
        this.textEnd = this.textEnd < rawStart ? 0 : this.textEnd - rawStart;
        rawEnd = rawEnd < rawStart ? 0 : rawEnd - rawStart;
        position = position < rawStart ? 0 : position - rawStart;
        elementStart = elementStart < rawStart ? 0 : elementStart - rawStart;
        entityStart = entityStart < rawStart ? 0 : entityStart - rawStart;
        entityEnd = entityEnd < rawStart ? 0 : entityEnd - rawStart;
        rawStart = 0;
      }
    }

    /// <summary>
    /// Splits at the first ':' as CreateElementTag does, then resolves the prefix, so an unknown
    /// prefix either throws 203 or, with the ignore flag, reports the error and leaves the
    /// namespace empty.
    /// </summary>
    private ElementTag CreateAttributeTag( String qualifiedName )
    {
      String localName = qualifiedName;
      String namespaceUri = "";
      String prefix = "";

      ElementTag result;

      int index = qualifiedName.IndexOf(':');
      if ( index > 0 )
      {
        prefix = qualifiedName.Substring( 0, index );
        if ( prefix.Equals( "xml" ) ) { namespaceUri = "http://www.w3.org/XML/1998/namespace" ; }

        localName = qualifiedName.Substring( index + 1 );
      }

      namespaceUri = this.GetAttributeNamespace( prefix );

      result = new ElementTag( prefix, localName, namespaceUri, qualifiedName );
      return ( result );
    }

    /// <summary>
    /// end is an absolute index into TextBuffer. Parse stops exactly there with its state saved, so
    /// the pending-exception check runs after every append, even one that ends in the middle of a
    /// token.
    /// </summary>
    private void Advance( Int32 end )
    {
      this.Parse( end ) ;
      if ( checkPendingException ) { base.qq(); } // Check pending exception.
    }

    /// <summary>
    /// Reads one character per outer pass and dispatches on state; most states loop over further
    /// characters themselves. Whenever position reaches end, the method returns with state and
    /// offsets kept, and the next call resumes in the same state with the next character.
    /// Decrementing position re-dispatches the current character under a newly chosen state.
    /// position - 1 is the character just read and position - 2 the one before it.
    /// </summary>
    private void Parse( Int32 end )
    {
      Char ch ;
      String text ;
      Boolean isWhite, isGt, isEquals, isSlash, selfClosing ;

      while ( true )
      {
        if ( position == end ) { return ; }
        ch = TextBuffer[position] ;
        position++ ;
        switch ( state )
        {
          // Whitespace after a tag is skipped. If a '<' follows, or whitespace is not preserved,
          // that run is reported as ignorable whitespace. With PreserveWhitespace and text
          // following, the run stays pending and is reported together with the text.
          case STATE_START:
            while ( ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) != 0 )
            {
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            if ( ch == '<' || !preserveWhitespace )
            {
              rawEnd = position - 1 ;
              this.textEnd = position - 1 ;
              tokenStart = position - 1 ;
              this.FlushText( 1 ) ;
            }
            state = STATE_CONTENT ;
            // Process the current character again as content.
            position-- ;
            break;
          case STATE_CONTENT:
            // Scans text until '&' or '<'. At '<' the pending text is flushed in mode 2, so
            // trailing whitespace before a tag is split off, and a new Attributes list is started
            // for the coming tag.
            while ( true )
            {
              if ( ch == '&' && !literalEntities )
              {
                this.textEnd = position - 1 ;
                entityStart = position ;
                state = STATE_CONTENT_ENTITY ;
                break ;
              }
              if ( ch == '<' )
              {
                rawEnd = position - 1 ;
                this.textEnd = position - 1 ;
                tokenStart = position ;
                this.FlushText( 2 ) ;
                state = STATE_TAG_OPEN ;
                if ( !attributeEvents ) { Attributes = new ObjectList2() ; }
                break ;
              }
              // rawEnd and textEnd include the newline, so FlushText(3) treats it as trailing
              // whitespace and keeps it pending.
              if ( ch == '\n' && normalizeNewlines )
              {
                rawEnd = position ;
                this.textEnd = position ;
                this.FlushText( 3 ) ;
              }
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            break;
          case STATE_CONTENT_ENTITY:
            // Consumes name characters and '#'; the first other character ends the entity. Text
            // before the '&' is flushed first, so entity text reaches the target in document
            // order.
            while ( state == STATE_CONTENT_ENTITY )
            {
              if ( ( charFlags[(Int32) ch] & FLAG_NAME_CHAR ) != 0 || ch == '#' )
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
              else
              {
                rawEnd = position ;
                entityEnd = position - 1 ;
                this.FlushText( 0 ) ;
                text = this.ResolveEntity( ch ) ;
                this.textEnd = position ;
                this.EmitText( text ) ;
                state = STATE_CONTENT ;
                // If the entity ended on something other than ';' (for example "&amp " or "&lt<"),
                // that character is not part of the entity. It is pushed back so STATE_CONTENT
                // handles it, and textStart is moved back to cover it as text.
                if ( ch != ';' ) { textStart-- ; position-- ; }
              }
            }
            break;
          // Handles an entity in an unquoted value. The raw part before the '&' and the decoded
          // text go to pendingValue. After ';' the value resumes just past it; any other
          // terminator is read again under STATE_ATTR_VALUE.
          case STATE_ATTR_VALUE_ENTITY:
            while ( state == STATE_ATTR_VALUE_ENTITY )
            {
              if ( ( charFlags[(Int32) ch] & FLAG_NAME_CHAR ) != 0 || ch == '#' )
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
              else
              {
                rawEnd = position ;
                entityEnd = position - 1 ;
                text = this.ResolveEntity( ch ) ;
                if ( tokenStart < tokenEnd ) { pendingValue.Append( GetSubstring( tokenStart, tokenEnd ) ) ; }
                pendingValue.Append( text ) ;
                state = STATE_ATTR_VALUE ;
                if ( ch != ';' ) { position-- ; }
                else { tokenStart = position ; }
              }
            }
            break;
          case STATE_ATTR_SQUOTE_ENTITY:
            while ( state == STATE_ATTR_SQUOTE_ENTITY )
            {
              if ( ( charFlags[(Int32) ch] & FLAG_NAME_CHAR ) != 0 || ch == '#' )
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
              else
              {
                rawEnd = position ;
                entityEnd = position - 1 ;
                text = this.ResolveEntity( ch ) ;
                // Quoted values always reach this state with hasPendingValue already set, so
                // appending here accumulates pieces. For example, a value of a&lt;b gives "a",
                // then "<", then "b" when the value closes.
                pendingValue.Append( GetSubstring( tokenStart, tokenEnd ) ) ;
                pendingValue.Append( text ) ;
                // tokenStart moves past the entity: just past ';', or otherwise onto the
                // terminator itself, so in a&lt b the space stays part of the value and the result
                // is "a< b".
                tokenStart = tokenEnd = entityEnd ;
                state = STATE_ATTR_SQUOTE ;
                if ( ch != ';' ) { position-- ; }
                else { tokenStart = position ; }
              }
            }
            break;
          case STATE_ATTR_DQUOTE_ENTITY:
            while ( state == STATE_ATTR_DQUOTE_ENTITY )
            {
              if ( ( charFlags[(Int32) ch] & FLAG_NAME_CHAR ) != 0 || ch == '#' )
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
              else
              {
                rawEnd = position ;
                entityEnd = position - 1 ;
                text = this.ResolveEntity( ch ) ;
                pendingValue.Append( GetSubstring( tokenStart, tokenEnd ) ) ;
                pendingValue.Append( text ) ;
                tokenStart = tokenEnd = entityEnd ;
                state = STATE_ATTR_DQUOTE ;
                if ( ch != ';' ) { position-- ; }
                else { tokenStart = position ; }
              }
            }
            break;
          case STATE_PI:
            // Ends only at a '>' directly after '?', so a '>' elsewhere in the instruction is
            // kept.
            while ( state == STATE_PI )
            {
              if ( ch == '>' && TextBuffer[position - 2] == '?' )
              {
                rawEnd = position ;
                tokenEnd = position - 2 ;
                this.EndProcessingInstruction() ;
                state = STATE_START ;
              }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          // Reached after "<!-"; anything other than a second '-' turns the markup into a
          // declaration.
          case STATE_COMMENT_OPEN:
            if ( ch == '-' )
            {
              tokenStart = position ;
              state = STATE_COMMENT ;
            }
            else { state = STATE_DECL ; }
            break;
          case STATE_COMMENT:
            while ( state == STATE_COMMENT )
            {
              if ( ch == '-' ) { state = STATE_COMMENT_DASH ; }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          case STATE_COMMENT_DASH:
            // A second '-' ends the body. tokenEnd is the first '-' of the pair, and rawEnd is one
            // past the '>' expected next.
            if ( ch == '-' )
            {
              rawEnd = position + 1 ;
              tokenEnd = position - 2 ;
              EndComment() ;
              state = STATE_COMMENT_END ;
            }
            else { state = STATE_COMMENT ; }
            break;
          case STATE_COMMENT_END:
            // Strict comments must close with '>' right after "--", so <!-- a -- b --> throws 204.
            // With HTMLComments, whitespace is skipped and a further '-' goes back to the
            // comment-opening check.
            if ( htmlComments )
            {
              if ( ch == '-' ) { state = STATE_COMMENT_OPEN ; break ; }
              if ( Char.IsWhiteSpace( ch ) ) { break ; }
            }
            if ( ch != '>' ) { throw new DirectoryException( 204, "Invalid XML: extra characters in comment declaration." ) ; }
            textStart = position ;
            state = STATE_START ;
            break;
          case STATE_CHARDATA_OPEN:
            // After "<![" the name runs to the next '['. A ']>' before any '[' closes the section
            // at once, with the name running up to that ']'.
            while ( state == STATE_CHARDATA_OPEN )
            {
              if ( ch == '[' )
              {
                state = STATE_CHARDATA ;
                textStart = position ;
                // Between "<![" and the second '[' lies the section keyword, for example EVDEFEN.
                // It is reported as the name to OnTextNode.
                tokenEnd = position - 1 ;
              }
              else if ( ch == '>' && TextBuffer[position - 2] == ']' )
              {
                rawEnd = position ;
                tokenEnd = position - 2 ;
                EndCharData() ;
                state = STATE_CONTENT ;
              }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          case STATE_CHARDATA:
            while ( state == STATE_CHARDATA )
            {
              // EVDEFEN ends only at "]]>". Any text before it, including single ']' characters,
              // stays part of the data.
              if ( ch == '>' && TextBuffer[position - 2] == ']' && TextBuffer[position - 3] == ']' )
              {
                rawEnd = position ;
                this.textEnd = position - 3 ;
                EndCharData() ;
                state = STATE_CONTENT ;
              }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          case STATE_MARKUP_DECL:
            // Decides what follows "<!": '[' starts a section, '-' a comment, and '>' ends an
            // empty "<!>" with no event. Anything else starts a declaration such as DOCTYPE.
            if ( ch == '[' )
            {
              tokenStart = position ;
              state = STATE_CHARDATA_OPEN ;
            }
            else if ( ch == '-' ) { state = STATE_COMMENT_OPEN ; }
            else if ( ch == '>' )
            {
              textStart = position ;
              state = STATE_START ;
            }
            else { state = STATE_DECL ; }
            break;
          case STATE_DECL:
            // A '>' inside quotes or inside a bracketed subset does not end the declaration, so
            // <!DOCTYPE d [<!ENTITY e 'x>'>]> is reported whole.
            while ( state == STATE_DECL )
            {
              switch ( ch )
              {
                case '>':
                  rawEnd = position ;
                  tokenEnd = position - 1 ;
                  EndDeclaration() ;
                  state = STATE_START ;
                  break;
                case '[':
                  state = STATE_DECL_SUBSET ;
                  break;
                case '"':
                  state = STATE_DECL_DQUOTE ;
                  break;
                case '\'':
                  state = STATE_DECL_SQUOTE ;
                  break;
                default:
                  if ( position == end ) { return ; }
                  ch = TextBuffer[position++] ;
                  break;
              }
            }
            break;
          case STATE_DECL_SUBSET:
            while ( state == STATE_DECL_SUBSET )
            {
              if ( ch == ']' ) { state = STATE_DECL ; }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          case STATE_DECL_SQUOTE:
            while ( state == STATE_DECL_SQUOTE )
            {
              if ( ch == '\'' ) { state = STATE_DECL ; }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          case STATE_DECL_DQUOTE:
            while ( state == STATE_DECL_DQUOTE )
            {
              if ( ch == '"' ) { state = STATE_DECL ; }
              else
              {
                if ( position == end ) { return ; }
                ch = TextBuffer[position++] ;
              }
            }
            break;
          case STATE_TAG_OPEN:
            // elementStart is the '<', two characters back. A '<' not followed by a name start,
            // '/', '?' or '!' is plain text: textStart moves back onto it and the character is
            // read again as content. So a < b reports "a" and then the text "< b".
            elementStart = position - 2 ;
            if ( ( charFlags[(Int32) ch] & FLAG_NAME_START ) == 0 && ch != '/' && ch != '?' && ch != '!' )
            {
              textStart = position - 2 ;
              state = STATE_CONTENT ;
              position-- ;
              break ;
            }
            state = STATE_TAG_NAME ;
            // Process the current character again as part of the tag name.
            position-- ;
            break;
          case STATE_TAG_NAME:
            // Scans the name, then looks at the character that stopped it. '!' and '?' flush
            // pending text and switch state, and a '/' right after '<' starts an end tag. Inside
            // SCRIPT any other tag is not parsed and goes back to content; end tags are still
            // recognised, so </script> ends the script.
            while ( ( charFlags[(Int32) ch] & FLAG_NAME_CHAR ) != 0 )
            {
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            rawEnd = position ;
            if ( ch == '!' )
            {
              tokenStart = position ;
              this.FlushText( 0 ) ;
              state = STATE_MARKUP_DECL ;
              break ;
            }
            if ( ch == '?' )
            {
              tokenStart = position ;
              this.FlushText( 0 ) ;
              state = STATE_PI ;
              break ;
            }
            if ( ch == '/' && TextBuffer[position - 2] == '<' )
            {
              state = STATE_END_TAG ;
              tokenStart = position ;
              break ;
            }
            if ( inScript )
            {
              textStart-- ;
              state = STATE_CONTENT ;
              position-- ;
              break ;
            }
            tokenEnd = position - 1 ;
            this.EndElementName() ;
            // A '>' directly after the name opens an element with no attributes; whitespace or '/'
            // leads to STATE_IN_TAG.
            if ( ch == '>' )
            {
              textStart = position ;
              if ( TextBuffer[position - 2] == '/' ) { this.EmptyElement() ; }
              else { this.StartElement( false ) ; }
              state = STATE_START ;
            }
            else { state = STATE_IN_TAG ; }
            break;
          case STATE_IN_TAG:
            // Whitespace and '/' between attributes are skipped; only a '/' immediately before '>'
            // makes the element empty.
            while ( ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) != 0 || ch == '/' )
            {
              textStart = position ;
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            if ( ch == '>' )
            {
              rawEnd = position ;
              textStart = position ;
              if ( TextBuffer[position - 2] == '/' ) { this.EmptyElement() ; }
              else { this.StartElement( false ) ; }
              state = STATE_START ;
            }
            else
            {
              tokenStart = position - 1 ;
              state = STATE_ATTR_NAME ;
            }
            break;
          case STATE_ATTR_NAME:
            // A name ends at whitespace, '>', '=' or '/'. At '>' or '/' the attribute has no value
            // and its value range is empty, so <input disabled> stores disabled with an empty
            // string.
            while ( true )
            {
              isWhite = ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) != 0 ;
              isGt = ch == '>' ;
              isEquals = ch == '=' ;
              isSlash = ch == '/' ;
              if ( isWhite || isGt || isEquals || isSlash )
              {
                tokenEnd = position - 1 ;
                this.EndAttributeName() ;
                if ( isWhite )
                {
                  state = STATE_AFTER_ATTR_NAME ;
                  tokenStart = position ;
                }
                else if ( isEquals ) { state = STATE_ATTR_EQUALS ; }
                else
                {
                  tokenEnd = position - 1 ;
                  EndAttribute() ;
                  if ( isGt )
                  {
                    textStart = position ;
                    if ( TextBuffer[position - 2] == '/' ) { this.EmptyElement() ; }
                    else { this.StartElement( false ) ; }
                    state = STATE_START ;
                  }
                  else { state = STATE_AFTER_ATTR_NAME ; }
                }
                break ;
              }
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            break;
          case STATE_AFTER_ATTR_NAME:
            // After a name and whitespace, '=' means a value follows. Any other character closes
            // the previous attribute with an empty value and starts a new name at that character.
            while ( ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) != 0 )
            {
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            tokenStart = position - 1 ;
            if ( ch == '>' )
            {
              rawEnd = position ;
              tokenEnd = position - 1 ;
              EndAttribute() ;
              if ( TextBuffer[position - 2] == '/' ) { this.EmptyElement() ; }
              else { this.StartElement( false ) ; }
              state = STATE_START ;
            }
            else if ( ch == '=' ) { state = STATE_ATTR_EQUALS ; }
            else
            {
              tokenEnd = position - 1 ;
              EndAttribute() ;
              tokenStart = position - 1 ;
              state = STATE_ATTR_NAME ;
            }
            break;
          case STATE_ATTR_EQUALS:
            // The first character of the value picks its form: a quote starts a quoted value just
            // after the quote, '&' starts an unquoted value with an entity, and anything else
            // starts an unquoted value. A '>' right after '=' throws 204 under element checking;
            // otherwise it gives an empty value.
            while ( ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) != 0 )
            {
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            if ( ch == '>' )
            {
              if ( checkElements ) { throw new DirectoryException( 204, "Invalid XML markup." ) ; }
              rawEnd = position ;
              tokenEnd = position - 1 ;
              EndAttribute() ;
              if ( TextBuffer[position - 2] == '/' ) { this.EmptyElement() ; }
              else { this.StartElement( false ) ; }
              state = STATE_START ;
            }
            else if ( ch == '\'' )
            {
              state = STATE_ATTR_SQUOTE ;
              tokenStart = position ;
            }
            else if ( ch == '"' )
            {
              state = STATE_ATTR_DQUOTE ;
              tokenStart = position ;
            }
            else if ( ch == '&' )
            {
              state = STATE_ATTR_VALUE_ENTITY ;
              entityStart = position ;
              hasPendingValue = true ;
              // pendingValue may still hold the previous attribute's text, so it is cleared when a
              // value begins with an entity.
              pendingValue.Truncate( 0 ) ;
            }
            else
            {
              tokenStart = position - 1 ;
              state = STATE_ATTR_VALUE ;
            }
            break;
          case STATE_ATTR_VALUE:
            // An unquoted value ends at whitespace or '>'. A '/' just before '>' is left out of
            // the value and makes the element empty, so <a b=c/> gives b the value c.
            while ( true )
            {
              isGt = ch == '>' ;
              if ( ch == '&' )
              {
                if ( !hasPendingValue )
                {
                  hasPendingValue = true ;
                  pendingValue.Truncate( 0 ) ;
                }
                tokenEnd = position - 1 ;
                state = STATE_ATTR_VALUE_ENTITY ;
                entityStart = position ;
                break ;
              }
              if ( ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) != 0 || isGt )
              {
                tokenEnd = position - 1 ;
                selfClosing = TextBuffer[position - 2] == '/' ;
                if ( isGt && selfClosing ) { tokenEnd = position - 2 ; }
                rawEnd = position ;
                EndAttribute() ;
                if ( isGt )
                {
                  textStart = position ;
                  if ( selfClosing ) { this.EmptyElement() ; }
                  else { this.StartElement( false ) ; }
                  state = STATE_START ;
                }
                else { state = STATE_IN_TAG ; }
                break ;
              }
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            break;
          case STATE_ATTR_SQUOTE:
            // A single-quoted value runs to the next single quote, so double quotes and '>' inside
            // it are value text. The first '&' switches to collecting the value in pendingValue.
            while ( true )
            {
              if ( ch == '&' && !literalEntities )
              {
                if ( !hasPendingValue )
                {
                  hasPendingValue = true ;
                  pendingValue.Truncate( 0 ) ;
                }
                tokenEnd = position - 1 ;
                entityStart = position ;
                state = STATE_ATTR_SQUOTE_ENTITY ;
                break ;
              }
              if ( ch == '\'' )
              {
                tokenEnd = position - 1 ;
                EndAttribute() ;
                state = STATE_IN_TAG ;
                break ;
              }
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            break;
          case STATE_ATTR_DQUOTE:
            // Mirror of STATE_ATTR_SQUOTE for double quotes.
            while ( true )
            {
              if ( ch == '&' && !literalEntities )
              {
                if ( !hasPendingValue )
                {
                  hasPendingValue = true ;
                  pendingValue.Truncate( 0 ) ;
                }
                tokenEnd = position - 1 ;
                entityStart = position ;
                state = STATE_ATTR_DQUOTE_ENTITY ;
                break ;
              }
              if ( ch == '"' )
              {
                tokenEnd = position - 1 ;
                EndAttribute() ;
                state = STATE_IN_TAG ;
                break ;
              }
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            break;
          case STATE_END_TAG:
            // Reached after "</". If no name start follows, the markup is treated as text and the
            // character is read again as content. Otherwise the name is scanned and tokenEnd marks
            // its end.
            if ( TextBuffer[position - 2] == '/' && ( charFlags[(Int32) ch] & FLAG_NAME_START ) == 0 )
            {
              textStart-- ;
              state = STATE_CONTENT ;
              position-- ;
              break ;
            }
            while ( ( charFlags[(Int32) ch] & FLAG_NAME_CHAR ) != 0 )
            {
              if ( position == end ) { return ; }
              ch = TextBuffer[position++] ;
            }
            state = STATE_END_TAG_NAME ;
            tokenEnd = position - 1 ;
            // Process the current character again after the tag name.
            position-- ;
            break;
          case STATE_END_TAG_NAME:
            // Whitespace after the end-tag name is skipped, and the first other character closes
            // the element. Anything but '>' there, as in </a x>, moves to STATE_END_TAG_CLOSE.
            if ( ( charFlags[(Int32) ch] & FLAG_WHITESPACE ) == 0 )
            {
              rawEnd = position ;
              EndElement( false ) ;
              state = ch != '>' ? STATE_END_TAG_CLOSE : STATE_START ;
            }
            break;
          case STATE_END_TAG_CLOSE:
            // Under element checking, extra characters in an end tag throw 204. Otherwise they are
            // skipped up to '>', and parsing resumes in STATE_CONTENT rather than STATE_START.
            if ( checkElements ) { throw new DirectoryException( 204, "Invalid XML markup." ) ; }
            if ( ch == '>' ) { state = STATE_CONTENT ; }
            break;
          default:
            break;
        }
      }
    }
    #endregion Parser FSM code.

    #region XMLDataDocument Utility methods.

    /// <summary>
    /// Copy on first write: an instance still sharing CharTable gets its own copy, so its setters
    /// never change other parsers, and later calls find the copy and do nothing.
    /// </summary>
    private void CopyCharTable()
    {
      if ( charFlags == CharTable ) { charFlags = new byte[CharTable.Length]; ArrayCopy.e( CharTable, 0, charFlags, 0, CharTable.Length ); }
    }

    public void OnText( String inText )
    {
      if ( target != null ) { target.OnCharacters( inText ); }
    }

    public void OnNamespaceDeclaration( String prefix, String uri )
    {
      if ( target != null ) { target.OnStartPrefixMapping( prefix, uri ); }
    }

    public void OnEndNamespace( String evt )
    {
      if ( target != null ) { target.OnEndPrefixMapping( evt ); }
    }

    public void OnWhitespace( String inText )
    {
      if ( target != null ) { target.OnIgnorableWhitespace( inText ); }
    }

    /// <summary>
    /// The target receives the text in a one-element array and may replace it; whatever is left in
    /// the array becomes the entity's text. Without a target, sb is left unchanged.
    /// </summary>
    public void OnEntity( String entityName, TextBuffer sb )
    {
      String[] temp;
      if ( target != null )
      {
        temp = new String[] { sb.GetText() };
        target.OnEvalEntity( entityName, temp ) ;
        sb.Truncate( 0 ) ;
        sb.Append(temp[0]);
      }
    }

    public void OnStartElement( String namespaceUri, String localName, String qualifiedName, Boolean isEmpty )
    {
      if ( target != null ) { target.OnStartElement( namespaceUri, localName, qualifiedName, isEmpty ); }
    }

    public void OnEndElement( String namespaceUri, String localName, String qualifiedName, Boolean isEmpty )
    {
      if ( target != null ) { target.OnEndElement( namespaceUri, localName, qualifiedName, isEmpty ); }
    }

    public void OnAttributeChanged( String name, String value ) {
    }

    public void OnXmlDeclaration( String text )
    {
      if ( target != null ) { target.OnMeta( text ) ; }
    }

    public void OnComment( String text )
    {
      if ( target != null ) { target.OnComment( text ) ; }
    }

    public void OnTextNode( String name, String text )
    {
      if ( target != null ) { target.OnSpecialSection( name, text ); }
    }

    public void OnDeclaration( String text )
    {
      if ( target != null ) { target.OnProcessingInstruction( text ) ; }
    }

    #endregion XMLDataDocument Utility methods.
    /// <summary>
    /// Receives prefix errors that the ignore flags turn from exceptions into reports; without a
    /// target they are dropped.
    /// </summary>
    public override void ReportError(int code, String message)
    {
      if (target != null) { target.OnError(code, message); }
    }
    #endregion Private implementation code. (alphabetical)
  }
}
