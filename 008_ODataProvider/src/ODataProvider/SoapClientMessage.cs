/*
 * Builds SOAP request envelopes from a method name, a method namespace and a list of parameters,
 * and parses responses back into that same parameter list through an XmlTextParser. Reset,
 * SendMessage and RunStep all go through ExecuteStep, which uses a lock on dxf and the
 * operationState field so that only one step runs at a time. Step 1 builds the envelope, sends it
 * and, when parseResponse is set, calls ReadResponse. ReadResponse either throws on a SOAP Fault
 * or refills parameters from the children of the first Body element. The fault getters and node
 * accessors read from whatever document the parser last loaded, and the event overrides forward to
 * the owner when it implements ISoapEventSink.
 */
using System;

namespace ODataProvider
{
	internal class SoapClientMessage : LogSinkBase
	{
		/// <summary>
		/// The owner becomes the event sink only when it implements ISoapEventSink; otherwise
		/// eventSink stays null and every On* override does nothing beyond its base call.
		/// </summary>
		public SoapClientMessage(object owner, object settings) : base(owner, settings)
		{
			if (owner is ISoapEventSink)
			{
				this.eventSink = (ISoapEventSink)owner;
			}
			this.bs(0L);
			this.xmlParser = new XmlTextParser(null, settings);
			// Any DirectoryException from these parser setup calls is discarded, so construction
			// finishes even if an option is rejected; SetParamCount(0) itself cannot throw because
			// 0 is not negative.
			try
			{
				this.xmlParser.SetCheckElementBalance(true);
				this.xmlParser.SetBuildDom(true);
				this.SetParamCount(0);
			}
			catch (DirectoryException)
			{
			}
			this.e(false);
		}

		/// <summary>
		/// The parser is disposed before the base class; it is null only if the constructor failed
		/// before creating it.
		/// </summary>
		public override void Dispose(bool disposing)
		{
			if (this.xmlParser != null)
			{
				this.xmlParser.Dispose();
			}
			base.Dispose(disposing);
		}

		public string GetResponseText()
		{
			return ByteUtils.ToText(this.hm());
		}

		protected internal override string ResolveAttribute(IParameterSource parameter)
		{
			// These four option names are handled entirely by the parser, so reading or writing
			// them is passed straight to it.
			if (parameter.r("IgnoreBadAttributePrefixes") || parameter.r("IgnoreBadElementPrefixes") || parameter.r("CacheContent") || parameter.r("PreserveWhitespace"))
			{
				return this.xmlParser.GetOption(parameter);
			}
			// For each settable name below, a call where parameter.m() is true returns the stored
			// field, and any other call stores the parameter's value and falls through to return
			// an empty string.
			if (parameter.r("MethodNamespacePrefix"))
			{
				if (parameter.m())
				{
					return this.methodNamespacePrefix;
				}
				this.methodNamespacePrefix = parameter.j();
			}
			else if (parameter.r("EncodingStyleNamespacePrefix"))
			{
				if (parameter.m())
				{
					return this.encodingStyleNamespacePrefix;
				}
				this.encodingStyleNamespacePrefix = parameter.j();
			}
			else if (parameter.r("XSubTree") && parameter.m())
			{
				return this.GetCurrentPath();
			}
			else if (parameter.r("RequestPacket") && parameter.m())
			{
				return this.GetResponseText();
			}
			else if (parameter.r("SOAPResponse") && parameter.m())
			{
				return ByteUtils.ToText(this.Im());
			}
			else if (parameter.r("MethodAttributes"))
			{
				if (parameter.m())
				{
					return this.methodAttributes;
				}
				this.methodAttributes = parameter.j();
			}
			else if (parameter.r("ParseResponse"))
			{
				if (parameter.m())
				{
					// string.Concat on a bool yields "True" or "False".
					return string.Concat(this.parseResponse);
				}
				this.parseResponse = parameter.s();
			}
			else
			{
				return base.ResolveAttribute(parameter);
			}
			return "";
		}

		public override void Reset()
		{
			this.RunStep(2);
		}

		public void SendMessage()
		{
			this.RunStep(1);
		}

