using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;

namespace GoogleSheets {
	/// <summary>
	/// What the XMPP readers call back on their owner (the XMPP client): the stream's opening tag,
	/// each complete stanza and the stream's end (OutgoingStream), and the pieces of an HTML
	/// message as they are read (OutgoingXml).
	/// </summary>
	internal interface IXmppSession {
		void HandleStreamFeaturesOpen(string xml);
		void ProcessIncomingXml(string xml);
		void HandleStreamClose(string xml);
		void AppendHtmlText(string text);
		void ResolveHtmlEntity(string name, string[] value);
		void AppendHtmlOpenTag(string ns, string prefix, string tag, bool empty);
		void AppendHtmlCloseTag(string ns, string prefix, string tag, bool empty);
		void AppendProcessingInstruction(string text);
		void AppendComment(string text);
		void AppendEvdeFen(string name, string text);
		void AppendDeclaration(string text);
	}

	/// <summary>One piece of markup read by XmlPushTokenizer.</summary>
	internal sealed class XmlToken {
		public const int Text = 0, Start = 1, End = 2, Comment = 3, CharacterData = 4, Instruction = 5, Declaration = 6;
		public int Kind;
		public string Raw;
		public string Name;
		public bool Empty;
		public List<KeyValuePair<string, string>> Attributes = new List<KeyValuePair<string, string>>();
	}

	/// <summary>
	/// Splits XML (or loose HTML) given in pieces into tags, text, comments, CDATA, processing
	/// instructions and declarations; a piece cut in the middle waits for the rest. Attribute
	/// values may be quoted either way or not at all, or missing.
	/// </summary>
	internal sealed class XmlPushTokenizer {
		private readonly StringBuilder pending = new StringBuilder();

		public void Feed(string text) { pending.Append(text); }
		public void Clear() { pending.Length = 0; }

		/// <summary>The next complete token; text is held until markup follows unless final is set.</summary>
		public XmlToken Next(bool final) {
			if (pending.Length == 0) return null;
			string text = pending.ToString();
			if (text[0] != '<') {
				int lt = text.IndexOf('<');
				if (lt < 0 && !final) return null;
				return Take(lt < 0 ? text.Length : lt, XmlToken.Text);
			}
			if (text.StartsWith("<!--")) return Until(text, "-->", XmlToken.Comment);
			if (text.StartsWith("<![CDATA[")) return Until(text, "]]>", XmlToken.CharacterData);
			if (text.StartsWith("<?")) return Until(text, "?>", XmlToken.Instruction);
			if (text.StartsWith("<!")) return Until(text, ">", XmlToken.Declaration);
			char quote = '\0';
			for (int i = 1; i < text.Length; i++) {
				char c = text[i];
				if (quote != '\0') { if (c == quote) quote = '\0'; continue; }
				if (c == '"' || c == '\'') quote = c;
				else if (c == '>') return Tag(Take(i + 1, XmlToken.Start));
			}
			if (final) return Take(text.Length, XmlToken.Text);
			return null;
		}

		private XmlToken Until(string text, string end, int kind) {
			int at = text.IndexOf(end, 2, StringComparison.Ordinal);
			return at < 0 ? null : Take(at + end.Length, kind);
		}

		private XmlToken Take(int length, int kind) {
			XmlToken token = new XmlToken { Kind = kind, Raw = pending.ToString(0, length) };
			pending.Remove(0, length);
			return token;
		}

		private static XmlToken Tag(XmlToken token) {
			string body = token.Raw.Substring(1, token.Raw.Length - 2);
			if (body.StartsWith("/")) {
				token.Kind = XmlToken.End;
				token.Name = body.Substring(1).Trim();
				return token;
			}
			if (body.EndsWith("/")) { token.Empty = true; body = body.Substring(0, body.Length - 1); }
			int i = 0;
			while (i < body.Length && !char.IsWhiteSpace(body[i])) i++;
			token.Name = body.Substring(0, i);
			while (i < body.Length) {
				while (i < body.Length && char.IsWhiteSpace(body[i])) i++;
				int start = i;
				while (i < body.Length && body[i] != '=' && !char.IsWhiteSpace(body[i])) i++;
				if (i == start) break;
				string name = body.Substring(start, i - start), value = "";
				while (i < body.Length && char.IsWhiteSpace(body[i])) i++;
				if (i < body.Length && body[i] == '=') {
					i++;
					while (i < body.Length && char.IsWhiteSpace(body[i])) i++;
					if (i < body.Length && (body[i] == '"' || body[i] == '\'')) {
						char quote = body[i++];
						int end = body.IndexOf(quote, i);
						if (end < 0) end = body.Length;
						value = body.Substring(i, end - i);
						i = Math.Min(end + 1, body.Length);
					} else {
						start = i;
						while (i < body.Length && !char.IsWhiteSpace(body[i])) i++;
						value = body.Substring(start, i - start);
					}
				}
				token.Attributes.Add(new KeyValuePair<string, string>(name, value));
			}
			return token;
		}
	}

