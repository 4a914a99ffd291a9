using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;

namespace GoogleSheets {
	/// <summary>Takes each entry a FeedClient reads, as the context's output row (the listener pushes or clears it).</summary>
	internal interface IEntryListener {
		void ProcessCellEntry(IRequestContext context);
	}

	/// <summary>Takes the response of a request in chunks as it arrives (kind 1: body bytes).</summary>
	internal interface ICallbackHandler {
		void OnDataReceived(int kind, long offset, int length, byte[] data);
	}

	/// <summary>Marks an operation that reads a response as it arrives (with ICallbackHandler).</summary>
	internal interface IResponseHandler {
	}

	/// <summary>
	/// Reads an XML feed given in pieces (B) and makes a row of each element at a repeat path
	/// ("/feed/entry"): the row names an element's descendants by the element map (a path such as
	/// "/feed/entry/link@href" to its name), else by their qualified name, attributes as
	/// "name@attribute", and lists the child names in order under "xml:repeatelementorder". Each row
	/// goes to the entry listener (n), else it is pushed; t ends the feed, q counts the rows.
	/// </summary>
	internal sealed class FeedClient {
		private readonly IRequestContext context;
		private IEntryListener listener;
		private readonly StringBuilder text = new StringBuilder();
		private readonly ObjectMap elementMap = new ObjectMap();
		private readonly ExpressionList<string> repeats = new ExpressionList<string>();
		private int rows;

		public FeedClient(IRequestContext context) { this.context = context; }

		public void n(IEntryListener listener) { this.listener = listener; }

		/// <summary>Reader options (attributes and the child order are always given).</summary>
		public void R(bool value) { }
		public void d(bool value) { }
		public void K(bool value) { }

		/// <summary>The element map and the repeat path(s) of the rows.</summary>
		public void h(ObjectMap map, string repeat, bool value) { Map(map); h(repeat); }
		public void s(ObjectMap map, ExpressionList<string> repeatPaths, bool value) { Map(map); q(repeatPaths); }
		public void h(string repeat) { if (!ErrorContext.fY(repeat)) repeats.Add(repeat.TrimEnd('/')); }
		public void q(ExpressionList<string> repeatPaths) { for (int i = 0; i < repeatPaths.GetCount(); i++) h(repeatPaths.ItemAt(i)); }
		/// <summary>The aggregate and delimited paths: their names map as the element map's do.</summary>
		public void s(ObjectMap map) { Map(map); }
		public void X(ObjectMap map) { Map(map); }
		/// <summary>The response header (the feed is read from its body alone).</summary>
		public void C(string header) { }

		public void B(string chunk) { text.Append(chunk); }
		public int q() { return rows; }

		/// <summary>Ends the feed: reads it and gives its rows.</summary>
		public void t() {
			if (text.Length == 0) return;
			XmlDocument document = new XmlDocument();
			document.XmlResolver = null;
			document.LoadXml(text.ToString());
			text.Length = 0;
			Walk(document.DocumentElement, "/" + document.DocumentElement.Name);
		}

		private void Map(ObjectMap map) {
			if (map != null) foreach (System.Collections.DictionaryEntry entry in map) elementMap[entry.Key] = entry.Value;
		}

		private void Walk(XmlElement element, string path) {
			for (int i = 0; i < repeats.GetCount(); i++) {
				if (repeats.ItemAt(i) == path) { Row(element, path); return; }
			}
			foreach (XmlNode child in element.ChildNodes) if (child is XmlElement) Walk((XmlElement)child, path + "/" + child.Name);
		}

		private void Row(XmlElement entry, string path) {
			Item row = context.GetOutputItem();
			Values(row, entry, path, entry.Name);
			foreach (XmlNode child in entry.ChildNodes) if (child is XmlElement) row.AddEntry("xml:repeatelementorder#", child.Name);
			Descendants(row, entry, path);
			rows++;
			if (listener != null) listener.ProcessCellEntry(context);
			else context.PushOutput();
		}

		private void Descendants(Item row, XmlElement parent, string path) {
			foreach (XmlNode node in parent.ChildNodes) {
				XmlElement child = node as XmlElement;
				if (child == null) continue;
				string childPath = path + "/" + child.Name;
				Values(row, child, childPath, child.Name);
				Descendants(row, child, childPath);
			}
		}

		private void Values(Item row, XmlElement element, string path, string name) {
			if (!element.HasChildNodes || element.FirstChild is XmlText || element.FirstChild is XmlCDataSection) {
				if (element.ChildNodes.Count <= 1) row.AddEntry(Name(path, name), element.InnerText);
			}
			foreach (XmlAttribute attribute in element.Attributes) {
				if (attribute.Prefix == "xmlns" || attribute.Name == "xmlns") continue;
				row.AddEntry(Name(path + "@" + attribute.Name, name + "@" + attribute.Name), attribute.Value);
			}
		}

		private string Name(string path, string name) {
			object mapped = elementMap[path];
			return mapped == null ? name : Convert.ToString(mapped, CultureInfo.InvariantCulture);
		}
	}
}
