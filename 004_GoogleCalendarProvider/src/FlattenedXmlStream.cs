/*
 * Builds a FlatNode tree while anp.p() is true: WriteElement opens a child node when Y.J() equals
 * the length of anp.w() and otherwise adds entries to the current node, and EndElement records the
 * closing text and returns to the parent at that same level. Flush and Finish call ProcessNodes,
 * which walks the tree and writes flattened names through SetValue and StoreItem, with FlatNode.b
 * paths indexed as path[n] and attributes as path@name. Initialize always throws, and the text,
 * value and reset callbacks do nothing.
 */
using System;

namespace GoogleCalendarProvider {
	internal class FlattenedXmlStream : XmlElementStreamBase {
		/// <summary>
		/// A value of 0 turns indexing off, and a negative value removes the cap on indexed copies
		/// per path.
		/// </summary>
		protected internal int MaxItems;
		private int maxDepth;
		protected internal bool Aggregate;
		/// <summary>
		/// Unless forced, ProcessNodes waits until ItemIndex reaches this count.
		/// </summary>
		protected internal int Depth;
		private bool joinWithNewLines;
		protected internal FlatNode CurrentNode = new FlatNode();

		/// <summary>
		/// Paths written here with an empty value; GetValueMap hands out this same instance.
		/// </summary>
		private KeyedRows<string, string> valueMap = new KeyedRows<string, string>();
		protected internal int ItemIndex;

		public override void Finish()
		{
			// Finish first steps up one level if a parent exists, then forces processing whatever
			// ItemIndex holds.
			if (k && anp.p() && CurrentNode.Q() != null)
			{
				CurrentNode = CurrentNode.Q();
			}
			ProcessNodes(true);
			CurrentNode.x();
			base.Finish();
		}

		public override KeyedRows<string, string> GetDataMap()
		{
			KeyedRows<string, string> map = anp.r();
			return map;
		}

		public override KeyedRows<string, string> GetValueMap()
		{
			KeyedRows<string, string> map = valueMap;
			return map;
		}

		public override void Initialize(ObjectDictionary map)
		{
			throw new KeywordException("XmlStreamFlatten", "ElementMap is not available here.  Please use XmlStream, XmlStreamIndexed or XmlStreamAggregates");
		}

		public override void WriteElement(string uri, string qualifiedName, string localName, bool isEmpty)
		{
			int count, index;
			if (D != null)
			{
				return;
			}

			// Outside the region, with Y.J() at 0, a "/" child node is opened first.
			if (k && !anp.p() && Y.J() == 0)
			{
				CurrentNode = CurrentNode.a("/", "");
			}

			base.WriteElement(uri, qualifiedName, localName, isEmpty);
			if (anp.p())
			{
				try
				{
					// Descending here must be matched by the ascent in EndElement at the same
					// Y.J() level, or CurrentNode drifts from the element nesting.
					if (Y.J() == anp.w().Length)
					{
						CurrentNode = CurrentNode.a(Y.ToString(), aob);
					}
					else
					{
						CurrentNode.x(Y.ToString(), aob);
					}

					if (anm)
					{
						for (count = aoa.T(), index = 0; index < count; index++)
						{
							CurrentNode.S(aoa.N(index), aoa.v(index));
						}
					}
				}
				catch (Exception ex) 
				{
					D = ex;
				}
			}
		}

		public override void EndElement(string uri, string qualifiedName, string localName, bool isEmpty)
		{
			if (D != null)
			{
				return;
			}

			try
			{
				try
				{
					if (anp.p())
					{
						// A prefixed name loses its prefix, so "x:when" is stored as "when".
						if (w.J() > 0 && Y.J() == anp.w().Length)
						{
							CurrentNode.x(Y.ToString(), qualifiedName.IndexOf(':') > 0 ? StringHelper2.Substring(qualifiedName, qualifiedName.IndexOf(':') + 1) : qualifiedName);
						}

						CurrentNode.p(Y.ToString(), w.ToString());
						if (Y.J() == anp.w().Length)
						{
							CurrentNode = CurrentNode.Q();
						}
					}

					base.EndElement(uri, qualifiedName, localName, isEmpty);
				}
				catch (Exception ex)
				{
					D = ex;
				}
			}
			finally  { }
		}

		protected internal override void Flush()
		{
			ProcessNodes(false);
		}

		protected internal virtual void ProcessNodes(bool force)
		{
			// Without force, processing waits until ItemIndex reaches Depth and CurrentNode has no
			// parent; with Depth 0 the first qualifying Flush already processes.
			if (force || (ItemIndex >= Depth && CurrentNode.Q() == null))
			{
				ItemIndex = 0;
				if (CurrentNode.v())
				{
					RecordList<FlatNode> children = CurrentNode.J();
					for (int index = 0; index < children.c(); index++)
					{
						ProcessNode(children.S(index));
					}
				}
				CurrentNode.D();
			}
		}

