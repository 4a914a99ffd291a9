/*
 * Base for the generic entry operations: it holds static XML fragments for their GetInfo methods
 * and the code that turns an Atom response into context outputs. WriteFeedOutputs loads the
 * response into DataRequest and walks its elements. WriteEntryField names each element and
 * recurses through WriteEntryList for children, and WriteLinkValues adds attributes. DataRequest
 * is shared state whose current path each call moves, so every method sets the path before
 * reading. When a feed-value map is passed, values go into it instead of being written, so
 * feed-level data can be repeated beside each entry.
 */
using System;

namespace GoogleSheets
{
	class FeedEntryOperationBase : GoogleServiceBase
	{
		/// <summary>
		/// Created afresh by WriteFeedOutputs; the Write helpers read from it and need it to be set
		/// first.
		/// </summary>
		protected internal RssDataQuery DataRequest = null;

		protected internal static string ServiceInput = "<input name=service desc='The service identifier to authenticate with (i.e. blogger, cl, writely, etc.). Refer to Google Data API documentation for details.' required='true'/>";
		protected internal static string UrlInput = "<input name=url desc='The endpoint URL to submit gdata requests to.' required='true' />";
		protected internal static string IdOutput = "<output name=id desc='The identifier of the entry.'/>";
		protected internal static string TitleOutput = "<output name=title desc='The title of the entry.'/>";
		protected internal static string UpdatedOutput = "<output name=updated desc='The last updated date and time of the entry.'/>";
		protected internal static string EditLinkOutput = "<output name=editlink desc='The edit link for the entry. Used for subsequent updating and/or deleting.'/>";

		protected internal void WriteFeedOutputs(IRequestContext context, string title, string description, string response)
		{
			ObjectMap feedValues = new ObjectMap();
			if (ErrorContext.fY(title))
			{
				title = "Google Data Entry";
			}
			if (ErrorContext.fY(description))
			{
				description = null;
			}

			this.DataRequest = new RssDataQuery(context, response);
			ObjectList paths = this.DataRequest.SelectPaths(this.DataRequest.GetCurrentPath(), "");
			bool isEntry = false;
			// A response whose current path starts with /entry is handled as a single entry;
			// anything else is treated as a feed that contains entries.
			if (this.DataRequest.GetCurrentPath().StartsWith("/entry"))
			{
				isEntry = true;
			}
			if (isEntry)
			{
				// For a single entry, the root's attributes and then each child are written
				// directly, with no feed_ values.
				ObjectMap attributes = this.DataRequest.ReadAttributes("/entry");
				KeyEnumerator enumerator = attributes.F();
				while (enumerator.HasMoreElements())
				{
					string key = (string)enumerator.NextElement();
					context.AddOutput(key, (string)attributes.O(key));
				}
				for (int i = 0; i < paths.R(); i++)
				{
					string path = (string)paths.I(i);
					this.WriteEntryField(context, path, null, null);
				}
				context.Log(title, description);
			}
			else
			{
				int entryCount = 0;
				for (int i = 0; i < paths.R(); i++)
				{
					string path = (string)paths.s(i);
					this.DataRequest.SetCurrentPath(path);
					// Children named entry, matched case-insensitively, are counted, and the
					// 1-based counter forms the /feed/entry[n] path used to read that entry's
					// attributes.
					if (this.DataRequest.GetCurrentContent().ToLower().Equals("entry"))
					{
						entryCount++;
						ObjectMap entryAttributes = this.DataRequest.ReadAttributes("/feed/entry[" + entryCount + "]");
						KeyEnumerator attributeEnumerator = entryAttributes.F();
						while (attributeEnumerator.HasMoreElements())
						{
							string key = (string)attributeEnumerator.NextElement();
							context.AddOutput(key, (string)entryAttributes.O(key));
						}
						ObjectList childPaths = this.DataRequest.SelectPaths(path, "");
						for (int j = 0; j < childPaths.R(); j++)
						{
							this.WriteEntryField(context, (string)childPaths.I(j), null, null);
						}
						// Feed values collected so far are repeated with a feed_ prefix after each
						// entry, so the result depends on element order: with children title,
						// entry, link, entry, the first entry gets only feed_title and the second
						// also gets the link values.
						KeyEnumerator feedEnumerator = feedValues.F();
						while (feedEnumerator.HasMoreElements())
						{
							string key = (string)feedEnumerator.NextElement();
							// Text values are stored as single strings and attribute values as
							// lists; each list item becomes its own output under a trailing '#'.
							if (!(feedValues.O(key) is ObjectList))
							{
								context.AddOutput("feed_" + key, (string)feedValues.O(key));
								continue;
							}
							ObjectList values = (ObjectList)feedValues.O(key);
							for (int j = 0; j < values.R(); j++)
							{
								context.AddOutput("feed_" + key + "#", (string)values.s(j));
							}
						}
						context.Log(string.Concat(title, " ", entryCount), description);
					}
					else
					{
						// Feed-level elements are collected into feedValues instead of being
						// written directly.
						this.WriteEntryField(context, path, null, feedValues);
					}
				}
			}
		}

