/*
 * Reads Google Contacts Atom XML through a shared path-based reader and turns each contact or
 * group entry into output rows on a request context. ParseFeed walks either a whole feed or a
 * single entry, picks ParseContact or ParseGroup by kind, and for each entry writes header fields,
 * the parsed object's fields and paging data before closing the row. The per-element helpers all
 * move the same Reader cursor into a child and back out with "..", so every helper must leave the
 * cursor where it found it for the caller's loop to keep working. The class also builds query URLs
 * and sends a contact request with an If-Match header.
 */
using System;
using System.Data;

namespace GoogleSheets {
	internal class ContactsFeedClient : GoogleServiceBase {
	
		/// <summary>
		/// Projection name handed to GetAuthToken when UpdateContact fetches its token.
		/// </summary>
		public static readonly string ContactsProjection = "cp";
		public static readonly string DefaultContactsFeedUrl = "https://www.google.com/m8/feeds/contacts/default/full";
		public static readonly string DefaultGroupsFeedUrl = "https://www.google.com/m8/feeds/groups/default/full";
		/// <summary>
		/// KindContact and KindGroup are the values of the kind argument of ParseFeed; any other
		/// value writes only the id, updated, title and etag outputs for an entry.
		/// </summary>
		public static readonly int KindContact = 0;
		public static readonly int KindGroup = 1;
		
		/// <summary>
		/// Shared XML cursor used by every parse method; it starts null and must be assigned before
		/// any of them is called.
		/// </summary>
		protected internal FeedCacheSettings Reader = null;
		
		/// <summary>
		/// The user text is joined into the path as given, with no encoding; passing "default"
		/// yields the same URL as DefaultContactsFeedUrl.
		/// </summary>
		public static string GetContactsFeedUrl(String user) {
			String url = "https://www.google.com/m8/feeds/contacts/" + user + "/full";
			return url;
		}
		
		/// <summary>
		/// Returns the number of entries written in feed mode and always 0 in single-entry mode,
		/// where one row is still written for the entry itself.
		/// </summary>
		protected internal int ParseFeed(IRequestContext context, int kind, bool isFeed) {
			if (isFeed) Reader.Select("/feed");
			else Reader.Select("/entry");
			int count = 0;
			String totalResults = "";
			String startIndex = "";
			String itemsPerPage = "";
			for (int i = 0; i < Reader.ChildCount(); i++) {
				String name = Reader.GetChildName(i);
				String text = Reader.GetChildText(i);
				if (isFeed) {
					// Paging values are captured in child order, so entries that come before the
					// openSearch elements in the feed get empty paging outputs.
					if (name.Equals("openSearch:totalResults")) totalResults = text;
					else if (name.Equals("openSearch:startIndex")) startIndex = text;
					else if (name.Equals("openSearch:itemsPerPage")) itemsPerPage = text;
					else if (name.Equals("entry")) {
						// XPath positions are 1-based, so the running count of entries already
						// handled plus one selects the current entry among its entry siblings.
						Reader.Select("./entry[" + (count + 1) + "]");
						context.SetOutput("etag", Reader.GetAttribute("etag"));
						for (int j = 0; j < Reader.ChildCount(); j++) {
							String entryName = Reader.GetChildName(j);
							String entryText = Reader.GetChildText(j);
							if (entryName.Equals("id")) context.SetOutput("id", entryText);
							else if (entryName.Equals("updated")) context.SetOutput("updated", FormatDate(entryText));
							else if (entryName.Equals("title")) context.SetOutput("rss:title", entryText);
						}
						// The parser is called with the current path, so ParseContact and
						// ParseGroup find the cursor already there and do not re-select it.
						if (kind == KindContact) {
							ContactEntry contact = ParseContact(context, Reader.GetCurrentPath());
							contact.WriteFields(context);
						}
						else if (kind == KindGroup) {
							ContactGroup group = this.ParseGroup(context, Reader.GetCurrentPath());
							group.WriteFields(context);
						}
						// Paging and FinishRow come after all fields of the entry are set, so each
						// row carries both the entry data and the feed's paging values.
						this.WritePagingInfo(context, totalResults, startIndex, itemsPerPage);
						this.FinishRow();
						count++;
						// Returns the cursor to the feed element so the outer loop's child indexes
						// still refer to the feed's children.
						Reader.Select("..");
					}
				}
				else {
					if (name.Equals("id")) context.SetOutput("id", text);
					else if (name.Equals("updated")) context.SetOutput("updated", FormatDate(text));
					else if (name.Equals("title")) context.SetOutput("rss:title", text);
				}
			}
			// In single-entry mode the header fields are gathered in the loop above, and the etag,
			// object fields and row end are written once after it.
			if (!isFeed) {
				context.SetOutput("etag", Reader.GetAttribute("etag"));
				if (kind == KindContact) {
					ContactEntry contact = ParseContact(context, Reader.GetCurrentPath());
					contact.WriteFields(context);
				}
				else if (kind == KindGroup) {
					ContactGroup group = this.ParseGroup(context, Reader.GetCurrentPath());
					group.WriteFields(context);
				}
				this.FinishRow();
			}
			return count;
		}
		
