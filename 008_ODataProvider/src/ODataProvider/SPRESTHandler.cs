/*
 * Parses a response, delivered as a stream of element events, into ParsedEntry objects and hands
 * each finished entry to an IParseListener. Write feeds text to a ContentCursor whose callbacks
 * reach the parser through ParserCallbacks. On each start tag, MapElementState turns the parent's
 * state and the tag name into a new state that is stored on elementStack. On each end tag,
 * HandleValue receives the state read back from elementStack, the tag name and the buffered text.
 * Entries are assembled in currentEntry, nestedEntry and resultEntry, which HandleValue clears
 * after emitting each entry. A response error or the first callback failure is kept for GetError
 * and makes later Write calls throw.
 */
using System;

namespace ODataProvider
{
	class SoapResponseParser
	{
		/// <summary>
		/// Holds the states of the open elements; OnStartElement reads it for the parent state and
		/// EndElement for the state handed to HandleValue.
		/// </summary>
		private ElementStack elementStack;
		private ContentCursor cursor;
		private string currentName;
		private CamlStringBuilder textBuffer;
		private IParseListener listener;
		/// <summary>
		/// Entry for the current array item; metadata closing in state 81 and properties closing in
		/// state 66 are written into it.
		/// </summary>
		private ParsedEntry currentEntry = null;
		/// <summary>
		/// Object value of the property being read, created when a property element has recognized
		/// children and attached to currentEntry when that property closes.
		/// </summary>
		private ParsedEntry nestedEntry = null;
		/// <summary>
		/// One item of a nested results array, attached to nestedEntry under an empty name when the
		/// item closes.
		/// </summary>
		private ParsedEntry resultEntry = null;
		/// <summary>
		/// When true, every child of the root json element other than error starts an entry,
		/// including one named d.
		/// </summary>
		private bool emitTopLevel = false;
		private string errorCode = null;
		private string errorMessage = null;
		public SoapResponseParser(IParseListener parseListener, bool topLevel)
		{
			emitTopLevel = topLevel;
			this.listener = parseListener;
			CreateCursor();
			ResetState();
		}

