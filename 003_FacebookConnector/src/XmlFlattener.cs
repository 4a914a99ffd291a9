/*
 * Turns a stream of XML start-tag, text and end-tag callbacks into flat rows of named columns. The
 * current element path is kept as a string in PathBuffer. pathOffsets records where each segment
 * starts so that an end tag can cut the path back, and ElementStack holds the same names with
 * sibling counts. On a start tag the path is checked against the leaf and wildcard paths, which
 * can lead to FlushPages and Writer.Begin. On an end tag the collected text goes to the column
 * that Paths maps the path to. A failure is stored in Error, every later callback returns at once,
 * and FinishDocument rethrows it.
 */
using System;

namespace FacebookConnector
{
	internal partial class XmlFlattener:XmlReaderBase, WriterBase
	{
		/// <summary>
		/// Maps each normalised path key to its column name; filled by PrepareFlatten.
		/// </summary>
		protected internal NameValueTable Paths;
		protected internal bool IsAggregating;
		/// <summary>
		/// Exact paths at which a start tag flushes finished rows and calls Writer.Begin; holds
		/// only "/" when no paths are given.
		/// </summary>
		protected internal ObjectList Leaves;
		/// <summary>
		/// Paths with WildcardChar after the first character; an element matching one gets the
		/// pattern itself as its buffered path.
		/// </summary>
		protected internal ObjectList Wildcards;
		protected internal bool NeedsRepeatFlush;
		private bool keepWhitespace;
		private bool includeRepeatPath;
		protected internal System.String RootName;
		protected internal System.String LastPath;
		protected internal XmlReaderBase.PathStack ElementStack;
		protected internal WriteFlags Writer;
		protected internal TextBuilder TextBuffer;
		/// <summary>
		/// Text a parent gathered before a child's start tag, put back when that child ends, so
		/// &lt;a&gt;hi&lt;b&gt;x&lt;/b&gt;&lt;/a&gt; still writes "hi" for /a.
		/// </summary>
		protected internal System.String PendingText;
		/// <summary>
		/// Set for self-closing elements so their column receives null rather than the buffer text.
		/// </summary>
		protected internal bool SuppressText;
		protected internal TextBuilder PathBuffer;
		/// <summary>
		/// PathBuffer lengths taken before each PushPath; pathDepth is the top index and -1 means
		/// empty.
		/// </summary>
		private int[] pathOffsets;
		private int pathDepth;
		protected internal bool HasPaths;
		protected internal bool WildcardsEnabled;
		protected internal bool HasAttributePaths;
		protected internal NameValueTable AttributePaths;
		/// <summary>
		/// Cache of FindWildcardPath hits; misses are not stored and are searched again.
		/// </summary>
		protected internal NameValueTable ResolvedPaths;
		/// <summary>
		/// Parent paths seen at a child start tag with no pending text; such containers write no
		/// value at their end tag.
		/// </summary>
		protected internal NameValueTable EmittedPaths;
		/// <summary>
		/// True when "/" is a leaf, so the document root opens the row.
		/// </summary>
		protected internal bool PendingRepeat;
		protected internal System.String CachedText;
		protected internal bool PageProviderReady;
		protected internal IRequestContext Context;
		protected internal XmlParserWrapper TextParser;
		protected internal OutputSink Sink;
		protected internal System.String CurrentPath;
		protected internal System.String RepeatSuffix;
		protected internal System.String ElementName;
		public static int DefaultFlags = WriteFlags.all;
		public static int DefaultOptions = WriteFlags.X;
		/// <summary>
		/// Sets up TextParser with this object as its handler and sorts each requested path, after
		/// ToPath, into Wildcards or Leaves. It then empties the path stack, leaving room for 64
		/// levels.
		/// </summary>
		public virtual void  InitializeWriter(ItemList<string> paths)
		{
			TextParser = new XmlParserWrapper(this);
			TextParser.SetRecursive(false);
			TextParser.SetSecondFlag(false);
			TextParser.Normalize("CacheContent=False");
			TextParser.Normalize("Charset=" + base.Encoding);
			TextParser.Normalize("StringProcessingOptions=1");
			TextParser.Normalize("DisableEvalEntityEvent=True");
			TextParser.Normalize("PreserveWhitespace=" + System.Convert.ToString(keepWhitespace));
			System.String path, xpath;
			if (paths.H() == 0)
			{
				Leaves.Add("/");
				PendingRepeat = true;
			}
			else
			{
				RecordEnumerator<string> enumerator = paths.P();
				try
				{
					while (enumerator.MoveNext())
					{
						path = enumerator.Current;
						xpath = XmlReaderBase.ToPath(path, true);
						// Index 0 is the leading slash, so only a wildcard at a later position
						// counts.
						if (xpath.IndexOf(XmlReaderBase.WildcardChar) > 0)
						{
							Wildcards.Add(xpath);
						}
						else
						{
							Leaves.Add(xpath);
							// Only "/" has length one after ToPath, marking the root as a repeat
							// path.
							if (xpath.Length == 1)
							{
								PendingRepeat = true;
							}
						}
					}
				}
				finally
				{
					if (enumerator != null)
						((System.IDisposable) enumerator).Dispose();
				}
			}
			this.Writer.I();
			PathBuffer.C(0);
			pathOffsets = new int[64];
			this.pathDepth = - 1;
			HasPaths = Paths != null && Paths.G() > 0;
			WildcardsEnabled = Wildcards != null && Wildcards.b() > 0;
		}
		