		/// <summary>
		/// Writes the raw paging strings, then writes nextindex only when another page starts
		/// within the total. Example: start 1, per page 25, total 60 gives 26 &lt;= 60, so
		/// nextindex is 26; with total 20, 26 &gt; 20 and nothing is written.
		/// </summary>
		private void WritePagingInfo(IRequestContext context, String totalResults, String startIndex, String itemsPerPage) {
			context.SetOutput("totalresults", totalResults);
			context.SetOutput("startindex", startIndex);
			context.SetOutput("itemsperpage", itemsPerPage);
			// If all three values convert to 0, the test 0 <= 0 holds and nextindex is written as
			// 0.
			int total = ErrorContext.ToInt(totalResults, 0);
			int start = ErrorContext.ToInt(startIndex, 0);
			int perPage = ErrorContext.ToInt(itemsPerPage, 0);
			if (start + perPage <= total) context.SetOutput("nextindex", "" + (start + perPage));
		}
		
		/// <summary>
		/// Appends each map entry as key=value after a "?"; only values go through UrlEncode, keys
		/// are added as they are. Example: "…/full" with max-results=10 gives
		/// "…/full?max-results=10". A null or empty map returns the URL unchanged.
		/// </summary>
		protected internal String BuildQueryUrl(String url, ObjectMap parameters) {
			if (parameters != null && parameters.GetCount() > 0) {
				url += "?";
				KeyEnumerator keys = parameters.GetKeys();
				while (keys.HasMoreElements()) {
					String key = (String)keys.NextElement();
					String value = (String)parameters.Get(key);
					// The separator is skipped right after the "?", so the first pair gets no
					// leading "&".
					if (!url.EndsWith("?")) url += "&";
					url = url + key + "=" + ErrorContext.UrlEncode(value);
				}
			}
			return url;
		}
		
		/// <summary>
		/// The position of the element to read comes from how many emails the contact already
		/// holds, so this relies on each call adding exactly one email and being made once per
		/// gd:email child in document order.
		/// </summary>
		private void ParseEmail(ContactEntry contact) {
			int index = contact.EmailCount();
			Reader.Select("./gd:email[" + (index + 1) + "]");
			String address = Reader.GetAttribute("address");
			EmailAddressType type = EmailAddressType.Home;
			String rel = Reader.GetAttribute("rel");
			// The type is taken from rel, then from label when rel is empty, and stays Home when
			// both are empty.
			if (ErrorContext.IsEmpty(rel)) rel = Reader.GetAttribute("label");
			if (!ErrorContext.IsEmpty(rel)) type = EmailAddressType.Parse(rel);
			bool primary = ErrorContext.ToBool(Reader.GetAttribute("primary"), false);
			contact.AddEmail(address, type, primary);
			Reader.Select("..");
		}
		
