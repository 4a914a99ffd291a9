/*
 * Extends the flattener with RepeatPathBuffer, a second path that puts a sibling index after a
 * repeated element inside the current row, so Paths keys like "/r/item[1]/name" reach later
 * occurrences. ReadFlattened keeps "[0]" in keys and sets flags that decide which indexed lookups
 * WriteValue and WriteLeaf try before using the base lookups on the plain PathBuffer. The repeat
 * path is pushed after base start handling, only while Writer.d() is true, and popped after base
 * end handling.
 */
using System;

namespace FacebookConnector
{
	internal class XmlRepeatFlattener:XmlFlattener
	{
		/// <summary>
		/// Set when a key without its attribute part holds a bracket past index 0.
		/// </summary>
		protected internal bool HasRepeatedPaths;
		/// <summary>
		/// Set when a key's "[0]" lies before its last three characters; IndexOf gives -1 when
		/// absent, which also passes.
		/// </summary>
		protected internal bool HasIndexedRoot;
		/// <summary>
		/// Set when a key without its attribute part ends with "]", enabling lookups with the
		/// current count appended.
		/// </summary>
		protected internal bool HasTrailingRepeat;
		protected internal TextBuilder RepeatPathBuffer;
		private int[] repeatOffsets;
		private int repeatDepth;
		protected internal SqlParserCache<string, string> PathMap;
		/// <summary>
		/// PathBuffer before base.WriteStartElement, that is, the parent's path.
		/// </summary>
		protected internal System.String ParentPath;
		/// <summary>
		/// False during base.WriteStartElement so the override writes no attributes before
		/// RepeatPathBuffer holds the new element.
		/// </summary>
		private bool attributesReady;
		public override void  ReadFlattened(NameValueTable paths)
		{
			PrepareFlatten(paths, false);
			if (HasPaths)
			{
				KeyCursor cursor = Paths.y();
				System.String path, attribute;
				System.Int32 at;
				System.String plainPath;
				while (cursor.wD())
				{
					path = (System.String) cursor.wf();
					attribute = "";
					at = path.IndexOf('@');
					if (at > 0)
					{
						attribute = path.Substring(at);
						path = path.Substring(0, (System.Math.Min(path.Length, at - 0)) - 0);
					}
					if (!HasTrailingRepeat && path.EndsWith("]"))
					{
						HasTrailingRepeat = true;
					}
					if (path.IndexOf('[') > 0)
					{
						HasRepeatedPaths = true;
						if (path.IndexOf("[0]") < path.Length - 3)
						{
							HasIndexedRoot = true;
							plainPath = Strings.Dg(path, "[0]", "");
							
							if (path.EndsWith("[0]"))
							{
								path = path.Substring(0, (System.Math.Min(path.Length, path.Length - 3)) - 0);
							}
							this.PathMap.k(plainPath + attribute, path + attribute);
						}
					}
				}
			}
		}
		
		/// <summary>
		/// If Writer.G() is "/r", the first &lt;item&gt; resets the repeat path to "/r/item". A
		/// &lt;name&gt; in the second item (count 1), whose parent is already a container, appends
		/// "[1]/name"; one in the first item appends "/name".
		/// </summary>
		public override void  WriteStartElement(System.String namespaceUri, System.String name, System.String localName, bool isEmpty)
		{
			if (Error != null)
			{
				return ;
			}
			this.attributesReady = false;
			ParentPath = PathBuffer.ToString();
			base.WriteStartElement(namespaceUri, name, localName, isEmpty);
			if (!this.Writer.d())
			{
				return ;
			}
			try
			{
				// At or below the length of Writer.G() the repeat path restarts from the full
				// PathBuffer.
				if (RepeatPathBuffer.W() > this.Writer.G().Length)
				{
					// Uses the parent's count (stack entry Size-2), only above 0 and when the
					// parent lies deeper than Writer.G() and holds text or children.
					if (ElementStack.GetCount(ElementStack.Size() - 2) > 0 && ParentPath.Length > this.Writer.G().Length && (PendingText != null || EmittedPaths.ContainsKey(ParentPath)))
					{
						System.Object[] parts = new System.Object[4];
						parts[0] = "[";
						parts[1] = ElementStack.GetCount(ElementStack.Size() - 2);
						parts[2] = "]/";
						parts[3] = ElementName;
						PushRepeatPath(System.String.Concat(parts));
					}
					else
					{
						PushRepeatPath("/" + ElementName);
					}
				}
				else
				{
					this.repeatDepth = - 1;
					RepeatPathBuffer.C(0);
					PushRepeatPath(PathBuffer.ToString());
				}
				this.attributesReady = true;
				this.WriteRepeatPaths();
			}
			catch (System.Exception ex)
			{
				this.Error = ex;
			}
		}
		
		public override void  WriteEndElement(System.String namespaceUri, System.String name, System.String localName, bool isEmpty)
		{
			if (Error != null)
			{
				return ;
			}
			try
			{
				base.WriteEndElement(namespaceUri, name, localName, isEmpty);
				PopRepeatPath();
			}
			catch (System.Exception ex)
			{
				this.Error = ex;
			}
		}
		