	/// <summary>
	/// The XMPP stream read as it arrives (Input): the stream's opening tag (its attributes by
	/// GetAttribute), each complete child element of the stream as one stanza, and the stream's end
	/// go to the owner (IXmppSession); without an owner the text is only read through. Unmatched
	/// end tags are passed over (the client sends its closing tag on its own).
	/// </summary>
	internal sealed class OutgoingStream {
		private readonly IXmppSession owner;
		private readonly XmlPushTokenizer tokens = new XmlPushTokenizer();
		private readonly StringBuilder stanza = new StringBuilder();
		private readonly Dictionary<string, string> rootAttributes = new Dictionary<string, string>();
		private int depth;

		public OutgoingStream(object owner, object context) { this.owner = owner as IXmppSession; }

		public void SetStrict(bool value) { }
		public void SetBuildDom(bool value) { }
		public void SetStreaming(bool value) { }
		public void Dispose() { Reset(); }

		public void Reset() {
			tokens.Clear();
			stanza.Length = 0;
			rootAttributes.Clear();
			depth = 0;
		}

		public string GetAttribute(string name) {
			string value;
			return rootAttributes.TryGetValue(name, out value) ? XmlReaders.Decode(value) : "";
		}

		public void Input(string text) {
			tokens.Feed(text);
			for (XmlToken token; (token = tokens.Next(false)) != null; ) {
				if (depth == 0) {
					if (token.Kind != XmlToken.Start) continue;
					rootAttributes.Clear();
					foreach (KeyValuePair<string, string> attribute in token.Attributes) rootAttributes[attribute.Key] = attribute.Value;
					if (!token.Empty) depth = 1;
					if (owner != null) owner.HandleStreamFeaturesOpen(token.Raw);
					continue;
				}
				if (token.Kind == XmlToken.End && depth == 1) {
					depth = 0;
					if (owner != null) owner.HandleStreamClose(token.Raw);
					continue;
				}
				if (depth == 1 && token.Kind != XmlToken.Start) continue;
				stanza.Append(token.Raw);
				if (token.Kind == XmlToken.Start && !token.Empty) depth++;
				else if (token.Kind == XmlToken.End) depth--;
				if (depth == 1) {
					string xml = stanza.ToString();
					stanza.Length = 0;
					if (owner != null) owner.ProcessIncomingXml(xml);
				}
			}
		}
	}

	/// <summary>
	/// An XML document walked by path (a stanza: Parse, then SetXPath, GetElementName, GetText ...)
	/// on the feed reader; with an owner it reads an HTML message instead (Input), handing each
	/// piece to the owner (IXmppSession) with the open tag's attributes in Attributes and the
	/// entities resolved by the owner first.
	/// </summary>
	internal sealed class OutgoingXml : FeedCacheSettings {
		private readonly IXmppSession owner;
		private bool preserveWhitespace;

		public OutgoingXml(object owner, object context) { this.owner = owner as IXmppSession; }

		/// <summary>The attributes (HtmlAttribute) of the open tag an HTML reader hands on.</summary>
		public ItemList Attributes = new ItemList();

		public void SetStrict(bool value) { }
		public void SetBuildDom(bool value) { }
		public void SetIgnoreWhitespace(bool value) { preserveWhitespace = !value; }
		public void Reset() { qb(); }
		public void Dispose() { qb(); }

		/// <summary>Reads a stanza (its stream prefix known).</summary>
		public void Parse(string xml, bool stanza) {
			XmlNamespaceManager names = new XmlNamespaceManager(new NameTable());
			names.AddNamespace("stream", "http://etherx.jabber.org/streams");
			XmlReaderSettings settings = new XmlReaderSettings { XmlResolver = null, DtdProcessing = DtdProcessing.Prohibit };
			XmlDocument document = new XmlDocument { PreserveWhitespace = preserveWhitespace, XmlResolver = null };
			try {
				using (XmlReader reader = XmlReader.Create(new StringReader(xml), settings, new XmlParserContext(null, names, null, XmlSpace.None))) document.Load(reader);
			} catch (XmlException e) {
				throw new ComponentException(603, e.Message);
			}
			Load(document);
		}

		public void SetXPath(string path) {
			try { ob(path); } catch (ApiException e) { throw new ComponentException(e, 603, e.Message); }
		}
		public bool TrySetXPath(string path) {
			if (!Exists(path)) return false;
			ob(path);
			return true;
		}
		public bool HasChild(string name) { return Exists(name); }
		public string GetElementName() { return F(); }
		public string GetNamespace() { return s(); }
		public string GetContentText() { return j(); }
		public int GetChildCount() { return E(); }
		/// <summary>The child elements of the current element, by name.</summary>
		public ItemList GetChildren() {
			ItemList children = new ItemList();
			for (int i = 0; i < E(); i++) children.Add(new XmppErrorItem(oU(i)));
			return children;
		}
		/// <summary>The name of the current element's parent ("" at the root).</summary>
		public string GetParentName() {
			XmlElement parent = current == null ? null : current.ParentNode as XmlElement;
			return parent != null ? parent.Name : "";
		}