		/// <summary>
		/// Same position scheme as ParseEmail, using the phone count; the number is the element's
		/// text, not an attribute.
		/// </summary>
		private void ParsePhoneNumber(ContactEntry contact) {
			int index = contact.PhoneCount();
			Reader.Select("./gd:phoneNumber[" + (index + 1) + "]");
			String number = Reader.GetText();
			PhoneNumberType type = PhoneNumberType.Home;
			String rel = Reader.GetAttribute("rel");
			if (ErrorContext.IsEmpty(rel)) rel = Reader.GetAttribute("label");
			if (!ErrorContext.IsEmpty(rel)) type = PhoneNumberType.Parse(rel);
			bool primary = ErrorContext.ToBool(Reader.GetAttribute("primary"), false);
			contact.AddPhone(number, type, primary);
			Reader.Select("..");
		}
		
		/// <summary>
		/// Reads rel or label for the type and collects the structured parts from the children;
		/// parts that are missing stay empty strings.
		/// </summary>
		private void ParseAddress(ContactEntry contact) {
			int index = contact.AddressCount();
			Reader.Select("./gd:structuredPostalAddress[" + (index + 1) + "]");
			EmailAddressType type = EmailAddressType.Home;
			String rel = Reader.GetAttribute("rel");
			if (ErrorContext.IsEmpty(rel)) rel = Reader.GetAttribute("label");
			if (!ErrorContext.IsEmpty(rel)) type = EmailAddressType.Parse(rel);
			bool primary = ErrorContext.ToBool(Reader.GetAttribute("primary"), false);
			String formatted = "";
			String street = "";
			String postcode = "";
			String city = "";
			String region = "";
			String country = "";
			for (int i = 0; i < Reader.ChildCount(); i++) {
				String name = Reader.GetChildName(i);
				String text = Reader.GetChildText(i);
				if (name.Equals("gd:formattedAddress")) formatted = text;
				else if (name.Equals("gd:street")) street = text;
				else if (name.Equals("gd:postcode")) postcode = text;
				else if (name.Equals("gd:city")) city = text;
				else if (name.Equals("gd:region")) region = text;
				else if (name.Equals("gd:country")) country = text;
			}
			contact.AddDetailedAddress(formatted, street, postcode, city, region, country, type, primary);
			Reader.Select("..");
		}
		
		/// <summary>
		/// Relation type falls back from rel to label, and defaults to Spouse when both are empty.
		/// </summary>
		private void ParseRelation(ContactEntry contact) {
			int index = contact.RelationCount();
			Reader.Select("./gContact:relation[" + (index + 1) + "]");
			String value = Reader.GetText();
			RelationType type = RelationType.Spouse;
			String rel = Reader.GetAttribute("rel");
			if (ErrorContext.IsEmpty(rel)) rel = Reader.GetAttribute("label");
			if (!ErrorContext.IsEmpty(rel)) type = RelationType.Parse(rel);
			contact.AddRelation(value, type);
			Reader.Select("..");
		}
		
		/// <summary>
		/// Position comes from the website count; the link itself is the href attribute.
		/// </summary>
		private void ParseWebsite(ContactEntry contact) {
			int index = contact.WebsiteCount();
			Reader.Select("./gContact:website[" + (index + 1) + "]");
			String href = Reader.GetAttribute("href");
			bool primary = ErrorContext.ToBool(Reader.GetAttribute("primary"), false);
			WebsiteType type = WebsiteType.Home;
			String rel = Reader.GetAttribute("rel");
			if (ErrorContext.IsEmpty(rel)) rel = Reader.GetAttribute("label");
			if (!ErrorContext.IsEmpty(rel)) type = WebsiteType.Parse(rel);
			contact.AddWebsite(href, type, primary);
			Reader.Select("..");
		}
		
		/// <summary>
		/// Only the href attribute of the membership element is kept.
		/// </summary>
		private void ParseGroupMembership(ContactEntry contact) {
			int index = contact.GroupMembershipCount();
			Reader.Select("./gContact:groupMembershipInfo[" + (index + 1) + "]");
			String href = Reader.GetAttribute("href");
			contact.AddGroupMembership(href);
			Reader.Select("..");
		}
		