		/// <summary>
		/// Closes any row still reported by Writer.d() or Writer.q() and flushes it, then rethrows
		/// an error stored during the callbacks.
		/// </summary>
		public virtual void  FinishDocument()
		{
			if (this.Writer.d() || this.Writer.q())
			{
				this.Writer.End();
				FlushPages();
			}
			this.Writer.I();
			ThrowIfError();
		}
		
		/// <summary>
		/// Map flattening and aggregation are not offered here; these members always throw
		/// FilterException.
		/// </summary>
		public virtual CountingMap<string, string> ReadFlatNodes()
		{
			throw new FilterException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}
		
		public virtual CountingMap<string, string> ReadFlatPairs()
		{
			throw new FilterException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}
		public virtual void  ReadFlattened(NameValueTable paths)
		{
			PrepareFlatten(paths, true);
		}
		
		protected internal void  PrepareFlatten(NameValueTable paths, bool dropZeroIndex)
		{
			
			Paths = BuildNodeTable(paths, PreserveWhitespace, dropZeroIndex);
			HasPaths = paths != null && paths.G() > 0;
			if (HasPaths)
			{
				KeyCursor cursor = Paths.y();
				System.String path;
				System.Int32 slash, attribute;
				while (cursor.wD())
				{
					path = (System.String) cursor.wf();
					// Only keys whose "[@" lies after the last slash at a non-zero offset are
					// recorded, cut at slash plus that offset.
					if (path.Contains("[@"))
					{
						slash = path.LastIndexOf('/');
						attribute = StringHelper.V(path, slash).IndexOf("[@");
						if (attribute > 0)
						{
							HasAttributePaths = true;
							if (AttributePaths == null)
							{
								AttributePaths = new NameValueTable();
							}
							AttributePaths.O(path.Substring(0, (System.Math.Min(path.Length, slash + attribute)) - 0), "");
						}
					}
				}
			}
		}
		
		public virtual void  BeginAggregate(bool enabled)
		{
			throw new FilterException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}
		
		public virtual void  EndAggregate(NameValueTable paths)
		{
			throw new FilterException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}
		
		public virtual void  WriteText(System.String text)
		{
			if (Error != null)
			{
				return ;
			}
			try
			{
				this.TextBuffer.Append(text);
			}
			catch (System.Exception ex)
			{
				Error = ex;
			}
		}
		
