/*
 * Shared reader state and helpers. PathStack tracks open element names with zero-based counts of
 * same-named siblings. Error holds a callback failure until ThrowIfError reports it. ToPath and
 * BuildNodeTable turn user paths into the slash-rooted form the flatteners compare against.
 */
using System;

namespace FacebookConnector
{
	internal partial class XmlReaderBase
	{
		public sealed partial class PathStack
		{
			/// <summary>
			/// Parallel per-depth arrays; the sibling lists at depth d hold the names and counts
			/// seen among children of the element at depth d-1.
			/// </summary>
			private string[] names = new string[16];
			private int[] counts = new int[16];
			private ObjectList[] siblingNames = new ObjectList[16];
			private ObjectList[] siblingCounts = new ObjectList[16];
			private int capacity = 16;
			private int depth = 0;
			public void  Push(string name)
			{
				string[] newNames;
				int[] newCounts;
				ObjectList[] newSiblingNames;
				ObjectList[] newSiblingCounts;
				int count, index;

				// All four arrays double together so their indexes stay aligned.
				if (depth == capacity)
				{
					capacity *= 2;
					newNames = new string[capacity];
					Clock.Copy(this.names, 0, newNames, 0, depth);
					this.names = newNames;
					newCounts = new int[capacity];
					Clock.Copy(counts, 0, newCounts, 0, depth);
					counts = newCounts;
					newSiblingNames = new ObjectList[capacity];
					Clock.Copy(siblingNames, 0, newSiblingNames, 0, depth);
					siblingNames = newSiblingNames;
					newSiblingCounts = new ObjectList[capacity];
					Clock.Copy(siblingCounts, 0, newSiblingCounts, 0, depth);
					siblingCounts = newSiblingCounts;
				}
				if (siblingNames[depth] == null)
				{
					siblingNames[depth] = new ObjectList();
					siblingCounts[depth] = new ObjectList();
				}
				// The zero-based count of earlier siblings with this name: three <item> children
				// pushed and popped in turn get 0, 1 and 2.
				count = 0;
				index = siblingNames[depth].IndexOf(name);
				if (index >= 0)
				{
					count = (int) siblingCounts[depth].V(index);
					count++;
					siblingCounts[depth][index] = (System.Object) count;
				}
				else
				{
					siblingNames[depth].Add(name);
					siblingCounts[depth].Add(count);
				}
				this.names[depth] = name;
				counts[depth] = count;
				depth += 1;
			}
			public void  Pop()
			{
				if (depth <= 0)
				{
					return ;
				}
				// Drops the sibling tables of the popped element's children, so the next element
				// at this level counts its own children from 0. The popped element's own level
				// keeps counting. The bound check covers depth equal to capacity.
				if (depth < siblingNames.Length)
				{
					siblingNames[depth] = null;
					siblingCounts[depth] = null;
				}
				depth -= 1;
			}
			public string GetName(int index)
			{
				string name = this.names[index];
				return name;
			}
			/// <summary>
			/// Count of the innermost open element, or -1 when none is open.
			/// </summary>
			public int PeekCount()
			{
				int count;
				if (depth == 0)
				{
					count = - 1;
				}
				else
				{
					count = counts[depth - 1];
				}
				return count;
			}
			public int GetCount(int index)
			{
				int count = counts[index];
				return count;
			}
			public int Size()
			{
				int size = depth;
				return size;
			}
		}
		public System.Exception Error;
		public void  ThrowIfError()
		{
			if (this.Error != null)
			{
				// A FilterException is rethrown as is; any other exception is wrapped in a new
				// one.
				if (this.Error is FilterException)
				{
					throw (FilterException) this.Error;
				}
				else
				{
					throw new FilterException("JSON parsing error.", Strings.LT(this.Error));
				}
			}
		}
		
		protected internal string Encoding = "utf-8";
		public static string WildcardChar = "%";
		protected internal bool PreserveWhitespace = true;
		public static string ToPath(string path, bool dropZeroIndex)
		{
			System.String result;
			if (path.Length > 0)
			{
				// convert wildcards into % for the xpath functionality
				path = path.Replace("\\", "/");
				path = path.Replace("*", WildcardChar);
				// switch to xpath format
				if (!path.StartsWith("/"))
				{
					path = "/" + path;
				}
				// drop the / off the end of the path
				if (path.EndsWith("/"))
				{
					if (path.Length == 1)
					{
						return path;
					}
					path = path.Substring(0, (System.Math.Min(path.Length, (path.Length - 1) - 0)) - 0);
				}
				if (dropZeroIndex)
				{
					path = path.Replace("[0]", "");
				}
				System.String[] segments;
				System.Int32 index;
				System.Int32 colon;
				System.String segment;
				System.Int32 bracket;
				System.String predicate;
				// Each non-empty segment keeps the text after its first colon. In a bracketed last
				// segment only a colon before the bracket counts, and the predicate is appended
				// after Strings.DS.
				segments = Strings.Lp(path, "/");
				path = "";
				index = 0;
				while (index < segments.Length)
				{
					if (!Strings.IsNullOrEmpty(segments[index]))
					{
						colon = segments[index].IndexOf(':');
						segment = segments[index];
						if (index == segments.Length - 1 && segments[index].IndexOf('[') > 0)
						{
							bracket = segments[index].IndexOf('[');
							colon = segment.IndexOf(':', 0, bracket);
							path = path + "/" + (segment.Length <= colon + 1 || bracket <= colon ? "" : segment.Substring(colon + 1, (System.Math.Min(segment.Length, bracket)) - (colon + 1)));
							predicate = Strings.DS(StringHelper.V(segment, bracket), "\\s+|&quot;", "");
							path += predicate;
						}
						else
						{
							path = path + "/" + (segment.Length <= colon + 1 ? "" : segment.Substring(colon + 1, (System.Math.Min(segment.Length, segment.Length + 1)) - (colon + 1)));
						}
					}
					index += 1;
				}
				result = path;
			}
			else
			{
				result = "";
			}
			return result;
		}
		/// <summary>
		/// Sizes the new table to the first listed prime above twice paths.G(), so 7 gives 14 and
		/// then 23; past 401 the doubled value stays. Keys pass through ToPath, and values are
		/// lowercased when lowerCase is set. A null input yields a table of size 1.
		/// </summary>
		public NameValueTable BuildNodeTable(NameValueTable paths, bool lowerCase, bool dropZeroIndex)
		{
			int size, index;
			NameValueTable table;
			KeyCursor cursor;
			System.String key, value, path;
			NameValueTable result;
			if (paths == null)
			{
				result = new NameValueTable(1);
			}
			else
			{
				size = paths.G() * 2;
				index = 0;
				while (index < PrimeSizes.Length)
				{
					if (PrimeSizes[index] > size)
					{
						size = PrimeSizes[index];
						break;
					}
					index++;
				}
				table = new NameValueTable(size);
				cursor = paths.y();
				while (cursor.wD())
				{
					key = (System.String) cursor.wf();
					value = (System.String) paths.M(key);
					path = ToPath(key, dropZeroIndex);
					table.O(path, lowerCase?value.ToLower():value);
				}
				result = table;
			}
			return result;
		}
		internal static int[] PrimeSizes = new int[]{11, 23, 31, 43, 61, 83, 101, 127, 149, 163, 181, 211, 233, 251, 271, 293, 313, 347, 373, 401};
	}
} // namespace FacebookConnector