		/// <summary>
		/// The protocol attribute sets the type; when it is empty the type stays GoogleTalk.
		/// </summary>
		private void ParseInstantMessage(ContactEntry contact) {
			int index = contact.InstantMessageCount();
			Reader.Select("./gd:im[" + (index + 1) + "]");
			ImProtocol protocol = ImProtocol.GoogleTalk;
			String protocolName = Reader.GetAttribute("protocol");
			if (!ErrorContext.IsEmpty(protocolName)) protocol = ImProtocol.Parse(protocolName);
			bool primary = ErrorContext.ToBool(Reader.GetAttribute("primary"), false);
			String address = Reader.GetAttribute("address");
			contact.AddInstantMessage(address, protocol, primary);
			Reader.Select("..");
		}
		
		/// <summary>
		/// The position of the event is taken from CustomFieldCount, the same counter that
		/// AddCustomField below feeds.
		/// </summary>
		private void ParseEvent(ContactEntry contact) {
			int index = contact.CustomFieldCount();
			Reader.Select("./gContact:event[" + (index + 1) + "]");
			String startTime = "";
			for (int i = 0; i < Reader.ChildCount(); i++) {
				String name = Reader.GetChildName(i);
				// Only the first gd:when child is read; the loop stops there after stepping back
				// out to the event element.
				if (name.Equals("gd:when")) {
					Reader.Select("./gd:when");
					startTime = Reader.GetAttribute("startTime");
					Reader.Select("..");
					break;
				}
			}
			EventType type = EventType.Anniversary;
			String rel = Reader.GetAttribute("rel");
			if (ErrorContext.IsEmpty(rel)) rel = Reader.GetAttribute("label");
			if (!ErrorContext.IsEmpty(rel)) type = EventType.Parse(rel);
			contact.AddCustomField(startTime, type);
			Reader.Select("..");
		}
		
		/// <summary>
		/// Unlike the other helpers, the position is passed in by the caller, because a field whose
		/// key is not in the requested list is skipped and so a count of stored fields would fall
		/// behind the element count.
		/// </summary>
		private void ParseUserDefinedField(ContactEntry contact, IRequestContext context, int index) {
			// For ContactUpdateOperation every field is kept; otherwise the comma-separated
			// userdefinedfields input decides which keys are kept.
			String fieldList = (this is ContactUpdateOperation) ? "ALL" : context.GetInput("userdefinedfields");
			ObjectList fields = SplitList(fieldList);
			if (fields.GetCount() > 0) {
				// ALL means every key only when it is the single list item; in a longer list it is
				// compared like any other key.
				bool includeAll = (fields.GetCount() == 1) && fields.GetItem(0).Equals("ALL");
				Reader.Select("./gContact:userDefinedField[" + (index + 1) + "]");
				String key = Reader.GetAttribute("key");
				if (!ErrorContext.IsEmpty(key)) {
					bool found = false;
					for (int i = 0; i < fields.GetCount(); i++) {
						// Keys are compared ignoring case, so an input of "Team" keeps a field
						// with key "team".
						if (includeAll || fields.GetItem(i).ToString().ToLower().Equals(key.ToLower())) {
							found = true;
							break;
						}
					}
					if (found) {
						String value = Reader.GetAttribute("value");
						contact.AddExtendedProperty(key, value);
					}
				}
				// This step back out matches the Select made only inside the non-empty branch, so
				// an empty list leaves the cursor untouched.
				Reader.Select("..");
			}
		}
		