		/// <summary>
		/// Order matters. Parent text is parked in PendingText, the local name is pushed and the
		/// parent is marked as a container. The path is then extended before the wildcard and leaf
		/// checks, which may flush rows and begin a new path.
		/// </summary>
		public virtual void  WriteStartElement(System.String namespaceUri, System.String name, System.String localName, bool isEmpty)
		{
			int colon;

			if (Error != null)
			{
				return ;
			}
			if (this.TextBuffer.W() > 0)
			{
				PendingText = this.TextBuffer.ToString();
				this.TextBuffer.C(0);
				this.SuppressText = false;
			}
			this.SuppressText = isEmpty;
			try
			{
				// Grow before PushPath increments pathDepth, or the new offset would land past the
				// array end.
				if (this.pathDepth == pathOffsets.Length - 1)
				{
					GrowPathOffsets();
				}
				colon = name.IndexOf(':');
				if (colon > 0)
				{
					ElementName = name.Substring(colon + 1);
				}
				else
				{
					ElementName = name;
				}
				ElementStack.Push(ElementName);
				
				System.String path = null;
				// Only a parent with no text before this child counts as a container; with
				// PendingText set, an empty child removes the parent instead.
				if (PendingText == null)
				{
					CurrentPath = PathBuffer.ToString();
					if (!EmittedPaths.Contains(CurrentPath))
					{
						EmittedPaths.O(CurrentPath, "");
					}
					// When the buffered path is the trailing-wildcard pattern, RepeatSuffix
					// replaces the final WildcardChar, so "/list/%" also marks "/list/item" as a
					// container.
					if (WildcardsEnabled && this.Writer.G().Equals(CurrentPath) && CurrentPath.EndsWith("/" + XmlReaderBase.WildcardChar))
					{
						path = CurrentPath.Substring(0, (System.Math.Min(CurrentPath.Length, (CurrentPath.Length - 1) - 0))) + RepeatSuffix;
						EmittedPaths.O(path, "");
					}
				}
				else if (isEmpty && EmittedPaths.ContainsKey(PathBuffer.ToString()))
				{
					EmittedPaths.Remove(PathBuffer.ToString());
				}
				// PathBuffer is empty only for the document root, so this begins the "/" row once.
				if (PendingRepeat && !this.Writer.d() && PathBuffer.W() == 0)
				{
					this.Writer.Begin("/");
				}
				PushPath("/" + ElementName);
				path = PathBuffer.ToString();
				if (WildcardsEnabled)
				{
					System.String wildcardPath = this.FindWildcardPath(path);
					if (!Strings.IsNullOrEmpty(wildcardPath))
					{
						if (!this.Writer.G().Equals(wildcardPath))
						{
							FlushPages();
							this.Writer.Begin(wildcardPath);
							// Adds the concrete path built from every ElementStack name and the
							// pattern passed through Strings.Dg.
							if (includeRepeatPath)
							{
								TextBuilder repeatPath = new TextBuilder();
								int index;
								for (index = 0; index < ElementStack.Size(); index++)
								{
									repeatPath.Append("/").Append(ElementStack.GetName(index));
								}
								this.Writer.M(wildcardPath + "[_repeatpath]", "_repeatpath", repeatPath.ToString());
								this.Writer.M(wildcardPath + "[_wildcardrepeatpath]", "_wildcardrepeatpath", Strings.Dg(wildcardPath, "%", "*"));
							}
							// PathBuffer becomes the pattern so descendants match Paths keys
							// written with wildcards. Offsets are rebuilt from its slashes: "/a/%"
							// gives 0 and 2 at depth 1, so PopPath cuts back to "/a" and then to
							// "".
							PathBuffer.C(0);
							PathBuffer.Append(wildcardPath);
							int slash;
							slash = - 1;
							this.pathDepth = - 1;
							do 
							{
								slash += 1;
								slash = wildcardPath.IndexOf('/', slash);
								if (slash >= 0)
								{
									this.pathDepth += 1;
									pathOffsets[this.pathDepth] = slash;
								}
							}
							while (slash >= 0);
							RepeatSuffix = ElementName;
						}
					}
				}
				
				// An exact leaf match always flushes finished rows first.
				if (Leaves.Contains(path))
				{
					FlushPages();
					if (includeRepeatPath && !this.Writer.G().Equals(path))
					{
						this.Writer.Begin(path);
						this.Writer.M(path + "[_repeatpath]", "_repeatpath", path);
					}
					else
					{
						this.Writer.Begin(path);
					}
				}
				if (this.NeedsRepeatFlush)
				{
					this.WriteRepeatPaths();
				}
			}
			catch (System.Exception ex)
			{
				this.Error = ex;
			}
		}
		