		public void AddParameter(string name, string value)
		{
			this.parameters.Add(new SoapParameter(name, value));
		}

		public void AddBinaryParameter(string name, byte[] value, int length)
		{
			this.parameters.Add(new SoapParameter(name, value, length));
		}

		public void SetSoapAction(string value)
		{
			// A null action is stored as an empty string, so later concatenation never sees null.
			this.soapAction = ((value != null) ? value : "");
		}

		/// <summary>
		/// Whenever either part is non-empty, the SOAP action is rebuilt as uri#name, e.g.
		/// "urn:calc" and "Add" give "urn:calc#Add". Calling this after SetSoapAction therefore
		/// replaces a custom action.
		/// </summary>
		public void SetMethodName(string value)
		{
			this.methodName = ((value != null) ? value : "");
			if (this.methodUri.Length > 0 || this.methodName.Length > 0)
			{
				this.soapAction = this.methodUri + "#" + this.methodName;
			}
		}

		public void SetMethodNamespace(string value)
		{
			this.methodUri = ((value != null) ? value : "");
			if (this.methodUri.Length > 0 || this.methodName.Length > 0)
			{
				this.soapAction = this.methodUri + "#" + this.methodName;
			}
		}

		public int GetSoapVersion()
		{
			return this.soapVersion;
		}

		/// <summary>
		/// Returns the parser's GetNodeName result, not a path built here.
		/// </summary>
		public string GetCurrentPath()
		{
			return this.xmlParser.GetNodeName();
		}

		public string GetCurrentNodeName()
		{
			return this.xmlParser.GetNodeContent();
		}

		/// <summary>
		/// The list returned is the parser's namespace collection; GetEnvelopePrefix searches it
		/// for the envelope prefix.
		/// </summary>
		public ObjectList2 GetParameterList()
		{
			return this.xmlParser.GetNamespaces();
		}

		private void SetParamCount(int count)
		{
			// A negative count is rejected with code 202; 0 is how the other methods clear the
			// list before it is refilled.
			if (count < 0)
			{
				throw new DirectoryException(202, "SOAPParamCount must be greater than or equal to 0.");
			}
			this.parameters.h(count);
		}

		public void AddParameterItem(SoapParameter parameter)
		{
			this.parameters.Add(parameter);
		}

		public string GetRequestText()
		{
			// Uses the bytes from Im when that array is non-empty and falls back to hm otherwise;
			// ReadResponse parses this text.
			byte[] data = this.Im();
			return ByteUtils.ToText((data.Length != 0) ? data : this.hm());
		}

		public void SetResultFormat(int format)
		{
			this.resultFormat = format;
		}

		public int GetItemCount()
		{
			return this.xmlParser.GetNodeOffset();
		}

		public bool HasNode(string path)
		{
			return this.xmlParser.ExistsNode(path);
		}

		public void SelectNode(string path)
		{
			this.xmlParser.ValidateXPath(path);
		}

		/// <summary>
		/// Format 0 escapes &lt;, &gt; and &amp; in the node text but leaves quotes; format 1
		/// returns the raw text; format 2 wraps it in a tag; any other value yields an empty
		/// string.
		/// </summary>
		public string GetResultValue()
		{
			string text = "";
			switch (this.resultFormat)
			{
			case 0:
				text = SoapClientMessage.EscapeXml(this.xmlParser.GetNodeText(), false);
				break;
			case 1:
				text = this.xmlParser.GetNodeText();
				break;
			case 2:
				text = this.BuildElementXml();
				break;
			}
			return text;
		}

		public string GetAttributeValue(string name)
		{
			return this.xmlParser.GetAttributeByName(name);
		}

		public int GetNodeCount()
		{
			return this.xmlParser.GetAttributeCount();
		}

		public string GetChildName(int index)
		{
			return this.xmlParser.GetAttributeName(index);
		}

		public string GetChildValue(int index)
		{
			return this.xmlParser.GetAttributeValue(index);
		}