		/// <summary>
		/// Works for both contacts and groups through the holder; the caller passes the position
		/// for the same reason as in ParseUserDefinedField.
		/// </summary>
		private void ParseExtendedProperty(ExtendedPropertyHolder holder, IRequestContext context, int index) {
			// Update operations on contacts and on groups keep every property; other callers
			// filter by the extendedproperties input.
			String propertyList = ((this is ContactUpdateOperation) || (this is UpdateContactGroup)) ? "ALL" : context.GetInput("extendedproperties");
			ObjectList properties = SplitList(propertyList);
			if (properties.GetCount() > 0) {
				bool includeAll = (properties.GetCount() == 1) && properties.GetItem(0).Equals("ALL");
				Reader.Select("./gd:extendedProperty[" + (index + 1) + "]");
				String name = Reader.GetAttribute("name");
				if (!ErrorContext.IsEmpty(name)) {
					bool found = false;
					for (int i = 0; i < properties.GetCount(); i++) {
						if (includeAll || properties.GetItem(i).ToString().ToLower().Equals(name.ToLower())) {
							found = true;
							break;
						}
					}
					if (found) {
						String value = null;
						ExtendedPropertyType type = ExtendedPropertyType.KeyValuePair;
						// A value attribute makes the property a key/value pair; the loop stops at
						// the first one found.
						for (int i = 0; i < Reader.AttributeCount(); i++) {
							String attributeName = Reader.GetAttributeName(i);
							if (attributeName.Equals("value")) {
								type = ExtendedPropertyType.KeyValuePair;
								value = Reader.GetAttributeValue(i);
								break;
							}
						}
						// Without a value attribute the property is stored as an XML blob: the
						// inner XML of its first child, or the element's own text when it has no
						// children.
						if (value == null) {
							type = ExtendedPropertyType.XmlBlob;
							if (Reader.ChildCount() > 0) {
								Reader.Select("./" + Reader.GetChildName(0));
								value = Reader.GetInnerXml();
								Reader.Select("..");
							}
							else {
								value = Reader.GetText();
							}
						}
						holder.AddItem(name, value, type);
					}
				}
				Reader.Select("..");
			}
		}
		
		/// <summary>
		/// Splits on commas, trims each part and drops empty ones; null or "" yields an empty list.
		/// Example: "home, work" gives "home" and "work".
		/// </summary>
		private ObjectList SplitList(String list) {
			ObjectList items = new ObjectList();
			if (list != null && !list.Equals("")) {
				if (!ErrorContext.IsEmpty(list)) {
					String[] parts = StringHelper.Substring(list, ",");
					for (int i = 0; i < parts.Length; i++) {
						if (!ErrorContext.IsEmpty(parts[i])) items.Add(parts[i].Trim());
					}
				}
			}
			return items;
		}
		
		/// <summary>
		/// The result is returned in result[0], which is set to "" first so callers get an empty
		/// string when nothing matches. The cursor is left at path after the call.
		/// </summary>
		internal bool TryReadFirstValue(String path, String attribute, String[] result) {
			bool found = false;
			result[0] = "";
			try {
				Reader.Select(path);
				for (int i = 0; i < Reader.AttributeCount(); i++) {
					String value = Reader.GetAttributeValue(i);
					String name = Reader.GetAttributeName(i);
					// The loop does not stop on a match, so if the name appeared twice the last
					// value would be kept.
					if (name.Equals(attribute)) {
						result[0] = value.Trim();
						found = true;
					}
				}
			}
			catch(Exception) {
			}
			// Any exception from Select or the attribute reads is swallowed, and the result is
			// whatever was found before it.
			return found;
		}
		