		/// <summary>
		/// Writes the value unless the path is a container, closes the row when the path equals
		/// Writer.G() while Writer.d() is true, restores parent text and pops both stacks.
		/// </summary>
		public virtual void  WriteEndElement(System.String namespaceUri, System.String name, System.String localName, bool isEmpty)
		{
			System.String path;
			System.Boolean written;
			System.Exception failure;

			if (Error != null)
			{
				return ;
			}
			if (name.IndexOf(':') > 0)
			{
				ElementName = name.Substring(name.IndexOf(':') + 1);
			}
			else
			{
				ElementName = name;
			}
			path = PathBuffer.ToString();
			written = false;
			if (this.Writer.d() && path.Equals(this.Writer.G()))
			{
				try
				{
					if (!EmittedPaths.ContainsKey(path))
					{
						WriteElementValue(ElementName);
					}
					this.Writer.End();
					written = true;
				}
				catch (System.Exception ex)
				{
					failure = ex;
					Error = failure;
				}
			}
			// Depth 0 means the root is closing; rows are flushed unless the root is the open "/"
			// row, which writes its value instead.
			if (this.pathDepth == 0)
			{
				try
				{
					if (PendingRepeat && this.Writer.d())
					{
						WriteElementValue(ElementName);
					}
					else
					{
						FlushPages();
					}
					this.SuppressText = false;
					this.TextBuffer.C(0);
					ElementStack.Pop();
					PopPath();
					return ;
				}
				catch (System.Exception ex)
				{
					failure = ex;
					Error = failure;
				}
			}
			else if (WildcardsEnabled && path.EndsWith("/" + XmlReaderBase.WildcardChar))
			{
				if (EmittedPaths.ContainsKey(path.Substring(0, (System.Math.Min(path.Length, (path.Length - 1) - 0))) + ElementName))
				{
					ElementStack.Pop();
					PopPath();
					return ;
				}
			}
			else if (EmittedPaths.ContainsKey(path))
			{
				ElementStack.Pop();
				PopPath();
				return ;
			}
			try
			{
				if (!written)
				{
					WriteElementValue(ElementName);
				}
			}
			catch (System.Exception ex)
			{
				failure = ex;
				Error = failure;
			}
			// Cleared for the next sibling; the parent's earlier text is restored so it is still
			// written when the parent ends.
			this.SuppressText = false;
			this.TextBuffer.C(0);
			if (PendingText != null)
			{
				this.TextBuffer.Append(PendingText);
				PendingText = null;
			}
			ElementStack.Pop();
			PopPath();
		}
		public void WriteRaw(System.String name, System.String text)
		{
			if (Error != null)
			{
				return ;
			}
			this.TextBuffer.Append(text);
		}

		/// <summary>
		/// Comments, whitespace, entities, processing instructions and declarations add nothing;
		/// these handlers do nothing.
		/// </summary>
		public void OnComment(System.String text)
		{
		}

		public void OnWhitespace(int kind, System.String text)
		{
		}