		/// <summary>
		/// For local name "total" and text "5" this returns "&lt;total&gt;5&lt;/total&gt;", and for
		/// empty text it returns "&lt;total/&gt;"; the text is inserted without escaping.
		/// </summary>
		public string BuildElementXml()
		{
			string text;
			if (this.xmlParser.GetNodeText().Length > 0)
			{
				text = string.Concat(new string[]
				{
					"<",
					this.xmlParser.GetNodeLocalName(),
					">",
					this.xmlParser.GetNodeText(),
					"</",
					this.xmlParser.GetNodeLocalName(),
					">"
				});
			}
			else
			{
				text = "<" + this.xmlParser.GetNodeLocalName() + "/>";
			}
			return text;
		}

		public string GetEnvelopeNamespace()
		{
			string text;
			// Version 1 selects the SOAP 1.2 envelope namespace, and every other value, including
			// the default 0, selects SOAP 1.1.
			if (this.GetSoapVersion() != 1)
			{
				text = "http://schemas.xmlsoap.org/soap/envelope/";
			}
			else
			{
				text = "http://www.w3.org/2003/05/soap-envelope";
			}
			return text;
		}

		public string GetContentType()
		{
			string text;
			// Under version 1 the action travels inside the content type; under other versions it
			// is sent as a separate header by WriteHeaders.
			if (this.GetSoapVersion() != 1)
			{
				text = "text/xml;charset=UTF-8";
			}
			else
			{
				text = "application/soap+xml; action=\"" + this.soapAction + "\";charset=UTF-8";
			}
			return text;
		}

		/// <summary>
		/// Any step number is accepted; numbers outside 0 to 5 take and release the busy state
		/// without doing any work.
		/// </summary>
		public void RunStep(int step)
		{
			this.ExecuteStep(step);
		}

		/// <summary>
		/// Only &lt;, &gt; and &amp; are always replaced; a double quote is replaced only when
		/// escapeQuotes is true, and other characters such as apostrophes are copied unchanged.
		/// </summary>
		private static string EscapeXml(string text, bool escapeQuotes)
		{
			TextBuffer buffer = new TextBuffer();
			for (int i = 0; i < text.Length; i++)
			{
				char c = text[i];
				switch (c)
				{
				case '"':
					if (escapeQuotes)
					{
						buffer.Append("&quot;");
					}
					else
					{
						buffer.Append(c);
					}
					break;
				case '<':
					buffer.Append("&lt;");
					break;
				case '>':
					buffer.Append("&gt;");
					break;
				case '&':
					buffer.Append("&amp;");
					break;
				default:
					buffer.Append(c);
					break;
				}
			}
			return buffer.GetText();
		}

		private void ExecuteStep(int step)
		{
			// Step 0 calls kI directly, without the lock or the busy check that every other step
			// goes through.
			if (step == 0)
			{
				this.kI();
			}
			else
			{
				object dxf;
				System.Threading.Monitor.Enter(dxf = this.dxf);
				try
				{
					// A second step started while one is still running fails with code 168, and
					// operationState is left unchanged for the running step.
					if (this.operationState != 0)
					{
						throw new DirectoryException(168, "Busy performing current operation.");
					}
					this.b();
					this.operationState = step;
				}
				finally
				{
					System.Threading.Monitor.Exit(dxf);
				}
				try
				{
					try
					{
						switch (step)
						{
						// Send: when Gs(2) throws with code 151 and ht() contains "xml", the bytes
						// from Im are stored through GN and parsed before the original error is
						// rethrown. A Fault in that body makes ReadResponse throw code 173 in its
						// place.
						case 1:
							this.BuildEnvelope();
							try
							{
								this.Gs(2);
							}
							catch (DirectoryException sendError)
							{
								if (sendError.O() == 151)
								{
									if (this.ht().IndexOf("xml") >= 0)
									{
										this.GN(this.Im());
										this.ReadResponse();
									}
								}
								throw sendError;
							}
							// With parseResponse false, the response is left unparsed and can be
							// read later with step 5.
							if (this.parseResponse)
							{
								this.ReadResponse();
							}
							break;
						case 2:
							// Reset clears the stored bytes, the parser state and the parameter
							// list before calling Gs(4).
							this.GN(MimeContext.EmptyBytes);
							this.xmlParser.FlushAndReset();
							this.SetParamCount(0);
							this.Gs(4);
							break;
						// Step 3 only builds the envelope; step 4 sends without rebuilding it and
						// clears the stored bytes afterwards; step 5 only parses.
						case 3:
							this.BuildEnvelope();
							break;
						case 4:
							try
							{
								this.Gs(2);
							}
							catch (DirectoryException sendError)
							{
								if (sendError.O() == 151)
								{
									if (this.ht().IndexOf("xml") >= 0)
									{
										this.GN(this.Im());
										this.ReadResponse();
									}
								}
								throw sendError;
							}
							this.GN(MimeContext.EmptyBytes);
							break;
						case 5:
							this.ReadResponse();
							break;
						}
					}
					catch (DirectoryException ex)
					{
						// Every DirectoryException from a step clears the stored bytes through GN
						// and is then handed to N instead of escaping here. Other exception types
						// still propagate, and the finally block below resets the state for them
						// too.
						this.GN(MimeContext.EmptyBytes);
						this.N(ex);
					}
				}
				finally
				{
					System.Threading.Monitor.Enter(dxf = this.dxf);
					try
					{
						// The state returns to idle inside the lock in every case, so a failed
						// step never leaves the object permanently busy.
						this.operationState = 0;
						if (this.C != null)
						{
							if (this.C.O() == 201)
							{
								this.RA();
							}
							this.qq();
						}
					}
					finally
					{
						System.Threading.Monitor.Exit(dxf);
					}
				}
			}
		}