		/// <summary>Reads an HTML message and hands its pieces to the owner.</summary>
		public void Input(string text) {
			XmlPushTokenizer tokens = new XmlPushTokenizer();
			tokens.Feed(text ?? "");
			for (XmlToken token; (token = tokens.Next(true)) != null; ) {
				switch (token.Kind) {
					case XmlToken.Text: owner.AppendHtmlText(Resolve(token.Raw)); break;
					case XmlToken.Start:
						Attributes = new ItemList();
						foreach (KeyValuePair<string, string> attribute in token.Attributes) Attributes.Add(new HtmlAttribute(attribute.Key, Resolve(attribute.Value)));
						owner.AppendHtmlOpenTag("", Prefix(token.Name), Local(token.Name), token.Empty);
						if (token.Empty) owner.AppendHtmlCloseTag("", Prefix(token.Name), Local(token.Name), true);
						break;
					case XmlToken.End: owner.AppendHtmlCloseTag("", Prefix(token.Name), Local(token.Name), false); break;
					case XmlToken.Comment: owner.AppendComment(token.Raw.Substring(4, token.Raw.Length - 7)); break;
					case XmlToken.CharacterData: owner.AppendEvdeFen("CDATA", token.Raw.Substring(9, token.Raw.Length - 12)); break;
					case XmlToken.Instruction: owner.AppendProcessingInstruction(token.Raw.Substring(2, token.Raw.Length - 4)); break;
					case XmlToken.Declaration: owner.AppendDeclaration(token.Raw.Substring(2, token.Raw.Length - 3)); break;
				}
			}
		}

		private static string Prefix(string name) { int colon = name.IndexOf(':'); return colon > 0 ? name.Substring(0, colon) : ""; }
		private static string Local(string name) { int colon = name.IndexOf(':'); return colon > 0 ? name.Substring(colon + 1) : name; }

		/// <summary>Text with its entities replaced: what the owner gives for a name, else the character it stands for.</summary>
		private string Resolve(string text) {
			if (text.IndexOf('&') < 0) return text;
			StringBuilder result = new StringBuilder();
			for (int i = 0; i < text.Length; i++) {
				int semicolon = text[i] == '&' ? text.IndexOf(';', i) : -1;
				if (semicolon < 0) { result.Append(text[i]); continue; }
				string name = text.Substring(i + 1, semicolon - i - 1);
				string[] value = new string[1];
				owner.ResolveHtmlEntity(name, value);
				result.Append(value[0] ?? XmlReaders.Decode("&" + name + ";"));
				i = semicolon;
			}
			return result.ToString();
		}
	}

	/// <summary>Entity references of XML text replaced by their characters.</summary>
	internal static class XmlReaders {
		public static string Decode(string text) {
			if (text == null || text.IndexOf('&') < 0) return text;
			StringBuilder result = new StringBuilder();
			for (int i = 0; i < text.Length; i++) {
				int semicolon = text[i] == '&' ? text.IndexOf(';', i) : -1;
				if (semicolon < 0) { result.Append(text[i]); continue; }
				string name = text.Substring(i + 1, semicolon - i - 1);
				string value;
				switch (name) {
					case "lt": value = "<"; break;
					case "gt": value = ">"; break;
					case "amp": value = "&"; break;
					case "quot": value = "\""; break;
					case "apos": value = "'"; break;
					case "nbsp": value = "\u00a0"; break;
					default: {
						int code;
						bool hex = name.StartsWith("#x") || name.StartsWith("#X");
						value = name.StartsWith("#") && int.TryParse(name.Substring(hex ? 2 : 1), hex ? NumberStyles.HexNumber : NumberStyles.Integer, CultureInfo.InvariantCulture, out code)
							? char.ConvertFromUtf32(code) : "&" + name + ";";
						break;
					}
				}
				result.Append(value);
				i = semicolon;
			}
			return result.ToString();
		}
	}

	/// <summary>A child element of a stanza, by name (an error condition among them).</summary>
	internal sealed class XmppErrorItem {
		private readonly string name;
		public XmppErrorItem(string name) { this.name = name; }
		public string GetName() { return name; }
	}

	/// <summary>An attribute of an HTML tag.</summary>
	internal sealed class HtmlAttribute {
		private readonly string name;
		private readonly string value;
		public HtmlAttribute(string name, string value) { this.name = name; this.value = value; }
		public string GetName() { return name; }
		public string GetValue() { return value; }
	}
}