		public void OnEntityReference(System.String name, System.String[] values)
		{
		}

		public void OnProcessingInstruction(System.String text)
		{
		}

		public void OnDocType(System.String text)
		{
		}

		public void OnEvdeFen(System.String text)
		{
		}

		public void OnEntityDeclaration(System.String name, System.String value)
		{
		}

		public void OnXmlDeclaration(System.String text)
		{
		}
		
		protected internal virtual void  WriteRepeatPaths()
		{
			System.Int32 count = TextParser.GetSecondCount();
			System.Int32 index = 0;
			while (index < count)
			{
				System.String path = PathBuffer.ToString() + "@" + TextParser.GetSecondNameAt(index);
				if (this.HasAttributePaths && this.AttributePaths.ContainsKey(path))
				{
					System.Int32 other = 0;
					while (other < count)
					{
						if (index == other)
						{
							other++;
							continue;
						}
						System.String[] parts = new System.String[5];
						parts[0] = "[@";
						parts[1] = TextParser.GetSecondNameAt(other);
						parts[2] = "=";
						parts[3] = TextParser.GetSecondPathAt(other);
						parts[4] = "]";
						System.String filter = System.String.Concat(parts);
						System.String filteredPath = path + filter;
						if (this.Paths.ContainsKey(filteredPath))
						{
							WriteLeafOrAttribute(filteredPath, TextParser.GetSecondNameAt(index), TextParser.GetSecondPathAt(index), true);
						}
						other++;
					}
				}
				this.WriteLeaf(path, TextParser.GetSecondNameAt(index), TextParser.GetSecondPathAt(index));
				index++;
			}
		}
		
		protected internal virtual void  WriteElementValue(System.String name)
		{
			WriteValue(name, false);
		}
		
		/// <summary>
		/// Uses the Paths column when the path is a key; otherwise, while aggregating and not
		/// skipRows, sends the path to Writer.P with a trailing wildcard replaced by the element
		/// name.
		/// </summary>
		protected internal virtual void  WriteValue(System.String name, System.Boolean skipRows)
		{
			System.String path = PathBuffer.ToString();
			// Keeps the text at LastPath in CachedText until OpenPageProvider has used it.
			if (!PageProviderReady && !Strings.IsNullOrEmpty(LastPath) && LastPath.Equals(path))
			{
				CachedText = this.TextBuffer.ToString();
			}
			if (HasPaths && Paths.ContainsKey(path))
			{
				this.Writer.M(path, (System.String) Paths.M(path), this.SuppressText ? null : this.TextBuffer.ToString());
			}
			else if (IsAggregating && !skipRows && this.Writer.d())
			{
				if (WildcardsEnabled && Wildcards.Contains(path) && path.EndsWith("/" + XmlReaderBase.WildcardChar))
				{
					path = path.Substring(0, (System.Math.Min(path.Length, (path.Length - 1) - 0))) + name;
				}
				this.Writer.P(path, this.TextBuffer.ToString());
			}
		}
		
		protected internal virtual void  WriteLeaf(System.String path, System.String name, System.String value)
		{
			WriteLeafOrAttribute(path, name, value, false);
		}
		
		/// <summary>
		/// Same choice for an explicit value; an attribute directly on the Writer.G() element keeps
		/// its name as the column.
		/// </summary>
		protected internal virtual void  WriteLeafOrAttribute(System.String path, System.String name, System.String value, System.Boolean skipRows)
		{
			System.String column = null;
			if (HasPaths && Paths.ContainsKey(path))
			{
				this.Writer.M(path, (System.String) Paths.M(path), value);
			}
			else if (IsAggregating && !skipRows && this.Writer.d())
			{
				if (WildcardsEnabled && path.Contains(XmlReaderBase.WildcardChar))
				{
					if (path.StartsWith(this.Writer.G() + "@"))
					{
						column = name;
					}
					path = Strings.Dg(path, XmlReaderBase.WildcardChar, "");
				}
				this.Writer.M(path, column, value);
			}
		}
		