		protected internal override void WriteHeaders(TextBuffer headers)
		{
			// Only version 0 writes a SOAPAction header line, ending in CRLF.
			if (this.GetSoapVersion() == 0)
			{
				headers.Append("SOAPAction: " + this.soapAction + "\r\n");
			}
		}

		private string GetEnvelopePrefix()
		{
			string envelopeNamespace = this.GetEnvelopeNamespace();
			// Returns the W() of the first parser namespace entry whose O() matches the envelope
			// namespace, ignoring case, so a request can reuse the prefix found in the last parsed
			// document; when there is no match it falls back to "SOAP-ENV".
			for (int i = 0; i < this.GetParameterList().a(); i++)
			{
				NamespaceEntry entry = (NamespaceEntry)this.GetParameterList().O(i);
				if (ByteUtils.EqualsIgnoreCase(envelopeNamespace, entry.O()))
				{
					return entry.W();
				}
			}
			return "SOAP-ENV";
		}

		protected internal void AddNamedParameter(string name, string attributes, string value)
		{
			this.AddParameterItem(new SoapParameter(name, value, attributes));
		}

		protected internal void BuildEnvelope()
		{
			// Both checks run before anything is written, so a missing name (171) or URI (172)
			// leaves the stored envelope untouched.
			if (this.methodName.Length == 0)
			{
				throw new DirectoryException(171, "No method name. Please specify a valid MethodName.");
			}
			if (this.methodUri.Length == 0)
			{
				throw new DirectoryException(172, "No method URI. Please specify a valid MethodURI.");
			}
			// A content type is filled in only when hN() is empty, so one set beforehand is kept.
			if (ByteUtils.IsNullOrEmpty(this.hN()))
			{
				this.GI(this.GetContentType());
			}
			string prefix = this.GetEnvelopePrefix();
			string envelopeNamespace = this.GetEnvelopeNamespace();
			ByteBuffer2 buffer = new ByteBuffer2();
			buffer.SetEncoding("UTF-8");
			buffer.AppendText("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
			string[] array = new string[7];
			array[0] = "<";
			array[1] = prefix;
			array[2] = ":Envelope xmlns:";
			array[3] = prefix;
			array[4] = "=\"";
			array[5] = envelopeNamespace;
			array[6] = "\"";
			buffer.AppendText(string.Concat(array));
			if (this.encodingStyle.Length > 0)
			{
				array = new string[7];
				array[0] = " ";
				array[1] = prefix;
				array[2] = ":";
				array[3] = this.encodingStyleNamespacePrefix;
				array[4] = "=\"";
				array[5] = this.encodingStyle;
				array[6] = "\"";
				buffer.AppendText(string.Concat(array));
			}
			// Namespaces held by the parser are declared again on the Envelope, skipping entries
			// for which j(envelopeNamespace) is true, so that the envelope namespace is not
			// declared twice.
			for (int i = 0; i < this.xmlParser.GetNamespaceCount(); i++)
			{
				NamespaceEntry entry = this.xmlParser.GetNamespaceEntry(i);
				if (!entry.j(envelopeNamespace))
				{
					array = new string[5];
					array[0] = " xmlns:";
					array[1] = entry.W();
					array[2] = "=\"";
					array[3] = entry.O();
					array[4] = "\"";
					buffer.AppendText(string.Concat(array));
				}
			}
			buffer.AppendText(">");
			if (this.headerXml.Length > 0)
			{
				array = new string[7];
				array[0] = "<";
				array[1] = prefix;
				array[2] = ":Header>";
				array[3] = this.headerXml;
				array[4] = "</";
				array[5] = prefix;
				array[6] = ":Header>";
				buffer.AppendText(string.Concat(array));
			}
			buffer.AppendText("<" + prefix + ":Body><");
			// With the default prefix "m" the method element looks like <m:Add
			// xmlns:m="urn:calc">; an empty prefix puts the method URI in the default namespace
			// instead.
			if (this.methodNamespacePrefix.Length > 0)
			{
				buffer.AppendText(this.methodNamespacePrefix + ":");
			}
			buffer.AppendText(this.methodName);
			if (this.methodUri.Length > 0)
			{
				buffer.AppendText(" xmlns");
				if (this.methodNamespacePrefix.Length > 0)
				{
					buffer.AppendText(":" + this.methodNamespacePrefix);
				}
				buffer.AppendText("=\"" + this.methodUri + "\"");
			}
			if (this.methodAttributes != null && this.methodAttributes.Length > 0)
			{
				// A leading space is added only if the attribute text lacks one, so the attributes
				// never run into the method name.
				if (!this.methodAttributes.StartsWith(" "))
				{
					buffer.AppendText(" ");
				}
				buffer.AppendText(this.methodAttributes);
			}
			buffer.AppendText(">");
			for (int i = 0; i < this.parameters.a(); i++)
			{
				SoapParameter parameter = (SoapParameter)this.parameters.N(i);
				// Null list entries are skipped entirely, and a null name or null attribute text
				// is written as an empty string.
				if (parameter != null)
				{
					string name = parameter.a();
					if (name == null)
					{
						name = "";
					}
					string attributes = parameter.q();
					if (attributes == null)
					{
						attributes = "";
					}
					else if (attributes.Length > 0)
					{
						// Attribute text is escaped, including quotes, only in result format 1,
						// the reverse of the value rule below, where only format 0 escapes.
						if (this.resultFormat == 1)
						{
							attributes = SoapClientMessage.EscapeXml(attributes, true);
						}
						attributes = " " + attributes;
					}
					buffer.AppendText("<" + name + attributes + ">");
					int length = parameter.V();
					// A zero length writes an empty element, and the value is never read.
					if (length == 0)
					{
						buffer.AppendText("");
					}
					else if (this.resultFormat == 0)
					{
						string value = parameter.Y();
						value = SoapClientMessage.EscapeXml(value, false);
						buffer.AppendText(value);
					}
					else
					{
						// Formats other than 0 copy the value unescaped in pieces of at most
						// 65536, e.g. a length of 150000 is copied as 65536, 65536 and 18928.
						int offset = 0;
						int remaining = length;
						while (remaining > 0)
						{
							int chunk = (remaining > 65536) ? 65536 : remaining;
							buffer.Append(parameter.N(offset, chunk));
							remaining -= chunk;
							offset += chunk;
						}
					}
					buffer.AppendText("</" + name + ">");
				}
			}
			// The closing method tag must use the same prefix as the opening one, or the XML would
			// be unbalanced.
			if (this.methodNamespacePrefix.Length > 0)
			{
				buffer.AppendText("</" + this.methodNamespacePrefix + ":");
			}
			else
			{
				buffer.AppendText("</");
			}
			buffer.AppendText(this.methodName + "></" + prefix + ":Body>");
			buffer.AppendText("</" + prefix + ":Envelope>");
			// The finished envelope bytes are handed to GN, and the steps that send it read them
			// from there.
			this.GN(buffer.ToArray());
		}

		protected internal void LoadRequestDocument()
		{
			this.xmlParser.ParseXml(this.GetRequestText(), false);
		}

		protected internal void ReadResponse()
		{
			this.LoadRequestDocument();
			// A Fault stops parsing with code 173 before the parameter list is cleared.
			// ValidateXPath is called on the Fault node first, and the fault getters read their
			// values from this same parsed document afterwards.
			if (this.xmlParser.ExistsNode("/Envelope/Body/Fault"))
			{
				this.xmlParser.ValidateXPath("/Envelope/Body/Fault");
				throw new DirectoryException(173, "SOAP Fault. See the FaultCode or FaultString property for details.");
			}
			this.SetParamCount(0);
			// Only the first child of Body, the method response element, is read; its children
			// become the parameters, selected by 1-based index.
			if (this.xmlParser.TrySelectNode("/Envelope/Body/[1]"))
			{
				int count = this.xmlParser.GetChildNodes().a();
				for (int index = 1; index <= count; index++)
				{
					if (!this.xmlParser.TrySelectNode(string.Concat(new object[]
					{
						"/Envelope/Body/[1]/[",
						index,
						"]"
					})))
					{
						// The loop stops at the first index that cannot be selected, so the list
						// may hold fewer than count entries.
						break;
					}
					TextBuffer attributes = new TextBuffer();
					bool first = true;
					for (int i = 0; i < this.xmlParser.Attributes.a(); i++)
					{
						AttributeEntry attribute = (AttributeEntry)this.xmlParser.Attributes.N(i);
						if (!first)
						{
							attributes.Append(' ');
						}
						// Attributes are rebuilt as name="value" pairs separated by single spaces;
						// values are not escaped again.
						attributes.Append(attribute.X()).Append("=\"").Append(attribute.d()).Append("\"");
						first = false;
					}
					this.parameters.Add(new SoapParameter(this.xmlParser.GetNodeLocalName(), this.xmlParser.GetNodeText(), attributes.GetText()));
				}
			}
		}

		public string GetFaultCode()
		{
			string text = "";
			// Under version 1 the SOAP 1.2 Code/Value text is used, followed by a space and
			// Subcode/Value when present, e.g. "Sender m:BadInput"; other versions read the 1.1
			// faultcode element. If nothing matches, the result is an empty string.
			if (this.GetSoapVersion() == 1)
			{
				if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/Code/Value"))
				{
					this.xmlParser.ValidateXPath("/Envelope/Body/Fault/Code/Value");
					text = this.xmlParser.GetNodeText();
					// The relative path is evaluated after the absolute one has been passed to
					// ValidateXPath, so its result depends on the parser's position after that
					// call.
					if (this.xmlParser.ExistsNode("../Subcode/Value"))
					{
						this.xmlParser.ValidateXPath("../Subcode/Value");
						text = text + " " + this.xmlParser.GetNodeText();
					}
				}
			}
			else if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/faultcode"))
			{
				this.xmlParser.ValidateXPath("/Envelope/Body/Fault/faultcode");
				text = this.xmlParser.GetNodeText();
			}
			return text;
		}

		public string GetFaultString()
		{
			string result;
			// Version 1 reads the SOAP 1.2 Reason/Text, and other versions read the 1.1
			// faultstring; the result is empty when the element is absent.
			if (this.GetSoapVersion() == 1)
			{
				if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/Reason/Text"))
				{
					this.xmlParser.ValidateXPath("/Envelope/Body/Fault/Reason/Text");
					result = this.xmlParser.GetNodeText();
				}
				else
				{
					result = "";
				}
			}
			else if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/faultstring"))
			{
				this.xmlParser.ValidateXPath("/Envelope/Body/Fault/faultstring");
				result = this.xmlParser.GetNodeText();
			}
			else
			{
				result = "";
			}
			return result;
		}

		public string GetFaultDetailCode()
		{
			string result;
			// The detail element is capitalised (Detail) under version 1 and lowercase (detail)
			// otherwise; only the errorcode child is read.
			if (this.GetSoapVersion() == 1)
			{
				if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/Detail/errorcode"))
				{
					this.xmlParser.ValidateXPath("/Envelope/Body/Fault/Detail/errorcode");
					result = this.xmlParser.GetNodeText();
				}
				else
				{
					result = "";
				}
			}
			else if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/detail/errorcode"))
			{
				this.xmlParser.ValidateXPath("/Envelope/Body/Fault/detail/errorcode");
				result = this.xmlParser.GetNodeText();
			}
			else
			{
				result = "";
			}
			return result;
		}

		public string GetFaultDetailString()
		{
			string result;
			// The same version-dependent Detail/detail choice applies here, reading the
			// errorstring child; the result is empty when it is absent.
			if (this.GetSoapVersion() == 1)
			{
				if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/Detail/errorstring"))
				{
					this.xmlParser.ValidateXPath("/Envelope/Body/Fault/Detail/errorstring");
					result = this.xmlParser.GetNodeText();
				}
				else
				{
					result = "";
				}
			}
			else if (this.xmlParser.ExistsNode("/Envelope/Body/Fault/detail/errorstring"))
			{
				this.xmlParser.ValidateXPath("/Envelope/Body/Fault/detail/errorstring");
				result = this.xmlParser.GetNodeText();
			}
			else
			{
				result = "";
			}
			return result;
		}

		public override void OnBeginElement(int level, string name)
		{
			if (this.eventSink != null)
			{
				this.eventSink.S(level, name);
			}
		}

		/// <summary>
		/// The extra argument is not passed on to the sink.
		/// </summary>
		public override void OnBeginAttribute(string name, int index, string value, string extra)
		{
			if (this.eventSink != null)
			{
				this.eventSink.t(name, index, value);
			}
		}

		public override void OnBoolArray(string name, bool[] values)
		{
			if (this.eventSink != null)
			{
				this.eventSink.o(name, values);
			}
		}

		public override void OnIntString(int code, string text)
		{
			// The base handler runs before the sink, and it runs even when there is no sink.
			base.OnIntString(code, text);
			if (this.eventSink != null)
			{
				this.eventSink.m(code, text);
			}
		}

		public override void OnStringElement(string name, string value)
		{
			if (this.eventSink != null)
			{
				this.eventSink.G(name, value);
			}
		}

		public override void OnElement(string first, string second, string third, string fourth, string fifth, bool flag)
		{
			if (this.eventSink != null)
			{
				this.eventSink.t(first, second, third, fourth, fifth, flag);
			}
		}

		public override void OnBeginArray(int direction)
		{
			// Only direction 1 is forwarded; array events in any other direction are dropped.
			if (direction == 1)
			{
				if (this.eventSink != null)
				{
					this.eventSink.H(direction);
				}
			}
		}

		public override void OnBinaryValue(int direction, long count, byte[] data)
		{
			if (direction == 1)
			{
				if (this.eventSink != null)
				{
					// The sink receives base.R[direction].a(count) in place of the data argument.
					this.eventSink.b(direction, count, base.R[direction].a(count));
				}
			}
		}

		public override void OnEndArray(int direction)
		{
			if (direction == 1)
			{
				if (this.eventSink != null)
				{
					this.eventSink.G(direction);
				}
			}
		}

		public override void OnStringValue(int code, string text)
		{
			if (this.eventSink != null)
			{
				this.eventSink.b(code, text);
			}
		}

		public override void OnNamedValue(int code, string name, string value)
		{
			if (this.eventSink != null)
			{
				this.eventSink.a(code, name, value);
			}
		}

		private int operationState = 0;

		private int resultFormat = 1;

		private string encodingStyle = "http://schemas.xmlsoap.org/soap/encoding/";

		private string headerXml = "";

		private string methodName = "";

		private string methodUri = "";

		private string soapAction = "";

		private int soapVersion = 0;

		private ObjectList2 parameters = new ObjectList2();

		private string methodNamespacePrefix = "m";

		private string encodingStyleNamespacePrefix = "encodingStyle";

		private string methodAttributes = "";

		private XmlTextParser xmlParser = null;

		private ISoapEventSink eventSink = null;

		protected internal bool parseResponse = true;
	}
}