		/// <summary>
		/// Builds a ContactEntry from the children of the element at path, handing repeated
		/// elements to the per-type helpers.
		/// </summary>
		internal ContactEntry ParseContact(IRequestContext context, String path) {
			ContactEntry contact = new ContactEntry();
			if (!Reader.GetCurrentPath().Equals(path)) Reader.Select(path);
			// Link positions start at 1 for the XPath predicate, while the two helper indexes
			// start at 0 because those helpers add 1 themselves.
			int linkIndex = 1;
			int userFieldIndex = 0;
			int propertyIndex = 0;
			for (int i = 0; i < Reader.ChildCount(); i++) {
				String name = Reader.GetChildName(i);
				String text = Reader.GetChildText(i);
				if (name.Equals("gd:name")) {
					Reader.Select("./gd:name");
					for (int j = 0; j < Reader.ChildCount(); j++) {
						String partName = Reader.GetChildName(j);
						String partText = Reader.GetChildText(j);
						if (partName.Equals("gd:fullName")) contact.SetFullName(partText);
						else if (partName.Equals("gd:namePrefix")) contact.SetNamePrefix(partText);
						else if (partName.Equals("gd:givenName")) contact.SetGivenName(partText);
						else if (partName.Equals("gd:additionalName")) contact.SetAdditionalName(partText);
						else if (partName.Equals("gd:familyName")) contact.SetFamilyName(partText);
						else if (partName.Equals("gd:nameSuffix")) contact.SetNameSuffix(partText);
					}
					Reader.Select("..");
				}
				else if (name.Equals("gContact:billingInformation")) contact.SetBillingInfo(text);
				else if (name.Equals("gContact:birthday")) {
					Reader.Select("./gContact:birthday");
					contact.SetBirthday(Reader.GetAttribute("when"));
					Reader.Select("..");
				}
				else if (name.Equals("gContact:gender")) {
					Reader.Select("./gContact:gender");
					contact.SetGender(Reader.GetAttribute("value"));
					Reader.Select("..");
				}
				else if (name.Equals("gd:organization")) {
					Reader.Select("./gd:organization");
					for (int j = 0; j < Reader.ChildCount(); j++) {
						String partName = Reader.GetChildName(j);
						String partText = Reader.GetChildText(j);
						if (partName.Equals("gd:orgName")) contact.SetOrgName(partText);
						else if (partName.Equals("gd:orgTitle")) contact.SetOrgTitle(partText);
					}
					Reader.Select("..");
				}
				else if (name.Equals("gContact:nickname")) contact.SetNickname(text);
				else if (name.Equals("content")) contact.SetContent(text);
				else if (name.Equals("link")) {
					Reader.Select("./link[" + linkIndex + "]");
					String rel = Reader.GetAttribute("rel");
					if (!ErrorContext.IsEmpty(rel)) {
						if (rel.Equals("self")) contact.SetSelfLink(Reader.GetAttribute("href"));
						else if (rel.Equals("edit")) contact.SetEditLink(Reader.GetAttribute("href"));
						else if (rel.Equals("http://schemas.google.com/contacts/2008/rel#photo")) {
							contact.SetPhoto(Reader.GetAttribute("href"));
						}
					}
					linkIndex++;
					Reader.Select("..");
				}
				else if (name.Equals("gd:email")) ParseEmail(contact);
				else if (name.Equals("gd:phoneNumber")) ParsePhoneNumber(contact);
				else if (name.Equals("gd:structuredPostalAddress")) this.ParseAddress(contact);
				else if (name.Equals("gContact:relation")) ParseRelation(contact);
				else if (name.Equals("gContact:website")) this.ParseWebsite(contact);
				else if (name.Equals("gContact:event")) ParseEvent(contact);
				else if (name.Equals("gContact:groupMembershipInfo")) ParseGroupMembership(contact);
				else if (name.Equals("gd:im")) ParseInstantMessage(contact);
				else if (name.Equals("gContact:userDefinedField")) {
					ParseUserDefinedField(contact, context, userFieldIndex);
					userFieldIndex++;
				}
				else if (name.Equals("gd:extendedProperty")) {
					this.ParseExtendedProperty(contact, context, propertyIndex);
					propertyIndex++;
				}
			}
			return contact;
		}
		
