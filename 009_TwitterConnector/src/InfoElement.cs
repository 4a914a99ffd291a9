/*
 * Turns an info definition into a ServiceOperation when the object is constructed. The
 * definition's attributes are read into a fixed set of fields plus any "other"-prefixed extras.
 * They are then written back out as one markup element, which also embeds the markup of the
 * ItemWrapper children and is loaded into the operation that GetContent returns. An unrecognized
 * attribute or a load failure surfaces as a DirectiveException tied to the definition. At run time
 * Render only sets the phase and notifies the listener, and Write either describes the definition
 * or writes the name.
 */
using System;
namespace Twitter.Connector
{
	internal sealed class InfoElement : Directive
	{
		private ItemDefinition definition;
		private string name = null;
		private ServiceOperation operation = null;
		/// <summary>
		/// The order of the attribute tests matters. "desc", "title" and "url" are case-sensitive
		/// prefix tests, so "description" or "urlpath" match them. The other tests compare the
		/// lower-cased name, with "prop" as a prefix. Attributes with the "other" prefix are kept
		/// under "other:" plus their name.
		/// </summary>
		public InfoElement(ItemDefinition definition)
		{
			this.definition = definition;
			this.name = Descriptor.GetQualifiedName(definition);
			string description = "";
			string keywords = "";
			string title = "";
			string treatAs = "list";
			string url = "";
			string properties = "";
			// -1 means the attribute was absent, and then no validate attribute is written.
			// Otherwise it is 1 for "true" in any letter case and 0 for any other value.
			int validate = -1;
			string compileOptions = "";
			string connection = "";
			string restrictUser = "";
			string restrictRole = "";
			IndexTable<string, string> others = new IndexTable<string, string>();
			ItemLoader.CheckAttributes(this.definition.GetAttributes());
			Cursor cursor = this.definition.Attributes.GetCursor();
			while (cursor.MoveNext())
			{
				AttributeNode attribute = (AttributeNode)cursor.GetCurrent();
				string attrName = attribute.GetName();
				string attrValue = attribute.GetValue();
				bool skip = !attrName.StartsWith("desc");
				if (!skip)
				{
					description = attrValue;
				}
				else
				{
					skip = !attrName.StartsWith("title");
					if (!skip)
					{
						title = attrValue;
					}
					else
					{
						skip = !attrName.StartsWith("url");
						if (!skip)
						{
							url = attrValue;
						}
						else
						{
							skip = !attrName.ToLower().Equals("treatas");
							if (!skip)
							{
								treatAs = attrValue;
							}
							else
							{
								skip = !attrName.ToLower().Equals("keywords");
								if (!skip)
								{
									keywords = attrValue;
								}
								else
								{
									skip = !attrName.ToLower().StartsWith("prop");
									if (!skip)
									{
										properties = attrValue;
									}
									else
									{
										skip = !attrName.ToLower().Equals("validate");
										if (!skip)
										{
											validate = ((attrValue.ToLower().Equals("true")) ? 1 : 0);
										}
										else
										{
											skip = !attrName.ToLower().Equals("compileoptions");
											if (!skip)
											{
												compileOptions = attrValue;
											}
											else
											{
												skip = !attrName.ToLower().Equals("connection");
												if (!skip)
												{
													connection = attrValue;
												}
												else
												{
													skip = !attrName.ToLower().Equals("restrictuser");
													if (!skip)
													{
														restrictUser = attrValue;
													}
													else
													{
														skip = !attrName.ToLower().Equals("restrictrole");
														if (!skip)
														{
															restrictRole = attrValue;
														}
														else
														{
															skip = !attribute.GetPrefix().Equals("other");
															if (!skip)
															{
																others.Add("other:" + attrName, attrValue);
															}
															else
															{
																throw new DirectiveException(GetName(), "Attribute " + attrName + " is not recognized by Info keyword.", this.definition);
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			// The values are written as quoted attributes in a fixed order, followed by the
			// extras, then validate only when it was given, then the children's markup inside the
			// element.
			try
			{
				TextBuilder text = new TextBuilder();
				text.Append("<").Append(GetName()).Append(" description=\"").Append(description);
				text.Append("\" keywords=\"").Append(keywords);
				text.Append("\" title=\"").Append(title);
				text.Append("\" treatas=\"").Append(treatAs);
				text.Append("\" url=\"").Append(url);
				text.Append("\" properties=\"").Append(properties);
				text.Append("\" compileoptions=\"").Append(compileOptions);
				text.Append("\" connection=\"").Append(connection);
				text.Append("\" restrictuser=\"").Append(restrictUser);
				text.Append("\" restrictrole=\"").Append(restrictRole);
				Cursor keys = others.GetCursor();
				while (keys.MoveNext())
				{
					string key = (string)keys.GetCurrent();
					text.Append("\" ").Append(key).Append("=\"").Append(others.Get(key));
				}
				text.Append("\" ");
				bool skip = validate == -1;
				if (!skip)
				{
					text.Append("validate=\"").Append((validate == 1) ? "true" : "false").Append("\" ");
				}
				text.Append(">");
				ItemList children = this.definition.GetChildren();
				cursor = children.GetCursor();
				while (cursor.MoveNext())
				{
					ItemDefinition child = (ItemDefinition)cursor.GetCurrent();
					// Only children whose element is an ItemWrapper contribute markup, and each
					// one is flagged InInfoBlock before its markup is taken.
					skip = !(child.Element is ItemWrapper);
					if (!skip)
					{
						ItemWrapper wrapper = (ItemWrapper)child.Element;
						wrapper.InInfoBlock = true;
						text.Append(ItemWrapper.ToMarkup(wrapper, null));
					}
				}
				text.Append("</").Append(GetName()).Append(">");
				this.operation = new ServiceOperation(GetName(), Helpers.ScriptName(this.definition.Script.Path));
				this.operation.Load(text.ToString());
			}
			catch (ConnectorException ex)
			{
				// Load errors are rethrown as a DirectiveException carrying the directive name and
				// the definition.
				throw new DirectiveException(GetName(), ex.GetMessage(), this.definition);
			}
		}
		/// <summary>
		/// Does no work at run time beyond setting the phase and firing the listener's enter and
		/// leave events.
		/// </summary>
		public void Render(ExecutionContext context)
		{
			context.SetPhase(definition.Phase);
			context.Enter(this);
			context.Leave(this);
		}
		public ServiceOperation GetContent()
		{
			ServiceOperation result = this.operation;
			return result;
		}
		public string GetName()
		{
			string result = this.name;
			return result;
		}
		/// <summary>
		/// Execution writers receive the definition followed by a fixed note, and any other writer
		/// receives just the name.
		/// </summary>
		public void Write(OutputWriter writer)
		{
			bool skip = !(writer is ExecutionWriter);
			if (!skip)
			{
				Describe((ExecutionWriter)writer);
			}
			else
			{
				writer.WriteName(GetName());
			}
		}
		private void Describe(ExecutionWriter writer)
		{
			bool skip = definition == null;
			if (!skip)
			{
				writer.WriteDefinition(definition).EndLine();
			}
			writer.WriteText("There is nothing to be done when Info Executes").EndLine();
		}
		/// <summary>
		/// Static descriptor that the constructor uses to build the qualified name from the
		/// definition.
		/// </summary>
		internal static DirectiveDescriptor Descriptor = new DirectiveDescriptor("info", "mirorel:info", "api:info", "arc:info", new string[0]);
	}
}