		/// <summary>
		/// PushPath and PopPath must pair up: the saved offset is the length PopPath truncates back
		/// to, and popping an empty stack does nothing.
		/// </summary>
		protected internal void  PushPath(System.String segment)
		{
			this.pathDepth += 1;
			pathOffsets[this.pathDepth] = PathBuffer.W();
			PathBuffer.Append(segment);
		}
		
		protected internal void  PopPath()
		{
			if (this.pathDepth < 0)
			{
				return ;
			}
			PathBuffer.C(pathOffsets[this.pathDepth]);
			this.pathDepth -= 1;
		}
		
		/// <summary>
		/// Loops while Writer.q() is true, filling the bag from Context.iL() and handing it to
		/// Sink.h when a sink is set, otherwise to Context.iU().
		/// </summary>
		protected internal virtual void  FlushPages()
		{
			while (this.Writer.q())
			{
				OpenPageProvider();
				IParameterBag row = Context.iL();
				row.wg(true);
				row.wU(this.Writer.C());
				row.wX(this.Writer.y());
				if (Sink == null)
				{
					Context.iU();
				}
				else
				{
					Sink.h(Context);
				}
			}
		}
		
		/// <summary>
		/// Runs at most once: the first time CachedText is non-empty, it passes RootName and that
		/// text to the PAGEPROVIDER item.
		/// </summary>
		protected internal void  OpenPageProvider()
		{
			if (!PageProviderReady && !Strings.IsNullOrEmpty(CachedText))
			{
				PageLoader loader = (PageLoader) Context.GetItem("PAGEPROVIDER");
				loader.ei(Strings.LB(this.RootName, CachedText));
				PageProviderReady = true;
			}
		}
		/// <summary>
		/// Doubles capacity, copying offsets 0 through pathDepth.
		/// </summary>
		private void  GrowPathOffsets()
		{
			System.Int32 size = pathOffsets.Length * 2;
			int[] offsets = new int[size];
			System.Int32 index = 0;
			while (index <= this.pathDepth)
			{
				offsets[index] = pathOffsets[index];
				index++;
			}
			pathOffsets = offsets;
		}
		/// <summary>
		/// Returns the first pattern in list order for which Strings.pp holds. A pattern ending in
		/// WildcardChar also needs the same slash count, so "/a/%" is never returned for "/a/b/c".
		/// </summary>
		private System.String FindWildcardPath(System.String path)
		{
			if (ResolvedPaths.ContainsKey(path))
			{
				return (System.String) ResolvedPaths.M(path);
			}
			System.Int32 index = 0;
			while (index < Wildcards.b())
			{
				if (Strings.pp((System.String) Wildcards.V(index), path) && (!((System.String) Wildcards.V(index)).EndsWith(XmlReaderBase.WildcardChar) || HaveSameDepth(path, (System.String) Wildcards.V(index))))
				{
					ResolvedPaths.O(path, Wildcards.V(index));
					System.String match = (System.String) Wildcards.V(index);
					return match;
				}
				index++;
			}
			return null;
		}
		/// <summary>
		/// Both counters start at -1, which cancels out; "/a/b" and "/a/%" compare equal.
		/// </summary>
		private System.Boolean HaveSameDepth(System.String path, System.String pattern)
		{
			System.Int32 pathSlashes = - 1;
			System.Int32 patternSlashes = - 1;
			System.Int32 index = 0;
			while (index < path.Length)
			{
				if (path[index] == '/')
				{
					pathSlashes++;
				}
				index++;
			}
			index = 0;
			while (index < pattern.Length)
			{
				if (pattern[index] == '/')
				{
					patternSlashes++;
				}
				index++;
			}
			System.Boolean same = pathSlashes == patternSlashes;
			return same;
		}
	}
} // namespace FacebookConnector