		/// <summary>
		/// Builds a ContactGroup from the element at path using the same cursor and link counting
		/// as ParseContact.
		/// </summary>
		internal ContactGroup ParseGroup(IRequestContext context, String path) {
			ContactGroup group = new ContactGroup();
			if (!Reader.GetCurrentPath().Equals(path)) Reader.Select(path);
			int linkIndex = 1;
			int propertyIndex = 0;
			for (int i = 0; i < Reader.ChildCount(); i++) {
				String name = Reader.GetChildName(i);
				String text = Reader.GetChildText(i);
				if (name.Equals("title")) {
					// Titles such as "System Group: Contacts" are split on ": " and only the part
					// after the prefix is kept; any other title is used whole.
					String[] parts = StringHelper.Substring(text, ": ");
					if (parts.Length > 1 && parts[0].Equals("System Group")) group.SetTitle(parts[1]);
					else group.SetTitle(text);
				}
				else if (name.Equals("link")) {
					Reader.Select("./link[" + linkIndex + "]");
					String rel = Reader.GetAttribute("rel");
					if (!ErrorContext.IsEmpty(rel)) {
						if (rel.Equals("self")) group.SetSelfLink(Reader.GetAttribute("href"));
						else if (rel.Equals("edit")) group.SetEditLink(Reader.GetAttribute("href"));
					}
					linkIndex++;
					Reader.Select("..");
				}
				else if (name.Equals("gContact:systemGroup")) group.SetSystemGroup(true);
				else if (name.Equals("gd:extendedProperty")) {
					this.ParseExtendedProperty(group, context, propertyIndex);
					propertyIndex++;
				}
			}
			return group;
		}
		
		/// <summary>
		/// Reads the editlink and etag inputs and sends a request with the DeleteAction verb to the
		/// edit link, using API version 3.0.
		/// </summary>
		internal void UpdateContact(IRequestContext context) {
			Context = context;
			String authToken = GetAuthToken(context, ContactsProjection);
			String editLink = context.GetInput("editlink");
			String etag = context.GetInput("etag");
			ObjectMap headers = new ObjectMap();
			// An etag makes the request conditional on that version; without one, "*" matches any
			// current version.
			if (!ErrorContext.IsEmpty(etag)) headers.Put("If-Match", etag);
			else headers.Put("If-Match", "*");
			SendRequestWithHeadersVersion(GoogleServiceBase.DeleteAction, null, authToken, editLink, headers, "3.0");
			// These outputs are set only after the send call returns without throwing.
			context.SetOutput("editlink", editLink);
			context.SetOutput("success", "true");
			context.Flush();
		}
		