		protected internal virtual void ProcessNode(FlatNode node)
		{
			anp.e(node.T());
			KeyedRows<string, int> nodeKinds = node.f();
			KeyedRows<string, int> counters = new KeyedRows<string, int>();
			KeyedRows<string, TextBuffer> buffers = new KeyedRows<string, TextBuffer>();
			AddAttributes(node.T(), node.w());
			for (int index = 0; index < node.p(); index++)
			{
				FlattenChild(node.N(index), nodeKinds, counters, buffers, 0);
			}

			// Buffered FlatNode.b values are written once per path, only after every child has
			// been flattened.
			if (buffers.g() > 0)
			{
				NodeEnumerator keys = buffers.L();
				while(keys.bO())
				{
					string key = (string) keys.bi();
					SetValue(key, buffers.D(key).ToString());
				}
			}

			if (node.v())
			{
				RecordList<FlatNode> children = node.J();
				for (int index = 0; index < children.c(); index++)
				{
					ProcessNode(children.S(index));
				}
			}

			// ItemIndex counts processed nodes only when anp.B() is true.
			if (anp.B())
			{
				ItemIndex++;
			}
			anp.Q();
			base.Flush();
		}

		private void FlattenChild(XmlNode node, KeyedRows<string, int> nodeKinds, KeyedRows<string, int> counters, KeyedRows<string, TextBuffer> buffers, int depth)
		{
			FlattenNode(node.w(), node, nodeKinds, counters, buffers, depth);
		}

		protected internal virtual void FlattenNode(string path, XmlNode node, KeyedRows<string, int> nodeKinds, KeyedRows<string, int> counters, KeyedRows<string, TextBuffer> buffers, int depth)
		{
			// A node missing from nodeKinds gets -1 and matches no branch, so nothing is written
			// for it.
			int kind = nodeKinds.ContainsKey(node.w()) ? nodeKinds.D(node.w()) : -1;
			if (kind == FlatNode.U)
			{
				// At the region's own path length the value goes to StoreItem with the node's
				// name; deeper paths go to SetValue.
				if (anp.p() && anp.w().Length == path.Length)
				{
					StoreItem(path, node.Y(), node.r());
				}
				else
				{
					SetValue(path, node.r());
				}
				AddAttributes(path, node);
			}
			else if (kind == FlatNode.k)
			{
				// With Aggregate set, children are flattened under path/child at the same depth;
				// otherwise the node's own text is written as one value.
				if (Aggregate)
				{
					AddAttributes(path, node);
					if (node.B())
					{
						RecordList<XmlNode> children = node.g();
						foreach (XmlNode child in children)
						{
							FlattenNode(path + "/" + child.Y(), child, nodeKinds, counters, buffers, depth);
						}
					}
				}
				else
				{
					valueMap.x(path, "");
					SetValue(path, node.r());
				}
			}
			else if (kind == FlatNode.b)
			{
				valueMap.x(path, "");
				if (!buffers.ContainsKey(path))
				{
					buffers.x(path, new TextBuffer());
				}
				TextBuffer buffer = buffers.D(path);
				// With joinWithNewLines set, "\r\n" separates successive values in the buffer.
				if (joinWithNewLines && buffer.J() > 0)
				{
					buffer.Eh("\r\n");
				}
				buffer.Eh(node.r());
				if (IsIndexing() && (depth < maxDepth))
				{
					// The first occurrence stores 0 and later ones add 1, so three siblings at
					// "a/b" become "a/b[0]", "a/b[1]" and "a/b[2]".
					int count = 0;
					if (!counters.ContainsKey(path)) 
					{
						counters.x(path, count);
					}
					else 
					{
						count = counters.D(path) + 1;
						counters.x(path, count);
					}

					// With MaxItems 2, the third occurrence gets count 2 and is not indexed,
					// though its text was already added to the buffer.
					if (MaxItems < 0 || count < MaxItems)
					{
						string basePath = path;
						path = basePath + "[" + count + "]";
						if (!node.B())
						{
							SetValue(path, node.N().yO(0));
							AddAttributes(path, node);
						}
						else
						{
							if (!Aggregate)
							{
								valueMap.x(path, "");
								SetValue(path, node.r());
							}
							else
							{
								AddAttributes(path, node);
								foreach (XmlNode child in node.g())
								{
									FlattenNode(path + "/" + child.Y(), child, nodeKinds, counters, buffers, depth + 1);
								}
							}
						}
					}
				}
			}
		}

		protected internal override void Reset()
		{
		}

		protected internal override void WriteText(string text)
		{
		}

		protected internal override void WriteValue(string uri, string qualifiedName, string localName, bool isEmpty)
		{
		}

		protected internal virtual void OnMapping(string name, string value)
		{
		}

		protected internal virtual void SetValue(string name, string value)
		{
			anp.a(name, value);
		}

		protected internal virtual void StoreItem(string path, string name, string value)
		{
			anp.v(path, name, value);
		}

		protected internal void AddAttributes(string path, XmlNode node)
		{
			int count, index;
			// Each attribute becomes path + "@" + name, and nothing is written unless anm is set
			// and node.o() is true.
			if (!anm || !node.o())
			{
				return;
			}

			for (count = node.T().K(), index = 0; index < count; index++)
			{
				SetValue(path + "@" + node.T().yO(index), node.a().yO(index));
			}
		}

		private bool IsIndexing()
		{
			bool indexing = MaxItems != 0;
			return indexing;
		}
	}
}