		/// <summary>
		/// Refuses more input once an error message is recorded, so a failure caught in a callback
		/// surfaces on the next Write. The first Write always proceeds because ResetState sets the
		/// message to an empty string.
		/// </summary>
		public void Write(string data)
		{
			if (!StringHelper.IsNullOrEmpty(errorMessage))
			{
				throw new CompileException("", errorMessage);
			}
			cursor.D(data);
			cursor.k();
		}
		/// <summary>
		/// Returns null when neither a code nor a message has been recorded; otherwise it builds
		/// the error from both, either of which may be empty.
		/// </summary>
		public CompileException GetError()
		{
			CompileException error;
			if (!StringHelper.IsNullOrEmpty(errorCode) || !StringHelper.IsNullOrEmpty(errorMessage))
			{
				error = ErrorMessages.CreateError(errorCode, errorMessage, new object[0]);
			}
			else
			{
				error = null;
			}
			return error;
		}
		/// <summary>
		/// Picks the state of a new element from its parent's state and its name. The fallback 255
		/// has no case, so once an element is unrecognized its whole subtree maps to 255 and is
		/// ignored. Example: json &gt; d &gt; results &gt; item &gt; Title gives 1, 17, 33, 49, 66,
		/// and closing Title stores its text as a property.
		/// </summary>
		protected internal int MapElementState(int state, string name)
		{
			int next = 255;
			switch (state)
			{
				case 0:
					if (StringHelper.EqualsIgnoreCase(name, "json"))
					{
						next = 1;
					}
					break;
				case 1:
					if (StringHelper.EqualsIgnoreCase(name, "error"))
					{
						next = 18;
					}
					else
					{
						if (StringHelper.EqualsIgnoreCase(name, "d"))
						{
							next = 17;
						}
						// Runs after the d check, so in topLevel mode d also becomes 49 and starts
						// an entry.
						if (emitTopLevel)
						{
							next = 49;
							currentEntry = new ParsedEntry();
						}
					}
					break;
				case 17:
					if (StringHelper.EqualsIgnoreCase(name, "results"))
					{
						next = 33;
					}
					break;
				case 18:
					if (StringHelper.EqualsIgnoreCase(name, "message"))
					{
						next = 34;
					}
					else
					{
						if (StringHelper.EqualsIgnoreCase(name, "code"))
						{
							next = 35;
						}
					}
					break;
				// Every child of results starts a new entry, whatever its name.
				case 33:
					currentEntry = new ParsedEntry();
					next = 49;
					break;
				// Any child of message starts a fresh currentEntry and maps to 50; a value element
				// closing in state 50 sets errorMessage.
				case 34:
					currentEntry = new ParsedEntry();
					next = 50;
					break;
				case 49:
					if (StringHelper.EqualsIgnoreCase(name, "__metadata"))
					{
						next = 65;
					}
					else
					{
						next = 66;
					}
					break;
				case 65:
					next = 81;
					break;
				// Each child of a property makes sure nestedEntry exists, so several children of
				// one property collect into the same object.
				case 66:
					if (StringHelper.EqualsIgnoreCase(name, "__metadata"))
					{
						next = 82;
						if (nestedEntry == null)
						{
							nestedEntry = new ParsedEntry();
						}
					}
					else if (StringHelper.EqualsIgnoreCase(name, "__deferred"))
					{
						next = 84;
						if (nestedEntry == null)
						{
							nestedEntry = new ParsedEntry();
						}
					}
					else if (StringHelper.EqualsIgnoreCase(name, "results"))
					{
						if (nestedEntry == null)
						{
							nestedEntry = new ParsedEntry();
						}
						// Marks a property whose value is a results array; each array item maps to
						// 100 and its fields map to 113.
						nestedEntry.isDeferredList = true;
						next = 85;
					}
					else
					{
						if (nestedEntry == null)
						{
							nestedEntry = new ParsedEntry();
						}
						next = 83;
					}
					break;
				case 82:
					next = 97;
					break;
				case 83:
					next = 99;
					break;
				case 84:
					next = 98;
					break;
				case 85:
					next = 100;
					break;
				case 100:
					if (resultEntry == null)
					{
						resultEntry = new ParsedEntry();
					}
					next = 113;
					break;
			}
			return next;
		}
		/// <summary>
		/// Runs as each element closes, with that element's state. The text null, in any letter
		/// case, becomes a null value; all other text is decoded first.
		/// </summary>
		protected internal void HandleValue(int state, string name, string value)
		{
			if (StringHelper.EqualsIgnoreCase("null", value))
			{
				value = null;
			}
			else
			{
				value = StringHelper.DecodeXmlReferences(value, true);
			}
			switch (state)
			{
				case 1:
					break;
				case 35:
					if (StringHelper.EqualsIgnoreCase("code", name))
					{
						errorCode = value;
					}
					break;
				case 50:
					if (StringHelper.EqualsIgnoreCase("value", name))
					{
						errorMessage = value;
					}
					break;
				case 49:
					{
						// An entry is complete when its array item (or, in topLevel mode, the
						// root's child) closes; all partial state is cleared for the next one.
						EmitEntry(currentEntry);
						currentEntry = null;
						nestedEntry = null;
						resultEntry = null;
					}
					break;
				default:
					switch (state)
					{
						case 81:
							if (StringHelper.EqualsIgnoreCase("id", name))
							{
								currentEntry.id = value;
							}
							else if (StringHelper.EqualsIgnoreCase("uri", name))
							{
								currentEntry.uri = value;
							}
							else if (StringHelper.EqualsIgnoreCase("type", name))
							{
								currentEntry.type = value;
							}
							break;
						// Closing a property adds its name together with either the nested object
						// built from its children or its own text, so propertyNames and
						// propertyValues stay aligned index by index.
						case 66:
							if (!name.StartsWith("_metadata"))
							{
								currentEntry.propertyNames.Add(name);
								if (nestedEntry != null)
								{
									currentEntry.propertyValues.Add(nestedEntry);
									nestedEntry = null;
								}
								else
								{
									currentEntry.propertyValues.Add(value);
								}
							}
							break;
						case 83:
							if (!name.StartsWith("_metadata"))
							{
								nestedEntry.propertyNames.Add(name);
								nestedEntry.propertyValues.Add(value);
							}
							break;
						case 97:
							if (StringHelper.EqualsIgnoreCase("id", name))
							{
								nestedEntry.id = value;
							}
							else if (StringHelper.EqualsIgnoreCase("uri", name))
							{
								nestedEntry.editUri = value;
							}
							else if (StringHelper.EqualsIgnoreCase("type", name))
							{
								nestedEntry.type = value;
							}
							break;
						case 98:
							if (StringHelper.EqualsIgnoreCase("uri", name))
							{
								nestedEntry.editUri = value;
							}
							break;
						case 85:
							break;
						// Closing an array item attaches its collected fields to the owning
						// property's nestedEntry under an empty name.
						case 100:
							if (resultEntry != null)
							{
								nestedEntry.propertyNames.Add("");
								nestedEntry.propertyValues.Add(resultEntry);
								resultEntry = null;
							}
							break;
						case 113:
							resultEntry.propertyNames.Add(name);
							resultEntry.propertyValues.Add(value);
							break;
					}
					break;
			}
		}
		protected internal void OnStateChanged(int state, string name)
		{

		}
		/// <summary>
		/// Entries are dropped when no listener was supplied.
		/// </summary>
		protected internal void EmitEntry(ParsedEntry entry)
		{
			if (this.listener != null)
			{
				listener.tH(entry);
			}
		}
		private void CreateCursor()
		{
			cursor = new ContentCursor(new ParserCallbacks(this));
		}

