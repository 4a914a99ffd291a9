using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Web.Script.Serialization;

namespace GoogleSheets {
	/// <summary>
	/// A JSON document walked through a current value (the task and activity operations): J (SetPath)
	/// takes a path from /json (the document) or from the current value ("./name", ".."), a step a
	/// member name or [n] (the n-th item of an array, from 1); k (GetChildCount), g (GetChildName)
	/// and h (GetChildValue) give the members or items of the current value, E its own value. Text
	/// values come unquoted; objects and arrays as JSON.
	/// </summary>
	internal sealed class JsonReader {
		private object root;
		private object current;
		private readonly List<object> trail = new List<object>();

		public void m(bool buildDom) { }
		public void Reset(bool buildDom) { m(buildDom); }

		/// <summary>A setting (CacheContent, ReturnRawString): the document is always kept and text is given unquoted.</summary>
		public string F(string setting) { return ""; }
		public string SetConfig(string setting) { return F(setting); }

		/// <summary>Reads the document; throws JsonException when it is no JSON.</summary>
		public void m(string text) {
			try {
				root = new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(text);
			} catch (ArgumentException e) {
				throw new JsonException(e.Message);
			}
			current = root;
			trail.Clear();
		}
		public void Load(string text) { m(text); }

		public void J(string path) {
			object node = current;
			List<object> nodes = new List<object>(trail);
			string[] steps = (path ?? "").Split('/');
			int first = 0;
			if (path.StartsWith("/")) {
				if (steps.Length < 2 || steps[1] != "json") throw new JsonException("The path " + path + " does not start at /json.");
				node = root;
				nodes.Clear();
				first = 2;
			}
			for (int i = first; i < steps.Length; i++) {
				string step = steps[i];
				if (step.Length == 0 || step == ".") continue;
				if (step == "..") {
					if (nodes.Count > 0) { node = nodes[nodes.Count - 1]; nodes.RemoveAt(nodes.Count - 1); }
					continue;
				}
				nodes.Add(node);
				node = Child(node, step, path);
			}
			current = node;
			trail.Clear();
			trail.AddRange(nodes);
		}
		public void SetPath(string path) { J(path); }

		public int k() { return Members(current).Count; }
		public int GetChildCount() { return k(); }
		public string g(int index) { return Members(current)[index].Key; }
		public string GetChildName(int index) { return g(index); }
		public string h(int index) { return Text(Members(current)[index].Value); }
		public string GetChildValue(int index) { return h(index); }
		public string E() { return Text(current); }

		private static object Child(object node, string step, string path) {
			IDictionary<string, object> map = node as IDictionary<string, object>;
			if (step.StartsWith("[") && step.EndsWith("]")) {
				object[] items = node as object[];
				int n;
				if (items == null || !int.TryParse(step.Substring(1, step.Length - 2), NumberStyles.Integer, CultureInfo.InvariantCulture, out n) || n < 1 || n > items.Length)
					throw new JsonException("The path " + path + " names no item.");
				return items[n - 1];
			}
			object value;
			if (map == null || !map.TryGetValue(step, out value)) throw new JsonException("The path " + path + " names no value.");
			return value;
		}

		internal static List<KeyValuePair<string, object>> Members(object node) {
			List<KeyValuePair<string, object>> members = new List<KeyValuePair<string, object>>();
			IDictionary<string, object> map = node as IDictionary<string, object>;
			if (map != null) foreach (KeyValuePair<string, object> member in map) members.Add(member);
			object[] items = node as object[];
			if (items != null) for (int i = 0; i < items.Length; i++) members.Add(new KeyValuePair<string, object>("[" + (i + 1) + "]", items[i]));
			return members;
		}

		private static string Text(object value) {
			if (value == null) return null;
			if (value is string) return (string)value;
			if (value is bool) return (bool)value ? "true" : "false";
			if (value is IDictionary || value is object[]) return new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(value);
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}
	}

	/// <summary>A JSON document or path that does not read.</summary>
	internal sealed class JsonException : Exception {
		public JsonException(string message) : base(message) { }
	}
}

namespace GoogleSheets {
	/// <summary>
	/// The base of the Google+ operations of the other version (activities, comments, people): the
	/// service URL (p, BaseUrl) and the JSON reader of the response (h; Json is its other name).
	/// </summary>
	internal class GooglePlusServiceBase : GoogleServiceBase {
		public static string p = "https://www.googleapis.com/plus/v1/";
		public static string BaseUrl = p;
		protected internal JsonReader h = new JsonReader();
		protected internal JsonReader Json { get { return h; } set { h = value; } }

		/// <summary>The text at a path of the response (GetJsonValue), empty when there is none.</summary>
		protected internal string C(string path) {
			try { h.J(path); return h.E() ?? ""; } catch (JsonException) { return ""; }
		}
		protected internal string GetJsonValue(string path) { return C(path); }

		/// <summary>Throws the error of a failed request (HandleError): the message of its JSON error body when it has one.</summary>
		protected internal void q(Exception e) {
			JsonReader error = new JsonReader();
			try {
				error.m(e.Message.Trim());
				error.J("/json/error/message");
			} catch (JsonException) {
				throw new ParameterMissingException(e);
			}
			throw new ParameterMissingException(error.E());
		}
		protected internal void HandleError(Exception e) { q(e); }
	}
}
