using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// The listener a JSON item reader hands its rows to: the item reader's sink (each row, then the
	/// rows collected at once).
	/// </summary>
	internal interface IRequestEvents : IJsonReaderEvents
	{
	}

	/// <summary>
	/// The item reader (XmlItemReader) under the names its JSON callers use, reading JSON when its
	/// input mode is X: the document is read as elements (the document is "json", a key an element
	/// of its name, each item of an array an element of its key's name, a key that is no plain
	/// name, such as "@odata.nextLink", stands as "[@odata.nextLink]"), so the same root paths,
	/// name map and collections make the rows. f is called as each key's value ends (with the value
	/// in ahk and the key's path in ahm) and, with "}", as an object ends (ahx: the document's
	/// outermost object).
	/// </summary>
	internal class BatchWriter : XmlItemReader, IEventHandler
	{
		/// <summary>The input mode of JSON documents (K).</summary>
		public static int X = 1;

		private int inputMode = 0;
		private readonly JsonTokenReader json;
		private readonly List<Frame> frames = new List<Frame>();

		/// <summary>Whether the object being closed is the document's outermost one.</summary>
		protected internal bool ahx = false;

		private sealed class Frame
		{
			public string Name;
			public bool Started;
			public bool Array;
			public bool Object;
		}

		public BatchWriter(CommandArguments context) : base(context)
		{
			json = new JsonTokenReader(this);
		}

		/// <summary>The rows read and not yet handed on, and the column indexes of their values.</summary>
		protected internal EventQueue ahg { get { return resultRows; } }
		protected internal NameValueStore I { get { return columnIndexes; } }

		/// <summary>The path of the element being read, and its text.</summary>
		protected internal CamlStringBuilder ahm { get { return plainPath; } }
		protected internal CamlStringBuilder ahk { get { return currentValueText; } }

		public void K(int mode) { inputMode = mode; }

		public void T(string charset) { SetCharset(charset); }

		public void mm(string format) { SetNameCase(format); }

		public void mo(bool value) { SetSkipEmptyRepeats(value); }

		public void Z(IRequestEvents listener) { SetItemSink(listener); }

		public void W(ValueList<string> paths) { AddExcludedPaths(paths); }

		public void mS(NameValueStore names) { SetWrapperNames(names); }

		public void b(bool value) { SetCacheContent(value); }

		public void mG(bool value) { SetIndexedPath(value); }

		public void Y(bool value) { SetIncludeElementOrder(value); }

		public void e(NameValueStore columns, ValueList<string> roots, bool includeAll) { StartDocument(columns, roots, includeAll); }

		public void s(NameValueStore columns, string rootPath, bool includeAll) { SetRootPath(columns, rootPath, includeAll); }

		/// <summary>Reads the next text of the document.</summary>
		public void G(string text)
		{
			if (inputMode == X) { h(text.ToCharArray(), 0, text.Length); return; }
			FeedString(text);
		}

		/// <summary>Reads the next characters of the document.</summary>
		public void h(char[] buffer, int offset, int count)
		{
			if (inputMode != X) { FeedChars(buffer, offset, count); return; }
			try { json.Parse(buffer, offset, count); }
			catch (CompileException) { throw; }
			catch (Exception ex) { throw new CompileException("500", StringHelper.GetMessage(ex)); }
		}

		/// <summary>Reads a whole document and hands on its rows.</summary>
		public void m(string text)
		{
			G(text);
			e();
		}

		/// <summary>Hands on the rows read.</summary>
		public void e() { FinishRow(); }

		/// <summary>Called as a key's value ends (the key's name) and as an object ends ("}").</summary>
		public virtual void f(string token) { }

		private static string ElementName(string key)
		{
			foreach (char c in key)
				if (!char.IsLetterOrDigit(c) && c != '_' && c != '-') return "[" + key + "]";
			return key.Length == 0 ? "[]" : key;
		}

		private void Open(Frame frame)
		{
			if (frame.Started || frame.Array) return;
			frame.Started = true;
			OnStartElement("", frame.Name, frame.Name, false);
		}

		void IEventHandler.OnStartElement(string name)
		{
			Frame parent = frames.Count > 0 ? frames[frames.Count - 1] : null;
			if (parent != null && name == "array" && !parent.Started)
			{
				// The key's value is an array: each item stands as an element of the key's name.
				parent.Array = true;
				Frame item = new Frame { Name = parent.Name };
				frames.Add(item);
				return;
			}
			if (parent != null)
			{
				Open(parent);
				parent.Object = true;
			}
			frames.Add(new Frame { Name = frames.Count == 0 ? name : ElementName(name) });
		}

		void IEventHandler.AppendText(string value)
		{
			if (frames.Count > 0) Open(frames[frames.Count - 1]);
			OnCharacters(value);
		}

		void IEventHandler.EndElement(string name)
		{
			Frame frame = frames[frames.Count - 1];
			frames.RemoveAt(frames.Count - 1);
			if (frame.Array) return;
			Open(frame);
			if (frame.Object)
			{
				ahx = frames.Count == 0;
				f("}");
				ahx = false;
			}
			else
			{
				f(frame.Name);
			}
			OnEndElement("", frame.Name, frame.Name, false);
		}

		void IEventHandler.OnWarning(int code, string message) { }

		void IEventHandler.OnDoctype(string value) { }

		void IEventHandler.OnEntity(string name) { }
	}

	/// <summary>The JSON item reader that JSON callers make with paths (the same reader).</summary>
	internal class JsonToXmlWriter : BatchWriter
	{
		/// <summary>The multi-value mode of the columns (the first value of a repeated element).</summary>
		public static int DefaultIndent = 0;

		private NameValueStore nameMap = new NameValueStore();
		private bool writeValues = true;

		public JsonToXmlWriter(CommandArguments context) : base(context) { K(X); }

		/// <summary>Whether values with no name in the map are written too (under their paths).</summary>
		public void SetWriteValues(bool value) { writeValues = value; }

		/// <summary>The names of the values by path.</summary>
		public void SetNameMap(NameValueStore map) { nameMap = map ?? new NameValueStore(); }

		/// <summary>The repeat paths (a row for each element there); begins the document with the name map.</summary>
		public void SetPaths(ValueList<string> paths) { StartDocument(nameMap, paths, writeValues); }

		/// <summary>The names of the repeat elements (the reader's wrapper names).</summary>
		public void SetElementNameMap(NameValueStore map) { SetWrapperNames(map); }

		/// <summary>The content type of the document (the reader takes it as its expected markup only for XML).</summary>
		public void SetContentType(string value) { }

		/// <summary>The multi-value mode and the path separator of the columns: the reader's (first value, "_").</summary>
		public void WriteInt(int mode) { if (mode != DefaultIndent) throw new CompileException("JsonStream", "Only the first value of a repeated element is kept here."); }
		public void WriteChar(char separator) { if (separator != '_') throw new CompileException("JsonStream", "The column path separator is '_'."); }

		public void SetResultHandler(IJsonReaderEvents handler) { SetItemSink(handler); }

		public void r(string charset) { SetCharset(charset); }

		public void ParseString(string text) { G(text); }

		public void ParseChars(char[] buffer, int offset, int count) { h(buffer, offset, count); }

		/// <summary>Hands on the rows read.</summary>
		public void Flush() { e(); }
	}

	internal class PathedJsonXmlWriter : JsonToXmlWriter
	{
		public PathedJsonXmlWriter(CommandArguments context) : base(context) { }
	}
}
