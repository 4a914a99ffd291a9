/*
 * Holds one contact's name parts, scalar details and lists of sub-records, and turns them into two
 * outputs. ToXml builds an Atom entry string in the gd and gContact namespaces, and WriteFields
 * pushes named values into an IRequestContext. Each sub-record class renders its own XML fragment
 * and its own request fields, so this class only walks its lists in a fixed order and casts the
 * items back to their types. The Add methods append items, the Remove methods rebuild a list
 * without the matching items, and the HasPrimary methods scan for a primary flag.
 */
using System;
namespace GoogleSheets
{
	internal sealed class ContactEntry : ExtendedPropertyHolder
	{
		/// <summary>
		/// Used in the XML only when all five structured name parts are empty; WriteFields always
		/// sends it, even when it is empty.
		/// </summary>
		private string fullName = "";
		private string namePrefix = "";
		private string givenName = "";
		private string additionalName = "";
		private string familyName = "";
		private string nameSuffix = "";
		/// <summary>
		/// Rendered as the Atom text content in ToXml and sent to the request under the key notes.
		/// </summary>
		private string content = "";
		private string nickname = "";
		private string billingInfo = "";
		/// <summary>
		/// Holds yyyy-MM-dd text when SetBirthday could parse its input, otherwise the input
		/// exactly as given.
		/// </summary>
		private string birthday = "";
		private string gender = "";
		private string orgName = "";
		private string orgTitle = "";
		/// <summary>
		/// selfLink, editLink and photo never appear in ToXml; they reach the request only through
		/// WriteFields.
		/// </summary>
		private string selfLink = "";
		private string editLink = "";
		private string photo = "";
		/// <summary>
		/// Each list holds a single item type, and only this class's own Add methods fill it, which
		/// is why the casts in ToXml, WriteFields and the Remove methods hold. groupMemberships
		/// holds plain href strings rather than objects.
		/// </summary>
		private ObjectList emails = new ObjectList();
		private ObjectList instantMessages = new ObjectList();
		private ObjectList phoneNumbers = new ObjectList();
		private ObjectList addresses = new ObjectList();
		private ObjectList groupMemberships = new ObjectList();
		private ObjectList websites = new ObjectList();
		private ObjectList relations = new ObjectList();
		private ObjectList events = new ObjectList();
		private ObjectList userDefinedFields = new ObjectList();
		/// <summary>
		/// Filled by AddItem and emptied by RemoveCustomItem, while userDefinedFields is filled by
		/// AddExtendedProperty and emptied by RemoveExtendedProperty.
		/// </summary>
		private ObjectList extendedProperties = new ObjectList();
		/// <summary>
		/// Appends the entry header, then the name block and the optional scalar elements, then
		/// every list item in a fixed order, and closes with the group memberships. Element text
		/// goes through ErrorContext.EscapeXml. Attribute values go through SecurityElement.Escape,
		/// which replaces quotes, ampersands and angle brackets so that a value cannot close the
		/// single-quoted attribute.
		/// </summary>
		public System.String ToXml()
		{
			TextBuilder builder = new TextBuilder();
			// These three prefixes are the ones every fragment appended below uses, including the
			// fragments built by the sub-record classes.
			builder.Append("<atom:entry xmlns:atom='http://www.w3.org/2005/Atom' xmlns:gContact='http://schemas.google.com/contact/2008' xmlns:gd='http://schemas.google.com/g/2005'>");
			builder.Append("<atom:category scheme='http://schemas.google.com/g/2005#kind' term='http://schemas.google.com/contact/2008#contact' />");
			builder.Append("<gd:name>");
			int num;
			System.String text;
			// The name block holds either fullName alone or the structured parts, never both. For
			// example, givenName 'Ann' and familyName 'Lee' with fullName 'Ann Lee' produce only
			// the givenName and familyName elements. When every part is empty, gd:name wraps a
			// single gd:fullName element.
			bool flag = !(this.namePrefix.Equals("")) || !(this.givenName.Equals("")) || !(this.additionalName.Equals("")) || !(this.familyName.Equals("")) || !(this.nameSuffix.Equals(""));
			if (!flag)
			{
				builder.Append("<gd:fullName>" + ErrorContext.EscapeXml(this.fullName) + "</gd:fullName>");
			}
			else
			{
				flag = !(this.namePrefix.Equals(""));
				if (flag)
				{
					builder.Append("<gd:namePrefix>" + ErrorContext.EscapeXml(this.GetNamePrefix()) + "</gd:namePrefix>");
				}
				flag = !(this.givenName.Equals(""));
				if (flag)
				{
					builder.Append("<gd:givenName>" + ErrorContext.EscapeXml(this.GetGivenName()) + "</gd:givenName>");
				}
				flag = !(this.additionalName.Equals(""));
				if (flag)
				{
					builder.Append("<gd:additionalName>" + ErrorContext.EscapeXml(this.GetAdditionalName()) + "</gd:additionalName>");
				}
				flag = !(this.familyName.Equals(""));
				if (flag)
				{
					builder.Append("<gd:familyName>" + ErrorContext.EscapeXml(this.GetFamilyName()) + "</gd:familyName>");
				}
				flag = !(this.nameSuffix.Equals(""));
				if (flag)
				{
					builder.Append("<gd:nameSuffix>" + ErrorContext.EscapeXml(this.GetNameSuffix()) + "</gd:nameSuffix>");
				}
			}
			builder.Append("</gd:name>");
			flag = ErrorContext.IsNullOrEmpty(this.nickname);
			if (!flag)
			{
				builder.Append("<gContact:nickname>" + ErrorContext.EscapeXml(this.nickname) + "</gContact:nickname>");
			}
			flag = ErrorContext.IsNullOrEmpty(this.billingInfo);
			if (!flag)
			{
				builder.Append("<gContact:billingInformation>" + ErrorContext.EscapeXml(this.billingInfo) + "</gContact:billingInformation>");
			}
			flag = ErrorContext.IsNullOrEmpty(this.birthday);
			if (!flag)
			{
				// The birthday goes into a when attribute rather than element text, so it uses
				// attribute escaping instead of EscapeXml.
				builder.Append("<gContact:birthday when='" + System.Security.SecurityElement.Escape(this.birthday) + "'/>");
			}
			flag = ErrorContext.IsNullOrEmpty(this.gender);
			if (!flag)
			{
				// Gender is lowercased only here in the output. The stored value keeps its case,
				// and WriteFields sends it unchanged.
				builder.Append("<gContact:gender value='" + System.Security.SecurityElement.Escape(this.gender.ToLower()) + "'/>");
			}
			// One work organization element is written when the name, the title or both are
			// present; a missing one is left out inside it.
			flag = ErrorContext.IsNullOrEmpty(this.orgName) && ErrorContext.IsNullOrEmpty(this.orgTitle);
			if (!flag)
			{
				builder.Append("<gd:organization rel='http://schemas.google.com/g/2005#work'>");
				flag = ErrorContext.IsNullOrEmpty(this.orgName);
				if (!flag)
				{
					builder.Append("<gd:orgName>" + ErrorContext.EscapeXml(this.orgName) + "</gd:orgName>");
				}
				flag = ErrorContext.IsNullOrEmpty(this.orgTitle);
				if (!flag)
				{
					builder.Append("<gd:orgTitle>" + ErrorContext.EscapeXml(this.orgTitle) + "</gd:orgTitle>");
				}
				builder.Append("</gd:organization>");
			}
			flag = ErrorContext.IsNullOrEmpty(this.content);
			if (!flag)
			{
				builder.Append("<atom:content type='text'>");
				builder.Append(ErrorContext.EscapeXml(this.content));
				builder.Append("</atom:content>");
			}
			// An item whose main value is empty renders as an empty string and adds nothing. Order
			// here: emails, IMs, phones, addresses, events, relations, user-defined fields,
			// websites, extended properties, groups.
			for (num = 0; num < this.emails.Size(); num++)
			{
				builder.Append(((EmailAddress)this.emails.Get(num)).ToXml());
			}
			for (num = 0; num < this.instantMessages.Size(); num++)
			{
				builder.Append(((InstantMessage)this.instantMessages.Get(num)).ToXml());
			}
			for (num = 0; num < this.phoneNumbers.Size(); num++)
			{
				builder.Append(((PhoneNumber)this.phoneNumbers.Get(num)).ToXml());
			}
			for (num = 0; num < this.addresses.Size(); num++)
			{
				builder.Append(((PostalAddress)this.addresses.Get(num)).ToXml());
			}
			for (num = 0; num < this.events.Size(); num++)
			{
				builder.Append(((ContactEvent)this.events.Get(num)).ToXml());
			}
			for (num = 0; num < this.relations.Size(); num++)
			{
				builder.Append(((Relation)this.relations.Get(num)).ToXml());
			}
			for (num = 0; num < this.userDefinedFields.Size(); num++)
			{
				builder.Append(((UserDefinedField)this.userDefinedFields.Get(num)).ToXml());
			}
			for (num = 0; num < this.websites.Size(); num++)
			{
				builder.Append(((Website)this.websites.Get(num)).ToXml());
			}
			for (num = 0; num < this.extendedProperties.Size(); num++)
			{
				builder.Append(((ExtendedProperty)this.extendedProperties.Get(num)).ToXml());
			}
			// Group hrefs come last, each as a self-closing element with an escaped href
			// attribute.
			for (num = 0; num < this.groupMemberships.Size(); num++)
			{
				builder.Append("<gContact:groupMembershipInfo href='" + System.Security.SecurityElement.Escape((string)this.groupMemberships.Get(num)) + "'/>");
			}
			builder.Append("</atom:entry>");
			text = builder.ToString();
			return text;
		}
		public System.String GetFullName()
		{
			System.String text = this.fullName;
			return text;
		}
		/// <summary>
		/// The setters store the value as given, with no trimming or checks; only SetBirthday
		/// transforms its input.
		/// </summary>
		public void SetFullName(System.String value)
		{
			this.fullName = value;
		}
		public System.String GetNamePrefix()
		{
			System.String text = this.namePrefix;
			return text;
		}
		public void SetNamePrefix(System.String value)
		{
			this.namePrefix = value;
		}
		public System.String GetGivenName()
		{
			System.String text = this.givenName;
			return text;
		}
		public void SetGivenName(System.String value)
		{
			this.givenName = value;
		}
		public System.String GetAdditionalName()
		{
			System.String text = this.additionalName;
			return text;
		}
		public void SetAdditionalName(System.String value)
		{
			this.additionalName = value;
		}
		public System.String GetFamilyName()
		{
			System.String text = this.familyName;
			return text;
		}
		public void SetFamilyName(System.String value)
		{
			this.familyName = value;
		}
		public System.String GetNameSuffix()
		{
			System.String text = this.nameSuffix;
			return text;
		}
		public void SetNameSuffix(System.String value)
		{
			this.nameSuffix = value;
		}
		public System.String GetContent()
		{
			System.String text = this.content;
			return text;
		}
		public void SetContent(System.String value)
		{
			this.content = value;
		}
		public System.String GetNickname()
		{
			System.String text = this.nickname;
			return text;
		}
		public void SetNickname(System.String value)
		{
			this.nickname = value;
		}
		public System.String GetBirthday()
		{
			System.String text = this.birthday;
			return text;
		}
		/// <summary>
		/// Null or empty input leaves the earlier birthday in place rather than clearing it. Any
		/// other text is parsed by NumberFormatter.ParseDate and stored as yyyy-MM-dd. If parsing
		/// or formatting throws, the raw input is stored instead, so the output can carry a date in
		/// its original form.
		/// </summary>
		public void SetBirthday(System.String value)
		{
			bool flag = value != null && !(value.Equals(""));
			if (flag)
			{
				try
				{
					this.birthday = NumberFormatter.ParseDate(value).Format("yyyy-MM-dd");
				}
				catch (System.Exception)
				{
					this.birthday = value;
				}
			}
		}
		public System.String GetBillingInfo()
		{
			System.String text = this.billingInfo;
			return text;
		}
		public void SetBillingInfo(System.String value)
		{
			this.billingInfo = value;
		}
		public System.String GetGender()
		{
			System.String text = this.gender;
			return text;
		}
		public void SetGender(System.String value)
		{
			this.gender = value;
		}
		public System.String GetOrgName()
		{
			System.String text = this.orgName;
			return text;
		}
		public void SetOrgName(System.String value)
		{
			this.orgName = value;
		}
		public System.String GetOrgTitle()
		{
			System.String text = this.orgTitle;
			return text;
		}
		public void SetOrgTitle(System.String value)
		{
			this.orgTitle = value;
		}
		public System.String GetSelfLink()
		{
			System.String text = this.selfLink;
			return text;
		}
		public void SetSelfLink(System.String value)
		{
			this.selfLink = value;
		}
		public System.String GetEditLink()
		{
			System.String text = this.editLink;
			return text;
		}
		public void SetEditLink(System.String value)
		{
			this.editLink = value;
		}
		public System.String GetPhoto()
		{
			System.String text = this.photo;
			return text;
		}
		public void SetPhoto(System.String value)
		{
			this.photo = value;
		}
		/// <summary>
		/// Appends without checking for duplicates or for an existing primary address; callers can
		/// ask HasPrimaryEmail first.
		/// </summary>
		public void AddEmail(System.String address, EmailAddressType type, bool primary)
		{
			this.emails.Add(new EmailAddress(address, type, primary));
		}
		public int EmailCount()
		{
			int num = this.emails.Size();
			return num;
		}
		/// <summary>
		/// Copies the non-matching items into a new list, then clears the original and refills it.
		/// Indexes therefore never shift during the loop, and the survivors keep their order. The
		/// other Remove methods follow the same pattern.
		/// </summary>
		public void RemoveEmailsOfType(EmailAddressType type)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.emails.Size(); i++)
			{
				bool flag = ((EmailAddress)this.emails.Get(i)).GetLabelType() == type;
				if (!flag)
				{
					kept.Add(this.emails.Get(i));
				}
			}
			this.emails.Clear();
			this.emails.AddAll(kept);
		}
		/// <summary>
		/// Returns true at the first primary item and false for an empty list; the other HasPrimary
		/// methods work the same way.
		/// </summary>
		public bool HasPrimaryEmail()
		{
			for (int i = 0; i < this.emails.Size(); i++)
			{
				if (((EmailAddress)this.emails.Get(i)).IsPrimary())
				{
					return true;
				}
			}
			return false;
		}
		public void AddInstantMessage(System.String address, ImProtocol protocol, bool primary)
		{
			this.instantMessages.Add(new InstantMessage(address, protocol, primary));
		}
		public int InstantMessageCount()
		{
			int num = this.instantMessages.Size();
			return num;
		}
		public void RemoveInstantMessagesOfProtocol(ImProtocol protocol)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.instantMessages.Size(); i++)
			{
				bool flag = ((InstantMessage)this.instantMessages.Get(i)).GetProtocol() == protocol;
				if (!flag)
				{
					kept.Add(this.instantMessages.Get(i));
				}
			}
			this.instantMessages.Clear();
			this.instantMessages.AddAll(kept);
		}
		public bool HasPrimaryInstantMessage()
		{
			for (int i = 0; i < this.instantMessages.Size(); i++)
			{
				if (((InstantMessage)this.instantMessages.Get(i)).IsPrimary())
				{
					return true;
				}
			}
			return false;
		}
		public void AddPhone(System.String number, PhoneNumberType type, bool primary)
		{
			this.phoneNumbers.Add(new PhoneNumber(number, type, primary));
		}
		public int PhoneCount()
		{
			int num = this.phoneNumbers.Size();
			return num;
		}
		public void RemovePhonesOfType(PhoneNumberType type)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.phoneNumbers.Size(); i++)
			{
				bool flag = ((PhoneNumber)this.phoneNumbers.Get(i)).GetPhoneType() == type;
				if (!flag)
				{
					kept.Add(this.phoneNumbers.Get(i));
				}
			}
			this.phoneNumbers.Clear();
			this.phoneNumbers.AddAll(kept);
		}
		public bool HasPrimaryPhone()
		{
			for (int i = 0; i < this.phoneNumbers.Size(); i++)
			{
				if (((PhoneNumber)this.phoneNumbers.Get(i)).IsPrimary())
				{
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Stores only the formatted text and passes null for the structured parts, so
		/// PostalAddress.WriteFields later sends those nulls to the request.
		/// </summary>
		public void AddAddress(System.String formattedAddress, EmailAddressType type, bool primary)
		{
			this.addresses.Add(new PostalAddress(formattedAddress, null, null, null, null, null, type, primary));
		}
		public void AddDetailedAddress(System.String formattedAddress, System.String street, System.String postcode, System.String city, System.String region, System.String country, EmailAddressType type, bool primary)
		{
			this.addresses.Add(new PostalAddress(formattedAddress, street, postcode, city, region, country, type, primary));
		}
		public int AddressCount()
		{
			int num = this.addresses.Size();
			return num;
		}
		public void RemoveAddressesOfType(EmailAddressType type)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.addresses.Size(); i++)
			{
				bool flag = ((PostalAddress)this.addresses.Get(i)).GetAddressType() == type;
				if (!flag)
				{
					kept.Add(this.addresses.Get(i));
				}
			}
			this.addresses.Clear();
			this.addresses.AddAll(kept);
		}
		public bool HasPrimaryAddress()
		{
			for (int i = 0; i < this.addresses.Size(); i++)
			{
				if (((PostalAddress)this.addresses.Get(i)).IsPrimary())
				{
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// A value the list's Contains check already reports is skipped, so adding the same href
		/// again keeps a single entry.
		/// </summary>
		public void AddGroupMembership(System.String value)
		{
			bool flag = !this.groupMemberships.Contains(value);
			if (flag)
			{
				this.groupMemberships.Add(value);
			}
		}
		public int GroupMembershipCount()
		{
			int num = this.groupMemberships.Size();
			return num;
		}
		public void ClearGroupMemberships()
		{
			this.groupMemberships.Clear();
		}
		public void AddWebsite(System.String url, WebsiteType type, bool primary)
		{
			this.websites.Add(new Website(url, type, primary));
		}
		public int WebsiteCount()
		{
			int num = this.websites.Size();
			return num;
		}
		public void RemoveWebsitesOfType(WebsiteType type)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.websites.Size(); i++)
			{
				bool flag = ((Website)this.websites.Get(i)).GetWebsiteType() == type;
				if (!flag)
				{
					kept.Add(this.websites.Get(i));
				}
			}
			this.websites.Clear();
			this.websites.AddAll(kept);
		}
		public bool HasPrimaryWebsite()
		{
			for (int i = 0; i < this.websites.Size(); i++)
			{
				if (((Website)this.websites.Get(i)).IsPrimary())
				{
					return true;
				}
			}
			return false;
		}
		public void AddRelation(System.String name, RelationType type)
		{
			this.relations.Add(new Relation(name, type));
		}
		public int RelationCount()
		{
			int num = this.relations.Size();
			return num;
		}
		public void RemoveRelationsOfType(RelationType type)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.relations.Size(); i++)
			{
				bool flag = ((Relation)this.relations.Get(i)).GetRelationKind() == type;
				if (!flag)
				{
					kept.Add(this.relations.Get(i));
				}
			}
			this.relations.Clear();
			this.relations.AddAll(kept);
		}
		/// <summary>
		/// Stores a ContactEvent in events, the same list that CustomFieldCount and
		/// RemoveCustomFieldsOfType read.
		/// </summary>
		public void AddCustomField(System.String value, EventType type)
		{
			this.events.Add(new ContactEvent(value, type));
		}
		public int CustomFieldCount()
		{
			int num = this.events.Size();
			return num;
		}
		public void RemoveCustomFieldsOfType(EventType type)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.events.Size(); i++)
			{
				bool flag = ((ContactEvent)this.events.Get(i)).GetEventType() == type;
				if (!flag)
				{
					kept.Add(this.events.Get(i));
				}
			}
			this.events.Clear();
			this.events.AddAll(kept);
		}
		/// <summary>
		/// Stores a UserDefinedField in userDefinedFields, not in extendedProperties, and
		/// RemoveExtendedProperty removes from that same list.
		/// </summary>
		public void AddExtendedProperty(System.String key, System.String value)
		{
			this.userDefinedFields.Add(new UserDefinedField(key, value));
		}
		public void RemoveExtendedProperty(System.String value)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.userDefinedFields.Size(); i++)
			{
				// Keys are compared after lowercasing both sides, so 'Color' removes 'color' and
				// 'COLOR'. The value must not be null once the list has items.
				bool flag = ((UserDefinedField)this.userDefinedFields.Get(i)).GetKey().ToLower().Equals(value.ToLower());
				if (!flag)
				{
					kept.Add(this.userDefinedFields.Get(i));
				}
			}
			this.userDefinedFields.Clear();
			this.userDefinedFields.AddAll(kept);
		}
		/// <summary>
		/// Because this overrides the holder's method, code that adds through an
		/// ExtendedPropertyHolder reference lands in extendedProperties.
		/// </summary>
		public override void AddItem(System.String name, System.String value, ExtendedPropertyType type)
		{
			this.extendedProperties.Add(new ExtendedProperty(name, value, type));
		}
		/// <summary>
		/// Removes every extended property whose name matches after lowercasing both sides, using
		/// the same rebuild pattern.
		/// </summary>
		public void RemoveCustomItem(System.String value)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.extendedProperties.Size(); i++)
			{
				ExtendedProperty property = (ExtendedProperty)this.extendedProperties.Get(i);
				bool flag = !property.GetName().ToLower().Equals(value.ToLower());
				if (flag)
				{
					kept.Add(property);
				}
			}
			this.extendedProperties.Clear();
			this.extendedProperties.AddAll(kept);
		}
		/// <summary>
		/// Sends the scalar values first, then the lists in an order that differs from ToXml:
		/// events, groups, emails, phones, addresses, relations, websites, IMs, user-defined
		/// fields, extended properties. fullname, the links, photo, notes, orgname and orgtitle are
		/// always sent, even when empty; the name parts, nickname, billinginfo, birthday and gender
		/// are sent only when non-empty.
		/// </summary>
		public void WriteFields(IRequestContext context)
		{
			context.AddValue("fullname", this.GetFullName());
			int i;
			bool flag = ErrorContext.IsNullOrEmpty(this.namePrefix);
			if (!flag)
			{
				context.AddValue("namePrefix", this.GetNamePrefix());
			}
			flag = ErrorContext.IsNullOrEmpty(this.givenName);
			if (!flag)
			{
				context.AddValue("givenName", this.GetGivenName());
			}
			flag = ErrorContext.IsNullOrEmpty(this.additionalName);
			if (!flag)
			{
				context.AddValue("additionalName", this.GetAdditionalName());
			}
			flag = ErrorContext.IsNullOrEmpty(this.familyName);
			if (!flag)
			{
				context.AddValue("familyName", this.GetFamilyName());
			}
			flag = ErrorContext.IsNullOrEmpty(this.nameSuffix);
			if (!flag)
			{
				context.AddValue("nameSuffix", this.GetNameSuffix());
			}
			flag = ErrorContext.IsNullOrEmpty(this.GetNickname());
			if (!flag)
			{
				context.AddValue("nickname", this.GetNickname());
			}
			flag = ErrorContext.IsNullOrEmpty(this.GetBillingInfo());
			if (!flag)
			{
				context.AddValue("billinginfo", this.GetBillingInfo());
			}
			flag = ErrorContext.IsNullOrEmpty(this.GetBirthday());
			if (!flag)
			{
				context.AddValue("birthday", this.GetBirthday());
			}
			flag = ErrorContext.IsNullOrEmpty(this.GetGender());
			if (!flag)
			{
				context.AddValue("gender", this.GetGender());
			}
			context.AddValue("selflink", this.GetSelfLink());
			context.AddValue("editlink", this.GetEditLink());
			context.AddValue("photo", this.GetPhoto());
			context.AddValue("notes", this.GetContent());
			context.AddValue("orgname", this.GetOrgName());
			context.AddValue("orgtitle", this.GetOrgTitle());
			for (i = 0; i < this.events.Size(); i++)
			{
				((ContactEvent)this.events.Get(i)).WriteProperties(context);
			}
			// Every membership is sent under the same group# key, once per href.
			for (i = 0; i < this.groupMemberships.Size(); i++)
			{
				context.AddValue("group#", (System.String)this.groupMemberships.Get(i));
			}
			for (i = 0; i < this.emails.Size(); i++)
			{
				((EmailAddress)this.emails.Get(i)).WriteFields(context);
			}
			for (i = 0; i < this.phoneNumbers.Size(); i++)
			{
				((PhoneNumber)this.phoneNumbers.Get(i)).WriteFields(context);
			}
			for (i = 0; i < this.addresses.Size(); i++)
			{
				((PostalAddress)this.addresses.Get(i)).WriteFields(context);
			}
			for (i = 0; i < this.relations.Size(); i++)
			{
				((Relation)this.relations.Get(i)).WriteFields(context);
			}
			for (i = 0; i < this.websites.Size(); i++)
			{
				((Website)this.websites.Get(i)).WriteFields(context);
			}
			for (i = 0; i < this.instantMessages.Size(); i++)
			{
				((InstantMessage)this.instantMessages.Get(i)).WriteFields(context);
			}
			for (i = 0; i < this.userDefinedFields.Size(); i++)
			{
				((UserDefinedField)this.userDefinedFields.Get(i)).WriteProperties(context);
			}
			for (i = 0; i < this.extendedProperties.Size(); i++)
			{
				((ExtendedProperty)this.extendedProperties.Get(i)).WriteProperties(context);
			}
		}
	}
}