		private sealed class ParserCallbacks : IXmlHandler, IEventHandler
		{
			private SoapResponseParser parser;
			public ParserCallbacks(SoapResponseParser owner)
			{
				parser = owner;
			}
			public void AppendText(string text)
			{
				parser.textBuffer.vQ(text);
			}
			/// <summary>
			/// An exception from HandleValue becomes errorMessage, and only the first such message
			/// is kept. textBuffer.a(0) runs whether or not that step failed.
			/// </summary>
			public void EndElement(string name)
			{
				try
				{
					parser.HandleValue((int)parser.elementStack.V(), name, parser.textBuffer.ToString());
					parser.elementStack.a();
				}
				catch (CompileException ex)
				{
					if (StringHelper.IsNullOrEmpty(parser.errorMessage))
					{
						parser.errorMessage = StringHelper.Format("The XML could not be parsed: {0}", new string[] { StringHelper.GetMessage(ex) });
					}
				}
				parser.textBuffer.a(0);
			}
			public void OnWarning(int state, string name)
			{

			}
			public void OnDoctype(string text)
			{

			}
			public void OnEntity(string text)
			{

			}
			public void OnStartElement(string name)
			{
				try
				{
					parser.currentName = name;
					// When elementStack.Y() returns 0, state 0 is used as the parent, and state 0
					// accepts only json.
					int state = parser.MapElementState(parser.elementStack.Y() == 0 ? 0 : (int)parser.elementStack.V(), parser.currentName);
					parser.OnStateChanged(state, parser.currentName);
					parser.elementStack.l(state);
				}
				catch (CompileException ex)
				{
					if (StringHelper.IsNullOrEmpty(parser.errorMessage))
					{
						parser.errorMessage = StringHelper.Format("The XML could not be parsed: {0}", new string[] { StringHelper.GetMessage(ex) });
					}
				}
			}
		}

		/// <summary>
		/// errorMessage starts out empty rather than null; Write and GetError treat the two alike.
		/// </summary>
		private void ResetState()
		{
			elementStack = new ElementStack();
			textBuffer = new CamlStringBuilder();
			currentName = "";
			errorMessage = "";
		}
	}

	/// <summary>
	/// uri comes from the entry's own metadata, while editUri is filled from nested metadata or
	/// deferred links. propertyNames and propertyValues are parallel, and a value can be a string,
	/// null or another ParsedEntry.
	/// </summary>
	class ParsedEntry
	{
		public string id;
		public string type;
		public string uri;
		public string editUri;
		public bool isDeferredList;
		public EventQueue propertyNames = new EventQueue();
		public EventQueue propertyValues = new EventQueue();
	}

}
