/*
 * Normalizes slash-separated element paths into one canonical form and tracks element nesting.
 * NormalizePath rewrites a single path, and BuildFlatMap applies it to every key of a path-to-name
 * store, sizing the result from PrimeCapacities. PathStack records, for each nesting level, how
 * many earlier siblings had the same name. Exceptions stored in Error are raised later by
 * ThrowIfError.
 */
using System;
namespace ODataProvider {
	internal class JsonPathBuilder {
		public System.Exception Error = null;
		/// <summary>
		/// A stored CompileException is rethrown as it is; any other stored exception is wrapped
		/// with its message; nothing happens while Error is null.
		/// </summary>
		public void ThrowIfError() {
			if (Error != null) {
				if (Error is CompileException) {
					throw (CompileException)Error;
				}
				throw new CompileException("JSON parsing error.", StringHelper.GetMessage(Error));
			}
		}
		/// <summary>
		/// The steps run in this order: backslashes become '/', each '*' becomes WildcardMarker, a
		/// leading '/' is added and one trailing '/' is dropped, so a\*\ reaches /a/% before the
		/// segment pass. Empty input yields "" and a lone "/" is returned unchanged.
		/// </summary>
		public static string NormalizePath(string path, bool removeFirstIndex) {
			if (path.Length <= 0) {
				return "";
			}
			path = path.Replace("\\", "/");
			path = path.Replace("*", WildcardMarker);
			if (!path.StartsWith("/")) {
				path = "/" + path;
			}
			if (path.EndsWith("/")) {
				if (path.Length == 1) {
					return path;
				}
				path = TextHelper.Substring(path, 0, path.Length - 1);
			}
			if (removeFirstIndex) {
				// This removes every "[0]" in the path, not just the first.
				path = path.Replace("[0]", "");
			}
			var parts = StringHelper.sZ(path, "/");
			path = "";
			for (var i = 0; i < parts.Length; i++) {
				// Empty pieces are skipped, so they add no '/'. When a segment has no ':', colon
				// is -1 and the whole segment is kept.
				if (!StringHelper.IsNullOrEmpty(parts[i])) {
					int colon = parts[i].IndexOf(':');
					string part = parts[i];
					// Only the last segment keeps its bracket predicate, with whitespace and
					// &quot; removed from it. Namespace prefixes before ':' are removed from every
					// segment.
					if (i == parts.Length - 1 && parts[i].IndexOf('[') > 0) {
						int bracket = parts[i].IndexOf('[');
						colon = part.IndexOf(':', 0, bracket);
						path = path + "/" + TextHelper.Substring(part, colon + 1, bracket);
						string predicate = StringHelper.jn(TextHelper.Substring(part, bracket), "\\s+|&quot;", "");
						path += predicate;
					} else {
						path = path + "/" + TextHelper.Substring(part, colon + 1, part.Length);
					}
				}
			}
			return path;
		}
		public NameValueStore BuildFlatMap(NameValueStore map, bool lowerCaseValues, bool removeFirstIndex) {
			if (map == null) {
				return new NameValueStore(1);
			} else {
				// The capacity is the first PrimeCapacities entry above twice map.e(); for example
				// 10 gives 20 and then 23. Above 400 the doubled value is used unchanged.
				int capacity = map.e() * 2;
				int i = 0;
				while (i < JsonPathBuilder.PrimeCapacities.Length) {
					if (JsonPathBuilder.PrimeCapacities[i] > capacity) {
						capacity = JsonPathBuilder.PrimeCapacities[i];
						break;
					}
					i++;
				}
				var result = new NameValueStore(capacity);
				string key;
				var keys = map.i();
				while (keys.Dn()) {
					key = (string)keys.DS();
					string value = (string)map.r(key);
					string normalized = NormalizePath(key, removeFirstIndex);
					// Only keys are normalized; values are copied unchanged unless lowerCaseValues
					// lowercases them.
					result.s(normalized, lowerCaseValues ? value.ToLower() : value);
				}
				return result;
			}
		}
		protected internal string charset = "utf-8";
		protected internal bool lowerCaseKeys = true;
		public JsonPathBuilder() : base() {
		}
		public static string WildcardMarker = "%";
		internal static int[] PrimeCapacities = new int[] { 11, 23, 31, 43, 61, 83, 101, 127, 149, 163, 181, 211, 233, 251, 271, 293, 313, 347, 373, 401 };
		/// <summary>
		/// A stack of element names in which each entry also stores its occurrence index among
		/// same-named siblings. Pushing a, popping it and pushing a again at the same depth gives
		/// that entry count 1.
		/// </summary>
		public sealed class PathStack {
			private string[] names = new string[16];
			private int[] counts = new int[16];
			private ObjectList2[] seenNames = new ObjectList2[16];
			private ObjectList2[] seenCounts = new ObjectList2[16];
			private int capacity = 16;
			private int size = 0;
			public void Push(string name) {
				string[] newNames;
				int[] newCounts;
				ObjectList2[] newSeenNames, newSeenCounts;
				int count, index;
				// When the stack is full, all four arrays double in size and keep their first size
				// entries.
				if (this.size == this.capacity) {
					this.capacity *= 2;
					newNames = new string[this.capacity];
					ArrayHelper.Copy(this.names, 0, newNames, 0, this.size);
					this.names = newNames;
					newCounts = new int[this.capacity];
					ArrayHelper.Copy(this.counts, 0, newCounts, 0, this.size);
					this.counts = newCounts;
					newSeenNames = new ObjectList2[this.capacity];
					ArrayHelper.Copy(this.seenNames, 0, newSeenNames, 0, this.size);
					this.seenNames = newSeenNames;
					newSeenCounts = new ObjectList2[this.capacity];
					ArrayHelper.Copy(this.seenCounts, 0, newSeenCounts, 0, this.size);
					this.seenCounts = newSeenCounts;
				}
				if (this.seenNames[this.size] == null) {
					this.seenNames[this.size] = new ObjectList2();
					this.seenCounts[this.size] = new ObjectList2();
				}
				count = 0;
				index = this.seenNames[this.size].IndexOf(name);
				if (index >= 0) {
					count = (int)this.seenCounts[this.size].l(index);
					count++;
					this.seenCounts[this.size][index] = count;
				} else {
					this.seenNames[this.size].Add(name);
					this.seenCounts[this.size].Add(count);
				}
				this.names[this.size] = name;
				this.counts[this.size] = count;
				this.size++;
			}

			public void Pop() {
				if (this.size <= 0) {
					return;
				}
				if (this.size < this.seenNames.Length) {
					// Dropping the sibling lists of the level below the popped entry makes a later
					// element's children count from 0 again. The popped level keeps its lists, so
					// further siblings keep counting.
					this.seenNames[this.size] = null;
					this.seenCounts[this.size] = null;
				}
				this.size--;
			}

			/// <summary>
			/// There is no check against Depth, so an index at or past it reads stale or default
			/// entries.
			/// </summary>
			public string GetName(int index) {
				return this.names[index];
			}

			public int TopCount() {
				int count;
				// -1 signals an empty stack.
				if (this.size == 0) {
					count = -1;
				} else {
					count = this.counts[this.size - 1];
				}
				return count;
			}

			public int GetCount(int index) {
				return this.counts[index];
			}

			public int Depth() {
				return size;
			}
		}
	}
}