		/// <summary>
		/// While Writer.d() is true, attributes go out only once attributesReady is set, with
		/// "[count]" before '@' when the element repeats and is a container.
		/// </summary>
		protected internal override void  WriteRepeatPaths()
		{
			if (!this.Writer.d())
			{
				base.WriteRepeatPaths();
			}
			else
			{
				if (this.attributesReady)
				{
					System.Int32 count = TextParser.GetSecondCount();
					System.Int32 index = 0;
					for (; index < count; index++)
					{
						System.String path;
						if (ElementStack.PeekCount() > 0 && PathBuffer.W() > this.Writer.G().Length && EmittedPaths.ContainsKey(PathBuffer.ToString()))
						{
							System.Object[] parts = new System.Object[5];
							parts[0] = RepeatPathBuffer.ToString();
							parts[1] = "[";
							parts[2] = ElementStack.PeekCount();
							parts[3] = "]@";
							parts[4] = TextParser.GetSecondNameAt(index);
							path = System.String.Concat(parts);
						}
						else
						{
							path = RepeatPathBuffer.ToString() + "@" + TextParser.GetSecondNameAt(index);
						}
						this.WriteLeaf(path, TextParser.GetSecondNameAt(index), TextParser.GetSecondPathAt(index));
					}
				}
			}
		}
		
		protected internal override void  WriteElementValue(System.String name)
		{
			WriteValue(name, false);
		}
		
		/// <summary>
		/// Tries the repeat path (mapped through PathMap when HasIndexedRoot), then "path[count]"
		/// for trailing-repeat keys. A direct hit on a bracketed path also lets the base write the
		/// plain column; the final base call with skipRows set avoids aggregating twice.
		/// </summary>
		protected internal override void  WriteValue(System.String name, System.Boolean skipRows)
		{
			System.String path = RepeatPathBuffer.ToString();
			if (HasIndexedRoot && this.PathMap.ContainsKey(path))
			{
				path = (System.String) this.PathMap.H(path);
			}
			if (HasTrailingRepeat)
			{
				System.Object[] parts = new System.Object[4];
				parts[0] = path;
				parts[1] = "[";
				parts[2] = ElementStack.PeekCount();
				parts[3] = "]";
				System.String indexedPath = System.String.Concat(parts);
				if (Paths.ContainsKey(indexedPath))
				{
					this.Writer.M(indexedPath, (System.String) Paths.M(indexedPath), this.SuppressText ? null : TextBuffer.ToString());
				}
			}
			if (skipRows)
			{
				return ;
			}
			if (HasRepeatedPaths)
			{
				if (Paths.ContainsKey(path))
				{
					this.Writer.M(path, (System.String) Paths.M(path), this.SuppressText ? null : TextBuffer.ToString());
					if (path.IndexOf('[') > 0)
					{
						base.WriteValue(name, true);
					}
					return ;
				}
			}
			if (IsAggregating && this.Writer.d())
			{
				if (WildcardsEnabled && PathBuffer.O(XmlReaderBase.WildcardChar) > 0)
				{
					base.WriteValue(name, false);
					return ;
				}
				if (HasPaths && Paths.ContainsKey(path))
				{
					base.WriteValue(name, false);
					return ;
				}
				this.Writer.P(path, this.SuppressText ? null : TextBuffer.ToString());
			}
			base.WriteValue(name, true);
		}
		
		protected internal override void  WriteLeaf(System.String path, System.String name, System.String value)
		{
			System.String indexedPath;
			if (HasIndexedRoot && this.PathMap.ContainsKey(path))
			{
				path = (System.String) this.PathMap.H(path);
			}
			if (HasTrailingRepeat)
			{
				System.Object[] parts = new System.Object[5];
				parts[0] = path.Substring(0, (System.Math.Min(path.Length, path.LastIndexOf('@'))) - 0);
				parts[1] = "[";
				parts[2] = ElementStack.PeekCount();
				parts[3] = "]@";
				parts[4] = name;
				indexedPath = System.String.Concat(parts);
				if (Paths.ContainsKey(indexedPath))
				{
					this.Writer.M(indexedPath, (System.String) Paths.M(indexedPath), value);
				}
			}
			if (HasRepeatedPaths)
			{
				if (Paths.ContainsKey(path))
				{
					this.Writer.M(path, (System.String) Paths.M(path), value);
					if (path.IndexOf("[") > 0)
					{
						base.WriteLeafOrAttribute(PathBuffer.ToString() + "@" + name, name, value, true);
					}
					return ;
				}
			}
			if (IsAggregating && this.Writer.d())
			{
				this.Writer.P(path, value);
			}
			else if (HasPaths)
			{
				base.WriteLeafOrAttribute(PathBuffer.ToString() + "@" + name, name, value, true);
			}
		}
		/// <summary>
		/// Mirror PushPath and PopPath; popping at repeatDepth -1 does nothing.
		/// </summary>
		private void  PushRepeatPath(System.String segment)
		{
			this.repeatDepth += 1;
			repeatOffsets[this.repeatDepth] = RepeatPathBuffer.W();
			RepeatPathBuffer.Append(segment);
		}
		private void  PopRepeatPath()
		{
			if (this.repeatDepth < 0)
			{
				return ;
			}
			RepeatPathBuffer.C(repeatOffsets[this.repeatDepth]);
			this.repeatDepth -= 1;
		}
	}
} // namespace FacebookConnector