		protected internal void WriteEntryList(IRequestContext context, ObjectList paths, string prefix, ObjectMap feedValues)
		{
			for (int i = 0; i < paths.R(); i++)
			{
				this.WriteEntryField(context, (string)paths.I(i), prefix, feedValues);
			}
		}

		protected internal void WriteEntryField(IRequestContext context, string path, string prefix, ObjectMap feedValues)
		{
			// The output name comes from the element itself; a prefix, when given, is joined with
			// "_", so a child of author is written as author_name.
			this.DataRequest.SetCurrentPath(path);
			string name = this.DataRequest.GetCurrentContent();
			string value = this.DataRequest.GetCurrentText();
			string namePrefix = "";
			if (prefix != null)
			{
				namePrefix = prefix + "_";
			}
			// An ApiException while reading an element drops that element's remaining outputs
			// silently, and the caller goes on to the next sibling.
			try
			{
				// Elements with children write their attributes, then recurse, passing the name
				// GetCurrentContent reports as the prefix for the children.
				if (this.DataRequest.GetChildCount() > 0)
				{
					this.WriteLinkValues(context, path, namePrefix + name, feedValues);
					this.WriteEntryList(context, this.DataRequest.SelectPaths(path, ""), this.DataRequest.GetCurrentContent(), feedValues);
				}
				else if (!ErrorContext.fY(this.DataRequest.GetCurrentText()))
				{
					// Without a feed map, the text goes straight to the context with a trailing
					// '#'; with one, it is stored under the same key without the '#'.
					if (feedValues == null)
					{
						context.AddOutput(ErrorContext.fl(namePrefix + name) + "#", value);
					}
					else
					{
						feedValues.p(ErrorContext.fl(namePrefix + name), value);
					}
					this.WriteLinkValues(context, path, namePrefix + name, feedValues);
				}
				else if (name.Equals("link"))
				{
					// Empty link elements are named from their rel attribute: a rel ending in
					// "#feed" gives feedlink, and rel "replies" with type "application/atom+xml"
					// gives repliesatomxmllink; without rel the name stays link, and the href
					// attribute is always the value.
					ObjectMap attributes = this.DataRequest.ReadAttributes(path);

					if (attributes.ContainsKey("rel"))
					{
						string rel = (string)attributes.O("rel");
						if (rel.Equals("replies"))
						{
							string type = (string)attributes.O("type");
							if (type.IndexOf("/") > -1)
							{
								type = type.Substring(type.LastIndexOf('/') + 1);
							}
							rel += type.Replace("+", "");
						}
						if (rel.IndexOf("#") > -1)
						{
							rel = rel.Substring(rel.LastIndexOf('#') + 1);
						}
						name = rel + "link";
					}
					value = (string)attributes.O("href");
					if (feedValues == null)
					{
						context.AddOutput(ErrorContext.fl(namePrefix + name) + "#", value);
					}
					else
					{
						feedValues.p(ErrorContext.fl(namePrefix + name), value);
					}
				}
				else
				{
					// Any other childless element without text contributes only its attributes,
					// such as a category's term.
					this.WriteLinkValues(context, path, namePrefix + name, feedValues);
				}
			}
			catch (ApiException)
			{
			}
		}

		protected internal void WriteLinkValues(IRequestContext context, string path, string name, ObjectMap feedValues)
		{
			// Each attribute becomes name_attribute. In a feed map, values accumulate in one list
			// per key, so two feed-level category elements keep both terms and are later written
			// as two feed_ outputs.
			ObjectMap attributes = this.DataRequest.ReadAttributes(path);
			KeyEnumerator enumerator = attributes.F();
			while (enumerator.HasMoreElements())
			{
				string attributeName = (string)enumerator.NextElement();
				string attributeValue = (string)attributes.O(attributeName);
				if (feedValues == null)
				{
					context.AddOutput(ErrorContext.fl(name + "_" + attributeName) + "#", attributeValue);
				}
				else
				{
					string key = ErrorContext.fl(name + "_" + attributeName);
					if (feedValues.O(key) != null)
					{
						ObjectList values = (ObjectList)feedValues.O(key);
						values.Add(attributeValue);
					}
					else
					{
						ObjectList values = new ObjectList();
						values.Add(attributeValue);
						feedValues.p(ErrorContext.fl(name + "_" + attributeName), values);
					}
				}
			}
		}
	}
}