		/// <summary>
		/// Output names and their descriptions for contact results, kept as one string of output
		/// elements.
		/// </summary>
		protected internal static string OutputSchema = "<output name=etag                        desc='Note, the quotation marks are part of the etag.' /><output name=id                          desc='The id of the contact.' /><output name=updated                     desc='The last update time.' /><output name=fullname                    desc='The full name of the contact.' /><output name=nameprefix                  desc='The name prefix of the contact.' /><output name=givenname                   desc='The first name of the contact.' /><output name=additionalname              desc='The middle name of the contact.' /><output name=familyname                  desc='The last name of the contact.' /><output name=namesuffix                  desc='The name suffix of the contact.' /><output name=nickname                    desc='The nickname of the contact.' /><output name=billinginfo                 desc='The billing information of the contact.' /><output name=birthday                    desc='The birthday of the contact.' /><output name=gender                      desc='The gender of the person represented by the contact.' /><output name=notes                       desc='The notes added for the contact.' /><output name=orgname                     desc='The name of the organization the contact belongs to.' /><output name=orgtitle                    desc='The title of the contact in the organization.' /><output name=photo                       desc='The photo link of the contact.' /><output name=event_customtype#           desc='The custom event type of the contact.' /><output name=event_custom#               desc='The custom event value of the contact.' /><output name=event_anniversary#          desc='The anniversaries of the contact.' /><output name=group#                      desc='The group the contact belongs to.' /><output name=email_home#                 desc='The home email of the contact.' /><output name=email_work#                 desc='The work email of the contact.' /><output name=email_customtype#           desc='The custom email type of the contact.' /><output name=email_custom#               desc='The custom email value of the contact.' /><output name=phonenumber_home#           desc='The home phone number of the contact.' /><output name=phonenumber_work#           desc='The work phone number of the contact.' /><output name=phonenumber_mobile#         desc='The mobile phone number of the contact.' /><output name=phonenumber_googlevoice#    desc='The google voice phone number of the contact.' /><output name=phonenumber_customtype#     desc='The custom phone number type of the contact.' /><output name=phonenumber_custom#         desc='The custom phone number value of the contact.' /><output name=homefax#                    desc='The home fax of the contact.' /><output name=workfax#                    desc='The work fax of the contact.' /><output name=pager#                      desc='The pager of the contact.' /><output name=address_home#               desc='The home address of the contact.' /><output name=address_home_city#          desc='The home city of the contact.' /><output name=address_home_country#       desc='The home country of the contact.' /><output name=address_home_postcode#      desc='The home postcode of the contact.' /><output name=address_home_region#        desc='The home region of the contact.' /><output name=address_home_street#        desc='The home street of the contact.' /><output name=address_work#               desc='The work address of the contact.' /><output name=address_work_city#          desc='The work city of the contact.' /><output name=address_work_country#       desc='The work country of the contact.' /><output name=address_work_postcode#      desc='The work postcode of the contact.' /><output name=address_work_region#        desc='The work region of the contact.' /><output name=address_work_street#        desc='The work street of the contact.' /><output name=address_customtype#         desc='The custom address type of the contact.' /><output name=address_custom#              desc='The custom address of the contact.' /><output name=address_custom_city#         desc='The custom city of the contact.' /><output name=address_custom_country#      desc='The custom country of the contact.' /><output name=address_custom_postcode#     desc='The custom postcode of the contact.' /><output name=address_custom_region#       desc='The custom region of the contact.' /><output name=address_custom_street#       desc='The custom street of the contact.' /><output name=relation_assistant#         desc='The assistant of the contact.' /><output name=relation_brother#           desc='The brother of the contact.' /><output name=relation_child#             desc='The child of the contact.' /><output name=relation_domesticpartner#   desc='The domestic partner of the contact.' /><output name=relation_father#            desc='The father of the contact.' /><output name=relation_friend#            desc='The friend of the contact.' /><output name=relation_manager#           desc='The manager of the contact.' /><output name=relation_mother#            desc='The mother of the contact.' /><output name=relation_parent#            desc='The parent of the contact.' /><output name=relation_partner#           desc='The partner of the contact.' /><output name=relation_referredby#        desc='The referred by of the contact.' /><output name=relation_relative#          desc='The relative of the contact.' /><output name=relation_sister#            desc='The sister of the contact.' /><output name=relation_spouse#            desc='The spouse of the contact.' /><output name=relation_customtype#        desc='The custom relation type of the contact.' /><output name=relation_custom#            desc='The custom relation value of the contact.' /><output name=website_homepage#           desc='The homepage website of the contact.' /><output name=website_blog#               desc='The work website of the contact.' /><output name=website_profile#            desc='The profile website of the contact.' /><output name=website_home#               desc='The home website of the contact.' /><output name=website_work#               desc='The work website of the contact.' /><output name=website_ftp#                desc='The ftp website of the contact.' /><output name=website_customtype#         desc='The custom website type of the contact.' /><output name=website_custom#             desc='The custom website value of the contact.' /><output name=im_googletalk#              desc='The Google Talk IM of the contact.' /><output name=im_aim#                     desc='The AIM IM of the contact.' /><output name=im_yahoo#                   desc='The Yahoo IM of the contact.' /><output name=im_skype#                   desc='The Skype IM of the contact.' /><output name=im_qq#                      desc='The QQ IM of the contact.' /><output name=im_msn#                     desc='The MSN IM of the contact.' /><output name=im_icq#                     desc='The ICQ IM of the contact.' /><output name=im_jabber#                  desc='The Jabber IM of the contact.' /><output name=im_customtype#              desc='The custom IM type of the contact.' /><output name=im_custom#                  desc='The custom IM value of the contact.' /><output name=selflink                    desc='The self link of the contact.' /><output name=editlink                    desc='The edit link of the contact.' />";
		
		public ContactsFeedClient() {
		}
	}
}
