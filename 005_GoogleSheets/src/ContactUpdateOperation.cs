/*
 * Updates one Google contact: it fetches the entry at the editlink input, parses it into a
 * ContactEntry, applies the supplied inputs to that object, and sends the whole entry back with an
 * If-Match header. Single-value fields are overwritten only when their input is present. Each
 * repeating group replaces the stored entries of every type the request names and keeps the other
 * types. One ObjectList, seenKeys, is cleared and reused by each repeating section. The server's
 * reply is loaded back into Reader and parsed by ParseFeed to produce the outputs, after a success
 * output is added.
 */
using System;

namespace GoogleSheets
{
	class ContactUpdateOperation : ContactsFeedClient, IApiMethod
	{
		public void Execute(IRequestContext context)
		{
			if (ErrorContext.s())
			{
				ErrorContext.OU(context, null);
			}
			this.agt = context;

			// The token is requested for the contacts projection and is reused for both the fetch
			// and the later update.
			string authToken = this.GetAuthToken(context, ContactsFeedClient.ContactsProjection);
			string editLink = context.GetInput("editlink");
			// Fetches the current entry with protocol version "3.0", so the update starts from the
			// server's copy and fields the request does not mention survive.
			string response = this.SendRequestWithVersion(GoogleServiceBase.GetAction, null, authToken, editLink, "3.0");
			// A response for which fY is true is reported as a missing contact instead of being
			// handed to the parser.
			if (ErrorContext.fY(response))
			{
				throw ApiErrorFactory.Create("ContactUpdateException", "The contact specified cannot be found.");
			}
			// Reader is replaced on every call, and ParseContact reads from it, so it must be
			// loaded with the fetched response before the entry is parsed.
			this.Reader = new FeedCacheSettings();
			this.Reader.oc(true);
			this.Reader.ow("CacheContent=true");
			this.Reader.oT(response);
			// Every later change is applied to this parsed object until ToXml serialises it for
			// the update request.
			ContactEntry contact = this.ParseContact(context, "/entry");
			string etag = context.GetInput("etag");
			// If-Match makes the write conditional: a supplied etag lets the server refuse the
			// update when the contact changed after that etag was read, while "*" matches any
			// current version and so overwrites without that check.
			ObjectMap headers = new ObjectMap();
			if (!ErrorContext.fY(etag))
			{
				headers.p("If-Match", etag);
			}
			else
			{
				headers.p("If-Match", "*");
			}

			string fullName = context.GetInput("fullname");
			string namePrefix = context.GetInput("namePrefix");
			string givenName = context.GetInput("givenName");
			string additionalName = context.GetInput("additionalName");
			string familyName = context.GetInput("familyName");
			string nameSuffix = context.GetInput("nameSuffix");
			// A full name takes precedence: when fullname is present, every name-part input is
			// ignored and the stored parts are blanked so they cannot contradict it; fullname "Ann
			// Lee" with givenName "Bob" leaves the given name empty.
			if (fullName != null)
			{
				// Only the exact empty string is rejected here; a null fullname skips this branch
				// entirely and lets the name parts apply.
				if (fullName.Equals(""))
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "The name of the contact must be specified.");
				}
				contact.SetFullName(fullName);
				contact.SetNamePrefix("");
				contact.SetGivenName("");
				contact.SetAdditionalName("");
				contact.SetFamilyName("");
				contact.SetNameSuffix("");
			}
			else if (namePrefix != null || givenName != null || additionalName != null || familyName != null || nameSuffix != null)
			{
				// Without fullname, the request fails only when fY is true for all five parts;
				// otherwise just the non-null parts are written, so givenName alone changes the
				// first name and keeps the stored family name.
				if (ErrorContext.fY(namePrefix) && ErrorContext.fY(givenName) && ErrorContext.fY(additionalName) && ErrorContext.fY(familyName) && ErrorContext.fY(nameSuffix))
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "The name of the contact must be specified.");
				}
				if (namePrefix != null)
				{
					contact.SetNamePrefix(namePrefix);
				}
				if (givenName != null)
				{
					contact.SetGivenName(givenName);
				}
				if (additionalName != null)
				{
					contact.SetAdditionalName(additionalName);
				}
				if (familyName != null)
				{
					contact.SetFamilyName(familyName);
				}
				if (nameSuffix != null)
				{
					contact.SetNameSuffix(nameSuffix);
				}
			}
			// Each remaining single-value field is overwritten only when its input is non-null, so
			// leaving an input out keeps the stored value; notes is written as the entry content.
			string nickname = context.GetInput("nickname");
			if (nickname != null)
			{
				contact.SetNickname(nickname);
			}
			string orgName = context.GetInput("orgname");
			if (orgName != null)
			{
				contact.SetOrgName(orgName);
			}
			string orgTitle = context.GetInput("orgtitle");
			if (orgTitle != null)
			{
				contact.SetOrgTitle(orgTitle);
			}
			string billingInfo = context.GetInput("billinginfo");
			if (billingInfo != null)
			{
				contact.SetBillingInfo(billingInfo);
			}
			string gender = context.GetInput("gender");
			if (gender != null)
			{
				contact.SetGender(gender);
			}
			string birthday = context.GetInput("birthday");
			if (birthday != null)
			{
				contact.SetBirthday(birthday);
			}
			string notes = context.GetInput("notes");
			if (notes != null)
			{
				contact.SetContent(notes);
			}

			// seenKeys records which types the current section has already cleared, and it is
			// emptied before each section, so a type seen in one section never suppresses clearing
			// in another.
			ObjectList seenKeys = new ObjectList();
			int eventTypeCount = context.GetInputCount("eventtype");
			string eventKey;
			// Event values are read from "event" inputs when any exist, otherwise from "when", the
			// name that GetInfo advertises.
			if (context.GetInputCount("event") > 0)
			{
				eventKey = "event";
			}
			else
			{
				eventKey = "when";
			}
			
			int eventCount = context.GetInputCount(eventKey);
			seenKeys.Clear();
			// Values are read as key#1, key#2 and so on and paired by position with type#n. The
			// first time a type appears, every stored field of that type is removed before values
			// are appended. With stored HOME and WORK entries and one HOME input, HOME is replaced
			// and WORK stays.
			for (int i = 0; i < eventCount; i++)
			{
				string eventValue = context.GetInput(eventKey + "#" + (i + 1));
				// More values than types aborts the whole update before anything is sent, while
				// extra types beyond the value count are never read; two values with one type
				// throws at i = 1.
				if (i >= eventTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of Event Types and Event Values");
				}
				EventType eventType = EventType.Parse(context.GetInput("eventtype#" + (i + 1)));
				if (!seenKeys.Contains(eventType))
				{
					contact.RemoveCustomFieldsOfType(eventType);
					seenKeys.Add(eventType);
				}
				// A value for which fY is false is added; an exact empty string removes all fields
				// of this type again, including ones added at earlier positions of the same type
				// in this loop.
				if (!ErrorContext.fY(eventValue))
				{
					contact.AddCustomField(eventValue, eventType);
				}
				else if (eventValue != null && eventValue.Equals(""))
				{
					contact.RemoveCustomFieldsOfType(eventType);
				}
			}

			int emailTypeCount = context.GetInputCount("emailaddresstype");
			int emailCount = context.GetInputCount("emailaddress");
			seenKeys.Clear();
			bool isPrimary;
			for (int i = 0; i < emailCount; i++)
			{
				string email = context.GetInput("emailaddress#" + (i + 1));
				if (i >= emailTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of Email Types and Email Values");
				}
				EmailAddressType emailType = EmailAddressType.Parse(context.GetInput("emailaddresstype#" + (i + 1)));
				if (!seenKeys.Contains(emailType))
				{
					contact.RemoveEmailsOfType(emailType);
					seenKeys.Add(emailType);
				}
				// A null email is skipped, but its type was already cleared above, so naming a
				// type without a value deletes the stored emails of that type.
				if (email != null)
				{
					isPrimary = false;
					// Only position 0 can become primary, and only when the contact has no primary
					// email left after the removals; every later email is added as non-primary.
					if (!contact.HasPrimaryEmail() && i == 0)
					{
						isPrimary = true;
					}
					contact.AddEmail(email, emailType, isPrimary);
				}
			}

			int phoneTypeCount = context.GetInputCount("phonenumbertype");
			int phoneCount = context.GetInputCount("phonenumber");
			seenKeys.Clear();
			for (int i = 0; i < phoneCount; i++)
			{
				string phone = context.GetInput("phonenumber#" + (i + 1));
				if (i >= phoneTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of PhoneNumber Types and PhoneNumber Values");
				}
				PhoneNumberType phoneType = PhoneNumberType.Parse(context.GetInput("phonenumbertype#" + (i + 1)));
				// Phones follow the same rules as emails: each named type is cleared once, and
				// only the first position may become primary.
				if (!seenKeys.Contains(phoneType))
				{
					contact.RemovePhonesOfType(phoneType);
					seenKeys.Add(phoneType);
				}
				if (phone != null)
				{
					isPrimary = false;
					if (!contact.HasPrimaryPhone() && i == 0)
					{
						isPrimary = true;
					}
					contact.AddPhone(phone, phoneType, isPrimary);
				}
			}

			int addressTypeCount = context.GetInputCount("addresstype");
			int addressCount = context.GetInputCount("address");
			seenKeys.Clear();
			for (int i = 0; i < addressCount; i++)
			{
				string address = context.GetInput("address#" + (i + 1));
				if (i >= addressTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of Address Types and Address Values");
				}
				EmailAddressType addressType = EmailAddressType.Parse(context.GetInput("addresstype#" + (i + 1)));
				if (!seenKeys.Contains(addressType))
				{
					contact.RemoveAddressesOfType(addressType);
					seenKeys.Add(addressType);
				}
				if (address != null)
				{
					isPrimary = false;
					if (!contact.HasPrimaryAddress() && i == 0)
					{
						isPrimary = true;
					}
					contact.AddAddress(address, addressType, isPrimary);
				}
			}

			int relationTypeCount = context.GetInputCount("relationtype");
			string relationKey;
			// Relation values come from "relation" inputs when any exist, otherwise from "person",
			// as GetInfo names them; relations carry no primary flag.
			if (context.GetInputCount("relation") > 0)
			{
				relationKey = "relation";
			}
			else
			{
				relationKey = "person";
			}
			
			int relationCount = context.GetInputCount(relationKey);
			seenKeys.Clear();
			for (int i = 0; i < relationCount; i++)
			{
				string relation = context.GetInput(relationKey + "#" + (i + 1));
				if (i >= relationTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of Relation Types and Relation Values");
				}
				RelationType relationType = RelationType.Parse(context.GetInput("relationtype#" + (i + 1)));
				if (!seenKeys.Contains(relationType))
				{
					contact.RemoveRelationsOfType(relationType);
					seenKeys.Add(relationType);
				}
				if (relation != null)
				{
					contact.AddRelation(relation, relationType);
				}
			}

			int websiteTypeCount = context.GetInputCount("websitetype");
			int websiteCount = context.GetInputCount("website");
			seenKeys.Clear();
			for (int i = 0; i < websiteCount; i++)
			{
				string website = context.GetInput("website#" + (i + 1));
				if (i >= websiteTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of Website Types and Website Values");
				}
				WebsiteType websiteType = WebsiteType.Parse(context.GetInput("websitetype#" + (i + 1)));
				if (!seenKeys.Contains(websiteType))
				{
					contact.RemoveWebsitesOfType(websiteType);
					seenKeys.Add(websiteType);
				}
				if (website != null)
				{
					isPrimary = false;
					if (!contact.HasPrimaryWebsite() && i == 0)
					{
						isPrimary = true;
					}
					contact.AddWebsite(website, websiteType, isPrimary);
				}
			}

			int imTypeCount = context.GetInputCount("imtype");
			int imCount = context.GetInputCount("im");
			seenKeys.Clear();
			// IM entries are grouped by protocol instead of a type, with the same clear-once and
			// first-position-primary rules.
			for (int i = 0; i < imCount; i++)
			{
				string im = context.GetInput("im#" + (i + 1));
				if (i >= imTypeCount)
				{
					throw ApiErrorFactory.Create("ContactUpdateException", "You must specify an equal number of IM Types and IM Values");
				}
				ImProtocol protocol = ImProtocol.Parse(context.GetInput("imtype#" + (i + 1)));
				if (!seenKeys.Contains(protocol))
				{
					contact.RemoveInstantMessagesOfProtocol(protocol);
					seenKeys.Add(protocol);
				}
				if (im != null)
				{
					isPrimary = false;
					if (!contact.HasPrimaryInstantMessage() && i == 0)
					{
						isPrimary = true;
					}
					contact.AddInstantMessage(im, protocol, isPrimary);
				}
			}

			int groupCount = context.GetInputCount("group");
			// Any group input replaces the whole membership list at once, instead of clearing per
			// type as the sections above do.
			if (groupCount > 0)
			{
				contact.ClearGroupMemberships();
			}
			for (int i = 0; i < groupCount; i++)
			{
				string group = context.GetInput("group#" + (i + 1));
				if (!ErrorContext.fY(group))
				{
					contact.AddGroupMembership(group);
				}
				else if (group != null && group.Equals(""))
				{
					// An empty-string group clears again in the middle of the loop: group#1 "a"
					// then group#2 "" ends with no groups, while group#1 "" then group#2 "b" ends
					// with only "b".
					contact.ClearGroupMemberships();
				}
			}

			int userDefinedNameCount = context.GetInputCount("userdefinedname");
			int userDefinedValueCount = context.GetInputCount("userdefinedvalue");
			// Names and values are paired by index, so their counts must match exactly, unlike the
			// value/type sections above.
			if (userDefinedNameCount != userDefinedValueCount)
			{
				throw ApiErrorFactory.Create("ContactUpdateException", "The UserDefinedName count must equal the UserDefinedValue count.");
			}
			seenKeys.Clear();
			for (int i = 0; i < userDefinedNameCount; i++)
			{
				string userDefinedName = context.GetInput("userdefinedname", i);
				string userDefinedValue = context.GetInput("userdefinedvalue", i);
				// Duplicate detection is case-insensitive through ToLower: "Color" then "color"
				// removes the stored property once and then adds both entries.
				if (!seenKeys.Contains(userDefinedName.ToLower()))
				{
					contact.RemoveExtendedProperty(userDefinedName);
					seenKeys.Add(userDefinedName.ToLower());
				}
				contact.AddExtendedProperty(userDefinedName, userDefinedValue);
			}

			int propertyNameCount = context.GetInputCount("extendedpropertyname");
			int propertyValueCount = context.GetInputCount("extendedpropertyvalue");
			int propertyTypeCount = context.GetInputCount("extendedpropertytype");
			if (propertyNameCount != propertyValueCount)
			{
				throw ApiErrorFactory.Create("ContactUpdateException", "The ExtendedPropertyName count must equal the ExtendPropertyValue count.");
			}
			seenKeys.Clear();
			for (int i = 0; i < propertyNameCount; i++)
			{
				string propertyName = context.GetInput("extendedpropertyname", i);
				string propertyValue = context.GetInput("extendedpropertyvalue", i);
				// Missing type inputs default to KeyValuePair, so fewer types than names is
				// accepted.
				ExtendedPropertyType type = ((i >= propertyTypeCount) ? ExtendedPropertyType.KeyValuePair : ExtendedPropertyType.Parse(context.GetInput("extendedpropertytype", i)));
				if (!seenKeys.Contains(propertyName.ToLower()))
				{
					contact.RemoveCustomItem(propertyName);
					seenKeys.Add(propertyName.ToLower());
				}
				contact.AddItem(propertyName, propertyValue, type);
			}

			// The update goes to the edit link read from the fetched entry, not to the editlink
			// input, and carries the If-Match header and version "3.0".
			response = this.SendRequestWithHeadersVersion(GoogleServiceBase.UpdateAction, contact.ToXml(), authToken, contact.GetEditLink(), headers, "3.0");
			// Reader is prepared with the same calls as before but is given the update response,
			// so ParseFeed writes outputs from what the server returned.
			this.Reader.qb();
			this.Reader.oc(true);
			this.Reader.ow("CacheContent=true");
			this.Reader.oT(response);
			context.AddOutput("success", "true");
			this.ParseFeed(context, ContactsFeedClient.KindContact, false);
		}

		/// <summary>
		/// Returns the XML description of this operation's inputs and outputs; Execute does not
		/// read it.
		/// </summary>
		public string GetInfo()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info desc='Updates a Google contact.'>");
			builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
			builder.Append(GoogleServiceBase.AuthTokenInputXml);
			builder.Append(GoogleServiceBase.EmailInputXml);
			builder.Append(GoogleServiceBase.PasswordInputXml);
			builder.Append("<input name=editlink                     desc='The editlink of the contact you want to update.' req=true />");
			builder.Append("<input name=etag                         desc='Sets this tag to avoid overwriting other ones' modifications of the contact. Use the ContactGet operation to get the ETag of the contact.' />");
			builder.Append("<input name=fullname                     desc='The fullname of the contact.' />");
			builder.Append("<input name=nameprefix                   desc='The name prefix of the contact.' />");
			builder.Append("<input name=givenname                    desc='The first name of the contact.' />");
			builder.Append("<input name=additionalname               desc='The middle name of the contact.' />");
			builder.Append("<input name=familyname                   desc='The last name of the contact.' />");
			builder.Append("<input name=namesuffix                   desc='The name suffix of the contact.' />");
			builder.Append("<input name=nickname                     desc='The nickname of the contact.' />");
			builder.Append("<input name=orgname                      desc='The name of the orgnization which the contact belongs to.' />");
			builder.Append("<input name=orgtitle                     desc='The title the contact has in the orgnization' />");
			builder.Append("<input name=billinginfo                  desc='The billing information of the contact.' />");
			builder.Append("<input name=birthday                     desc='The birthday of the contact.(yyyy-MM-dd)' />");
			builder.Append("<input name=gender                       desc='The gender of the person represented by the contact.' values='Female,Male' />");
			builder.Append("<input name=notes                        desc='The notes for the contact. ' />");
			builder.Append("<input name=eventtype#                   desc='The type of the event to create for the contact. Common values: ANNIVERSARY'  def='ANNIVERSARY' />");
			builder.Append("<input name=when#                        desc='The time of the event to create.(yyyy-MM-dd)'  />");
			builder.Append("<input name=emailaddresstype#            desc='The type of email for contact. Common values: HOME, WORK' def='HOME' />");
			builder.Append("<input name=emailaddress#                desc='The email address of the contact.' />");
			builder.Append("<input name=phonenumbertype#             desc='The type of phone number for the contact. Common values: MOBILE, HOME, GOOGLEVOICE, WORKFAX, HOMEFAX, WORK, PAGER' def='HOME' />");
			builder.Append("<input name=phonenumber#                 desc='The phone number of the contact.'  />");
			builder.Append("<input name=addresstype#                 desc='The type of address for the contact. Common values: HOME, WORK'  def='HOME' />");
			builder.Append("<input name=address#                     desc='The address of the contact.' />");
			builder.Append("<input name=relationtype#                desc='The person's relationship to the contact. Common values: ASSISTANT, BROTHER, CHILD, DOMESTIC-PARTNER, FATHER, FRIEND, MANAGER, MOTHER, PARENT, PARTNER, REFERRED-BY, RELATIVE, SISTER, SPOUSE'  def='SPOUSE' />");
			builder.Append("<input name=person#                      desc='The person who is related to the contact.' />");
			builder.Append("<input name=websitetype#                 desc='The type of website for the contact. Common values: HOMEPAGE, BLOG, PROFILE, HOME, WORK, FTP'  def='HOMEPAGE'  />");
			builder.Append("<input name=website#                     desc='The website of the contact.' />");
			builder.Append("<input name=imtype#                      desc='The instant messaging protocol for the contact. Common values: GOOGLETALK, AIM, YAHOO, SKYPE, MSN, ICQ, JABBER, QQ'  def='GOOGLETALK' />");
			builder.Append("<input name=im#                          desc='The instant messaging number or screen name of the contact.' />");
			builder.Append("<input name=group#                       desc='Assigns the contact to a group. Here is the group id needed. You can use ContactGroupList to find the ID for the specified group.' />");
			builder.Append("<input name=userdefinedname#             desc='Adds custom field name for the contact.' />");
			builder.Append("<input name=userdefinedvalue#            desc='Adds custom field value for the contact.' />");
			builder.Append("<input name=extendedpropertytype#        desc='The type of the extended property to associate with the contact.'  values='KEYVALUEPAIR, XMLBLOB'  def='KEYVALUEPAIR' />");
			builder.Append("<input name=extendedpropertyname#        desc='The name of the extended property to associate with the contact. Each contact may have at most ten (10) extended properties associated.' />");
			builder.Append("<input name=extendedpropertyvalue#       desc='The value of the extended property to associate with the contact. Each contact may have at most ten (10) extended properties associated.' />");
			builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			builder.Append("<output name=success                     desc='True if the contact is updated successfully.' />");
			builder.Append(ContactsFeedClient.OutputSchema);
			builder.Append("</mirorel:info>");
			return builder.ToString();
		}
	}
}
