using System;
using System.Collections.Generic;
using System.Text;

namespace ceo190K {
	/// <summary>
	/// The events of the JSON reader (JsonEventReader): StartMember starts a member (its name; "" for an array item; "{" and
	/// "[" for an object or array when they are reported), Text gives a value's text as it stands in the
	/// document (strings without their quotes, still escaped), EndMember ends what StartMember started ("}" and "]").
	/// The document itself is the member "json".
	/// </summary>
	internal interface IJsonReaderEvents {
		void StartMember(string name);
		void Text(string text);
		void EndMember(string name);
	}

	/// <summary>
	/// A JSON reader that takes its text in chunks (Feed) and reports it to its handler (SetHandler) as far as
	/// it is complete (Parse); SetReportBrackets(false) leaves out the "{" and "[" events; Reset starts over.
	/// </summary>
	internal class JsonEventReader {
		private sealed class Frame {
			public bool isObject;
			public string key;
			public bool expectKey = true;
		}

		private IJsonReaderEvents handler;
		private bool brackets = true;
		private readonly StringBuilder pending = new StringBuilder();
		private readonly List<Frame> frames = new List<Frame>();
		private bool started = false;
		/// <summary>Whether the value Text gave last was a string.</summary>
		internal bool quoted = false;

		public void SetHandler(IJsonReaderEvents target) { handler = target; }
		public void SetReportBrackets(bool reportBrackets) { brackets = reportBrackets; }
		/// <summary>A "Name=Value" setting (Charset, CacheContent): the text comes decoded, so they change nothing here.</summary>
		public void SetConfig(string setting) { }
		public void Feed(char[] buffer, int offset, int length) { pending.Append(buffer, offset, length); }
		public void Feed(string text) { pending.Append(text); }
		public void Reset() {
			pending.Length = 0;
			frames.Clear();
			started = false;
		}

		/// <summary>Reads the complete tokens of the text taken so far; with end, a trailing literal too.</summary>
		public void Parse() { Read(false); }
		public void Parse(bool end) { Read(end); }

		private void Read(bool end) {
			int i = 0;
			string text = pending.ToString();
			while (i < text.Length) {
				char c = text[i];
				if (char.IsWhiteSpace(c) || c == ',' || c == ':') {
					i++;
					continue;
				}
				if (c == '"') {
					int close = i + 1;
					while (close < text.Length && text[close] != '"') {
						close += text[close] == '\\' ? 2 : 1;
					}
					if (close >= text.Length) {
						break;
					}
					string raw = text.Substring(i + 1, close - i - 1);
					i = close + 1;
					Frame top = Top();
					if (top != null && top.isObject && top.expectKey) {
						top.key = AL.JsonUnescape(raw, true);
						top.expectKey = false;
						Start(top.key);
					} else {
						BeginValue();
						quoted = true;
						handler.Text(raw);
						EndValue();
					}
					continue;
				}
				if (c == '{' || c == '[') {
					BeginValue();
					Frame frame = new Frame();
					frame.isObject = c == '{';
					frames.Add(frame);
					if (brackets) {
						Start(c.ToString());
					}
					i++;
					continue;
				}
				if (c == '}' || c == ']') {
					if (brackets) {
						End(c == '}' ? "}" : "]");
					}
					if (frames.Count > 0) {
						frames.RemoveAt(frames.Count - 1);
					}
					EndValue();
					i++;
					continue;
				}
				int stop = i;
				while (stop < text.Length && "{}[],: \t\r\n".IndexOf(text[stop]) < 0) {
					stop++;
				}
				if (stop >= text.Length && !end) {
					break;
				}
				BeginValue();
				quoted = false;
				handler.Text(text.Substring(i, stop - i));
				EndValue();
				i = stop;
			}
			pending.Remove(0, i);
		}

		private Frame Top() {
			return frames.Count == 0 ? null : frames[frames.Count - 1];
		}

		private void Start(string name) {
			handler.StartMember(name);
		}

		private void End(string name) {
			handler.EndMember(name);
		}

		/// <summary>Before a value: the document starts the member "json", an array its item.</summary>
		private void BeginValue() {
			Frame top = Top();
			if (top == null) {
				if (!started) {
					started = true;
					Start("json");
				}
			} else if (!top.isObject) {
				Start("");
			}
		}

		/// <summary>After a value: it ends its member, its array item or the document.</summary>
		private void EndValue() {
			Frame top = Top();
			if (top == null) {
				End("json");
			} else if (top.isObject) {
				End(top.key);
				top.expectKey = true;
			} else {
				End("");
			}
		}
	}
}
