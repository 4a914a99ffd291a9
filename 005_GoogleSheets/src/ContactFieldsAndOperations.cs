/*
 * Builds contacts for the Google Contacts feed from request inputs and sends them with the insert
 * action, and also fetches or deletes contacts through inherited ContactsFeedClient helpers. The
 * small type classes (email, IM, phone, website, relation, event and extended property) each hold
 * a fixed set of shared instances and a Parse method. Parse maps caller text case-insensitively to
 * one of those instances; for every type but the extended property type it falls back to a new
 * custom instance, while ExtendedPropertyType.Parse throws instead. CreateContactOperation reads
 * each repeated input group as parallel value and type lists, parses each type, and hands both to
 * a ContactEntry before serializing it. ContactEvent, UserDefinedField and ExtendedProperty each
 * render one element of entry XML and can write their values back as request outputs.
 */
using System;
using System.Security;

namespace GoogleSheets {
    /// <summary>
    /// One dated event of a contact. The stored start time is either the reformatted input or, if
    /// reformatting throws, the caller's raw text, so both ToXml and WriteProperties may carry text
    /// in any format.
    /// </summary>
    internal sealed class ContactEvent {
        private string startTime = "";
        /// <summary>
        /// This default is always replaced in the constructor, so every instance carries the type
        /// passed by the caller.
        /// </summary>
        private EventType eventType = EventType.Anniversary;

        public ContactEvent(string when, EventType type) {
            try {
                // The input goes through NumberFormatter.d, and Mv is then called on its result
                // with the pattern yyyy-MM-dd. Any exception in that chain is swallowed and the
                // caller's string is kept unchanged, so a value that cannot be reformatted still
                // reaches the XML.
                startTime = NumberFormatter.d(when).Mv("yyyy-MM-dd");
            } catch (Exception) { startTime = when; }
            eventType = type;
        }

        public string ToXml() {
            string xml;
            // No element is produced when ErrorContext.fY holds for the start time; the method
            // then returns an empty string rather than null.
            if (!ErrorContext.fY(startTime)) {
                // A custom type writes its own text as a label attribute, while the predefined
                // Anniversary writes its bare label as rel, with no schema prefix. Every value
                // passes through SecurityElement.Escape, which replaces quotes, ampersands and
                // angle brackets, so caller text cannot close the single-quoted attributes early.
                if (eventType.IsCustom()) { xml = "<gContact:event label='" + SecurityElement.Escape(eventType.GetValue()) + "'><gd:when startTime='" + SecurityElement.Escape(startTime) + "' /></gContact:event>"; }
                else { xml = "<gContact:event rel='" + SecurityElement.Escape(eventType.GetLabel()) + "'><gd:when startTime='" + SecurityElement.Escape(startTime) + "' /></gContact:event>"; }
            } else { xml = ""; }
            return xml;
        }

        public EventType GetEventType() { EventType type = eventType; return type; }

        /// <summary>
        /// Custom events produce two outputs, the type text and the date. A predefined type is
        /// folded into the key itself, so Anniversary writes its date under event_anniversary#.
        /// </summary>
        public void WriteProperties(IRequestContext context) {
            if (eventType.IsCustom()) {
                context.AddOutput("event_customtype#", eventType.GetValue());
                context.AddOutput("event_custom#", startTime);
            } else { context.AddOutput("event_" + eventType.GetValue().ToLower() + "#", startTime); }
        }
    }
    /// <summary>
    /// A named custom field of a contact, rendered as a userDefinedField element.
    /// </summary>
    internal sealed class UserDefinedField {
        private string key = "";
        private string value = "";

        public UserDefinedField(string name, string fieldValue) { key = name; value = fieldValue; }

        /// <summary>
        /// The element is emitted only when the fY test fails for both the key and the value; if
        /// either side fails, an empty string is returned. Both attributes pass through
        /// SecurityElement.Escape.
        /// </summary>
        public string ToXml() { string xml; if (!ErrorContext.fY(key) && !ErrorContext.fY(value)) { xml = "<gContact:userDefinedField key='" + SecurityElement.Escape(key) + "' value='" + SecurityElement.Escape(value) + "'/>"; } else { xml = ""; } return xml; }

        public string GetKey() { string result = key; return result; }

        /// <summary>
        /// The key and the value go to two separate outputs, so a caller reading them back pairs
        /// entries by position.
        /// </summary>
        public void WriteProperties(IRequestContext context) { context.AddOutput("userdefinedname#", key); context.AddOutput("userdefinedvalue#", value); }
    }
    /// <summary>
    /// A named property whose XML shape depends on its ExtendedPropertyType. The type defaults to
    /// KeyValuePair, but the constructor always overwrites it.
    /// </summary>
    internal sealed class ExtendedProperty {
        private string name = "";
        private string value = "";
        private ExtendedPropertyType type = ExtendedPropertyType.KeyValuePair;

        public ExtendedProperty(string propertyName, string propertyValue, ExtendedPropertyType propertyType) { name = propertyName; value = propertyValue; type = propertyType; }

        public string GetName() { string result = name; return result; }

        public void WriteProperties(IRequestContext context) { context.AddOutput("extendedpropertyname#", name); context.AddOutput("extendedpropertyvalue#", value); }

        /// <summary>
        /// With KeyValuePair the escaped value becomes a value attribute on a self-closing element.
        /// With any other type, the value is inserted as-is between opening and closing tags and
        /// becomes the element's inner content. As in UserDefinedField, an empty string is returned
        /// unless the fY test fails for both the name and the value.
        /// </summary>
        public string ToXml() { string xml; if (!ErrorContext.fY(name) && !ErrorContext.fY(value)) { xml = "<gd:extendedProperty name='" + SecurityElement.Escape(name) + "' " + ((type == ExtendedPropertyType.KeyValuePair) ? ("value='" + SecurityElement.Escape(value) + "'/>") : (">" + value + "</gd:extendedProperty>")); } else { xml = ""; } return xml; }
    }
    /// <summary>
    /// Parse returns the same shared instance whenever the input names Home, Work or Other, and a
    /// fresh custom instance for any other text. Other is built with the custom flag set, so
    /// IsCustom is true for it as well as for parsed unknown types. CreateContactOperation also
    /// uses this type for postal addresses.
    /// </summary>
    internal sealed class EmailAddressType {
        public static readonly EmailAddressType Work = new EmailAddressType("work"), Home = new EmailAddressType("home"), Other = new EmailAddressType("other", true);
        /// <summary>
        /// Used both by GetSchemaValue and by Parse's prefix test. The prefix contains no uppercase
        /// letters, which is what lets Parse test the lowercased input against it directly with
        /// StartsWith.
        /// </summary>
        public static readonly string SchemaPrefix = "http://schemas.google.com/g/2005#";
        private string label = "";
        private bool custom = false;

        private EmailAddressType(string name) { label = name; }

        private EmailAddressType(string name, bool isCustom) { label = name; custom = isCustom; }

        /// <summary>
        /// Concatenates the shared prefix and the label, for example the prefix followed by "work"
        /// for Work.
        /// </summary>
        public string GetSchemaValue() { string result = SchemaPrefix + label; return result; }

        public bool IsCustom() { bool result = custom; return result; }

        public string GetLabel() { string result = label; return result; }

        /// <summary>
        /// Matching is case-insensitive against both the full schema value and the bare label,
        /// tried in the order Home, Work, Other, and the first match wins. A null value throws at
        /// ToLower before any comparison.
        /// </summary>
        public static EmailAddressType Parse(string value) {
            string lower = value.ToLower();
            EmailAddressType result;
            if (Home.GetSchemaValue().ToLower().Equals(lower) || Home.GetLabel().ToLower().Equals(lower)) { result = Home; }
            else if (Work.GetSchemaValue().ToLower().Equals(lower) || Work.GetLabel().ToLower().Equals(lower)) { result = Work; }
            else if (Other.GetSchemaValue().ToLower().Equals(lower) || Other.GetLabel().ToLower().Equals(lower)) { result = Other; }
            else if (lower.StartsWith(SchemaPrefix)) { result = new EmailAddressType(StringHelper.SubstringFrom(value, SchemaPrefix.Length), true); }
            else { result = new EmailAddressType(value, true); }
            return result;
        }
    }
    /// <summary>
    /// Labels here are uppercase, unlike the other type classes, so Parse lowercases both sides
    /// before comparing.
    /// </summary>
    internal sealed class ImProtocol {
        public static readonly ImProtocol GoogleTalk = new ImProtocol("GOOGLE_TALK"), Aim = new ImProtocol("AIM"), Yahoo = new ImProtocol("YAHOO");
        public static readonly ImProtocol Skype = new ImProtocol("SKYPE"), Msn = new ImProtocol("MSN"), Icq = new ImProtocol("ICQ"), Jabber = new ImProtocol("JABBER"), Qq = new ImProtocol("QQ");
        public static readonly string SchemaPrefix = "http://schemas.google.com/g/2005#";
        private string label = "";
        private bool custom = false;

        private ImProtocol(string name) { label = name; }

        private ImProtocol(string name, bool isCustom) { label = name; custom = isCustom; }

        public string GetSchemaValue() { string result = SchemaPrefix + label; return result; }

        public bool IsCustom() { bool result = custom; return result; }

        public string GetLabel() { string result = label; return result; }

        /// <summary>
        /// Same matching scheme as EmailAddressType.Parse: compare the lowercased input against
        /// each schema value and label in declaration order, then fall back to a custom protocol.
        /// </summary>
        public static ImProtocol Parse(string value) {
            string lower = value.ToLower();
            // The lowercased GoogleTalk label is computed once so its underscore-free spelling can
            // be tested as well.
            string googleTalkLabel = GoogleTalk.GetLabel().ToLower(); ImProtocol result;
            // Example: "GOOGLETALK" lowers to "googletalk", which equals "google_talk" with the
            // underscore removed, so GoogleTalk is returned. "Google_Talk" matches the label
            // directly.
            if (GoogleTalk.GetSchemaValue().ToLower().Equals(lower) || GoogleTalk.GetLabel().ToLower().Equals(lower) || googleTalkLabel.Replace("_", "").Equals(lower)) { result = GoogleTalk; }
            else if (Aim.GetSchemaValue().ToLower().Equals(lower) || Aim.GetLabel().ToLower().Equals(lower)) { result = Aim; }
            else if (Yahoo.GetSchemaValue().ToLower().Equals(lower) || Yahoo.GetLabel().ToLower().Equals(lower)) { result = Yahoo; }
            else if (Skype.GetSchemaValue().ToLower().Equals(lower) || Skype.GetLabel().ToLower().Equals(lower)) { result = Skype; }
            else if (Msn.GetSchemaValue().ToLower().Equals(lower) || Msn.GetLabel().ToLower().Equals(lower)) { result = Msn; }
            else if (Icq.GetSchemaValue().ToLower().Equals(lower) || Icq.GetLabel().ToLower().Equals(lower)) { result = Icq; }
            else if (Jabber.GetSchemaValue().ToLower().Equals(lower) || Jabber.GetLabel().ToLower().Equals(lower)) { result = Jabber; }
            else if (Qq.GetSchemaValue().ToLower().Equals(lower) || Qq.GetLabel().ToLower().Equals(lower)) { result = Qq; }
            else if (lower.StartsWith(SchemaPrefix)) { result = new ImProtocol(StringHelper.SubstringFrom(value, SchemaPrefix.Length), true); }
            else { result = new ImProtocol(value, true); }
            return result;
        }
    }
    /// <summary>
    /// GoogleVoice is the one predefined phone type built with the custom flag, and its label is
    /// "grandcentral" rather than its field name.
    /// </summary>
    internal sealed class PhoneNumberType {
        public static readonly PhoneNumberType Mobile = new PhoneNumberType("mobile"), Home = new PhoneNumberType("home"), WorkFax = new PhoneNumberType("work_fax");
        public static readonly PhoneNumberType HomeFax = new PhoneNumberType("home_fax"), Work = new PhoneNumberType("work"), Pager = new PhoneNumberType("pager"), GoogleVoice = new PhoneNumberType("grandcentral", true);
        public static readonly string SchemaPrefix = "http://schemas.google.com/g/2005#";
        private string label = "";
        private bool custom = false;

        private PhoneNumberType(string name) { label = name; }

        private PhoneNumberType(string name, bool isCustom) { label = name; custom = isCustom; }

        public string GetSchemaValue() { string result = SchemaPrefix + label; return result; }

        public bool IsCustom() { bool result = custom; return result; }

        public string GetLabel() { string result = label; return result; }

        public static PhoneNumberType Parse(string value) {
            string lower = value.ToLower();
            // The fax labels are lowercased once so that their underscore-free spellings, which
            // the create description advertises, can be matched.
            string workFaxLabel = WorkFax.GetLabel().ToLower(), homeFaxLabel = HomeFax.GetLabel().ToLower(); PhoneNumberType result;
            if (Mobile.GetSchemaValue().ToLower().Equals(lower) || Mobile.GetLabel().ToLower().Equals(lower)) { result = Mobile; }
            else if (Home.GetSchemaValue().ToLower().Equals(lower) || Home.GetLabel().ToLower().Equals(lower)) { result = Home; }
            else if (WorkFax.GetSchemaValue().ToLower().Equals(lower) || WorkFax.GetLabel().ToLower().Equals(lower) || workFaxLabel.Replace("_", "").Equals(lower)) { result = WorkFax; }
            else if (HomeFax.GetSchemaValue().ToLower().Equals(lower) || HomeFax.GetLabel().ToLower().Equals(lower) || homeFaxLabel.Replace("_", "").Equals(lower)) { result = HomeFax; }
            else if (Work.GetSchemaValue().ToLower().Equals(lower) || Work.GetLabel().ToLower().Equals(lower)) { result = Work; }
            else if (Pager.GetSchemaValue().ToLower().Equals(lower) || Pager.GetLabel().ToLower().Equals(lower)) { result = Pager; }
            else if (GoogleVoice.GetSchemaValue().ToLower().Equals(lower) || GoogleVoice.GetLabel().ToLower().Equals(lower) || lower.Equals("googlevoice")) { result = GoogleVoice; }
            else if (lower.StartsWith(SchemaPrefix)) { result = new PhoneNumberType(StringHelper.SubstringFrom(value, SchemaPrefix.Length), true); }
            else { result = new PhoneNumberType(value, true); }
            return result;
        }
    }
    internal sealed class WebsiteType {
        /// <summary>
        /// Website types have no schema prefix; they match on their label only. HomePage's label is
        /// "home-page", and the advertised "HOMEPAGE", its label without the hyphen, also matches it.
        /// </summary>
        public static readonly WebsiteType HomePage = new WebsiteType("home-page"), Blog = new WebsiteType("blog"), Profile = new WebsiteType("profile"), Home = new WebsiteType("home"), Work = new WebsiteType("work"), Ftp = new WebsiteType("ftp");
        private string label = "";
        private bool custom = false;

        private WebsiteType(string name) { label = name; }

        private WebsiteType(string name, bool isCustom) { label = name; custom = isCustom; }

        public string GetLabel() { string result = label; return result; }

        public bool IsCustom() { bool result = custom; return result; }

        /// <summary>
        /// Unlike the other type classes, there is no schema-prefix branch, so a prefixed string
        /// simply becomes a custom website type holding the whole text.
        /// </summary>
        public static WebsiteType Parse(string value) {
            string lower = value.ToLower(); WebsiteType result;
            // GetRawLabel returns the same field as GetLabel, so the first two comparisons in
            // every branch test identical text.
            if (HomePage.GetLabel().ToLower().Equals(lower) || HomePage.GetRawLabel().ToLower().Equals(lower) || HomePage.GetLabel().ToLower().Replace("-", "").Equals(lower)) { result = HomePage; }
            else if (Blog.GetLabel().ToLower().Equals(lower) || Blog.GetRawLabel().ToLower().Equals(lower)) { result = Blog; }
            else if (Profile.GetLabel().ToLower().Equals(lower) || Profile.GetRawLabel().ToLower().Equals(lower)) { result = Profile; }
            else if (Home.GetLabel().ToLower().Equals(lower) || Home.GetRawLabel().ToLower().Equals(lower)) { result = Home; }
            else if (Work.GetLabel().ToLower().Equals(lower) || Work.GetRawLabel().ToLower().Equals(lower)) { result = Work; }
            else if (Ftp.GetLabel().ToLower().Equals(lower) || Ftp.GetRawLabel().ToLower().Equals(lower)) { result = Ftp; }
            else { result = new WebsiteType(value, true); }
            return result;
        }

        /// <summary>
        /// Returns the same label field as GetLabel.
        /// </summary>
        public string GetRawLabel() { string result = label; return result; }
    }
    /// <summary>
    /// Relation labels use hyphens, and Parse never strips them, so "DOMESTIC-PARTNER" matches
    /// DomesticPartner, but "domesticpartner" becomes a custom relation.
    /// </summary>
    internal sealed class RelationType {
        public static readonly RelationType Assistant = new RelationType("assistant"), Brother = new RelationType("brother"), Child = new RelationType("child"), DomesticPartner = new RelationType("domestic-partner");
        public static readonly RelationType Father = new RelationType("father"), Friend = new RelationType("friend"), Manager = new RelationType("manager"), Mother = new RelationType("mother"), Parent = new RelationType("parent");
        public static readonly RelationType Partner = new RelationType("partner"), ReferredBy = new RelationType("referred-by"), Relative = new RelationType("relative"), Sister = new RelationType("sister"), Spouse = new RelationType("spouse");
        private string label; private bool custom = false;

        private RelationType(string name) { label = name; }

        private RelationType(string name, bool isCustom) { label = name; custom = isCustom; }

        public string GetLabel() { string result = label; return result; }

        public bool IsCustom() { bool result = custom; return result; }

        /// <summary>
        /// GetLabel and GetValue both return the label field, so each branch tests the lowercased
        /// input against the same text twice. The fourteen branches run in declaration order, and
        /// unknown text becomes custom with its original casing.
        /// </summary>
        public static RelationType Parse(string value) {
            string lower = value.ToLower(); RelationType result;
            if (Assistant.GetLabel().ToLower().Equals(lower) || Assistant.GetValue().ToLower().Equals(lower)) { result = Assistant; }
            else if (Brother.GetLabel().ToLower().Equals(lower) || Brother.GetValue().ToLower().Equals(lower)) { result = Brother; }
            else if (Child.GetLabel().ToLower().Equals(lower) || Child.GetValue().ToLower().Equals(lower)) { result = Child; }
            else if (DomesticPartner.GetLabel().ToLower().Equals(lower) || DomesticPartner.GetValue().ToLower().Equals(lower)) { result = DomesticPartner; }
            else if (Father.GetLabel().ToLower().Equals(lower) || Father.GetValue().ToLower().Equals(lower)) { result = Father; }
            else if (Friend.GetLabel().ToLower().Equals(lower) || Friend.GetValue().ToLower().Equals(lower)) { result = Friend; }
            else if (Manager.GetLabel().ToLower().Equals(lower) || Manager.GetValue().ToLower().Equals(lower)) { result = Manager; }
            else if (Mother.GetLabel().ToLower().Equals(lower) || Mother.GetValue().ToLower().Equals(lower)) { result = Mother; }
            else if (Parent.GetLabel().ToLower().Equals(lower) || Parent.GetValue().ToLower().Equals(lower)) { result = Parent; }
            else if (Partner.GetLabel().ToLower().Equals(lower) || Partner.GetValue().ToLower().Equals(lower)) { result = Partner; }
            else if (ReferredBy.GetLabel().ToLower().Equals(lower) || ReferredBy.GetValue().ToLower().Equals(lower)) { result = ReferredBy; }
            else if (Relative.GetLabel().ToLower().Equals(lower) || Relative.GetValue().ToLower().Equals(lower)) { result = Relative; }
            else if (Sister.GetLabel().ToLower().Equals(lower) || Sister.GetValue().ToLower().Equals(lower)) { result = Sister; }
            else if (Spouse.GetLabel().ToLower().Equals(lower) || Spouse.GetValue().ToLower().Equals(lower)) { result = Spouse; }
            else { result = new RelationType(value, true); }
            return result;
        }

        public string GetValue() { string result = label; return result; }
    }
    /// <summary>
    /// Only Anniversary is predefined, so every other parsed event type is custom. ContactEvent
    /// then writes such a type as a label attribute, and under the event_customtype# and
    /// event_custom# outputs.
    /// </summary>
    internal sealed class EventType {
        public static readonly EventType Anniversary = new EventType("anniversary");
        private string label; private bool custom = false;

        private EventType(string name) { label = name; }

        private EventType(string name, bool isCustom) { label = name; custom = isCustom; }

        public string GetLabel() { string result = label; return result; }

        public bool IsCustom() { bool result = custom; return result; }

        public string GetValue() { string result = label; return result; }

        /// <summary>
        /// Example: "ANNIVERSARY" returns the shared Anniversary instance, while "Birthday" returns
        /// a new custom EventType whose label is "Birthday".
        /// </summary>
        public static EventType Parse(string value) { string lower = value.ToLower(); EventType result; if (Anniversary.GetLabel().ToLower().Equals(lower) || Anniversary.GetValue().ToLower().Equals(lower)) { result = Anniversary; } else { result = new EventType(value, true); } return result; }
    }
    /// <summary>
    /// Selects how ExtendedProperty renders its value. There is no custom fallback, so only the two
    /// named labels are accepted.
    /// </summary>
    internal sealed class ExtendedPropertyType {
        public static ExtendedPropertyType KeyValuePair = new ExtendedPropertyType("KeyValuePair"), XmlBlob = new ExtendedPropertyType("XmlBlob");
        private string label = "";

        private ExtendedPropertyType(string name) { label = name; }

        public string GetLabel() { string result = label; return result; }

        /// <summary>
        /// Case-insensitive: "xmlblob" and "XMLBLOB" both return XmlBlob, and "KEYVALUEPAIR", the
        /// spelling in the create description, returns KeyValuePair.
        /// </summary>
        public static ExtendedPropertyType Parse(string value) {
            string lower = value.ToLower(); ExtendedPropertyType result;
            if (KeyValuePair.GetLabel().ToLower().Equals(lower)) { result = KeyValuePair; } else if (XmlBlob.GetLabel().ToLower().Equals(lower)) { result = XmlBlob; }
            else { string code = "ContactCoreException"; string message = "The value {0} is not a valid value for the ExtendedProperty schema."; object[] args = new object[1]; args[0] = value; throw ApiErrorFactory.Create(code, message, args); } return result;
        }
    }
    /// <summary>
    /// Builds one ContactEntry from request inputs, sends its XML as an insert, and reports the new
    /// contact's self and edit links. Every input is read and checked before authentication or any
    /// request.
    /// </summary>
    internal class CreateContactOperation : ContactsFeedClient, IApiMethod {
        public void Execute(IRequestContext context) {
            if (ErrorContext.s()) { ErrorContext.OU(context, null); }
            ContactEntry entry = new ContactEntry();
            agt = context;
            // Each scalar input is read once and handed straight to the matching entry setter,
            // with notes becoming the entry content.
            string fullName = context.GetInput("fullname");
            entry.SetFullName(fullName);
            string nickname = context.GetInput("nickname");
            entry.SetNickname(nickname);
            string orgName = context.GetInput("orgname");
            entry.SetOrgName(orgName);
            string orgTitle = context.GetInput("orgtitle");
            entry.SetOrgTitle(orgTitle);
            string billingInfo = context.GetInput("billinginfo");
            entry.SetBillingInfo(billingInfo);
            string birthday = context.GetInput("birthday");
            entry.SetBirthday(birthday);
            string gender = context.GetInput("gender");
            entry.SetGender(gender);
            string notes = context.GetInput("notes");
            entry.SetContent(notes);
            // Typed groups share one pattern: count the type inputs, count the value inputs, then
            // read value i+1 and type i+1 together. Numbered keys are one-based, such as when#1
            // and eventtype#1.
            int eventTypeCount = context.GetInputCount("eventtype");
            // Values are read from event inputs when any exist and from when inputs otherwise.
            // when# is the name the description advertises.
            string eventName = (context.GetInputCount("event") > 0) ? "event" : "when";
            int eventCount = context.GetInputCount(eventName);
            for (int i = 0; i < eventCount; i++) {
                string when = context.GetInput(string.Concat(eventName, "#", (i + 1)));
                // The check runs after reading each value, so fewer types than values throws at
                // the first unmatched value, while extra types are silently ignored. Example:
                // three dates and two types pass for i = 0 and 1, then throw at i = 2. The partly
                // filled entry is local and is dropped with the exception.
                if (i >= eventTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of Event Types and Event Values"); }
                EventType eventType = EventType.Parse(context.GetInput(string.Concat("eventtype#", (i + 1))));
                entry.AddCustomField(when, eventType);
            }
            int emailTypeCount = context.GetInputCount("emailaddresstype");
            int emailCount = context.GetInputCount("emailaddress");
            for (int i = 0; i < emailCount; i++) {
                string email = context.GetInput(string.Concat("emailaddress#", (i + 1)));
                if (i >= emailTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of Email Types and Email Values"); }
                EmailAddressType emailType = EmailAddressType.Parse(context.GetInput(string.Concat("emailaddresstype#", (i + 1))));
                // The third argument is true only for the first email, i == 0. The phone, address,
                // website and IM loops follow the same rule.
                entry.AddEmail(email, emailType, i == 0);
            }
            int phoneTypeCount = context.GetInputCount("phonenumbertype");
            int phoneCount = context.GetInputCount("phonenumber");
            for (int i = 0; i < phoneCount; i++) {
                string phone = context.GetInput(string.Concat("phonenumber#", (i + 1)));
                if (i >= phoneTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of PhoneNumber Types and PhoneNumber Values"); }
                PhoneNumberType phoneType = PhoneNumberType.Parse(context.GetInput(string.Concat("phonenumbertype#", (i + 1))));
                entry.AddPhone(phone, phoneType, i == 0);
            }
            int addressTypeCount = context.GetInputCount("addresstype");
            int addressCount = context.GetInputCount("address");
            for (int i = 0; i < addressCount; i++) {
                string address = context.GetInput(string.Concat("address#", (i + 1)));
                if (i >= addressTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of Address Types and Address Values"); }
                // Address types are parsed with EmailAddressType, so they resolve to Home, Work,
                // Other or a custom type.
                EmailAddressType addressType = EmailAddressType.Parse(context.GetInput(string.Concat("addresstype#", (i + 1))));
                entry.AddAddress(address, addressType, i == 0);
            }
            int relationTypeCount = context.GetInputCount("relationtype");
            // As with events, relation inputs take precedence, and person inputs, the advertised
            // name, are used only when there are none.
            string relationName = (context.GetInputCount("relation") > 0) ? "relation" : "person";
            int relationCount = context.GetInputCount(relationName);
            for (int i = 0; i < relationCount; i++) {
                string person = context.GetInput(string.Concat(relationName, "#", (i + 1)));
                if (i >= relationTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of Relation Types and Relation Values"); }
                RelationType relationType = RelationType.Parse(context.GetInput(string.Concat("relationtype#", (i + 1))));
                // Relations take no first-item flag, unlike emails, phones, addresses, websites
                // and IMs.
                entry.AddRelation(person, relationType);
            }
            int websiteTypeCount = context.GetInputCount("websitetype");
            int websiteCount = context.GetInputCount("website");
            for (int i = 0; i < websiteCount; i++) {
                string website = context.GetInput(string.Concat("website#", (i + 1)));
                if (i >= websiteTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of Website Types and Website Values"); }
                WebsiteType websiteType = WebsiteType.Parse(context.GetInput(string.Concat("websitetype#", (i + 1))));
                entry.AddWebsite(website, websiteType, i == 0);
            }
            int imTypeCount = context.GetInputCount("imtype");
            int imCount = context.GetInputCount("im");
            for (int i = 0; i < imCount; i++) {
                string im = context.GetInput(string.Concat("im#", (i + 1)));
                if (i >= imTypeCount) { throw ApiErrorFactory.Create("Contact Create", "You must specify an equal number of IM Types and IM Values"); }
                ImProtocol protocol = ImProtocol.Parse(context.GetInput(string.Concat("imtype#", (i + 1))));
                entry.AddInstantMessage(im, protocol, i == 0);
            }
            // Group memberships have no type list and no count check; each group#n value is added
            // as read.
            int groupCount = context.GetInputCount("group");
            for (int i = 0; i < groupCount; i++) {
                string group = context.GetInput(string.Concat("group#", (i + 1)));
                entry.AddGroupMembership(group);
            }
            int userDefinedCount = context.GetInputCount("userdefinedname");
            // Unlike the typed groups, the counts must match exactly, and the mismatch is rejected
            // before any pair is added.
            if (userDefinedCount != context.GetInputCount("userdefinedvalue")) { throw ApiErrorFactory.Create("Contact Create", "The UserDefinedName count must equal the UserDefinedValue count."); }
            for (int i = 0; i < userDefinedCount; i++) {
                // These are read with a zero-based index passed to GetInput, not with a "name#n" key
                // built by Concat.
                string name = context.GetInput("userdefinedname", i);
                string value = context.GetInput("userdefinedvalue", i);
                // User-defined name and value pairs are stored through AddExtendedProperty, not
                // through a type-aware call.
                entry.AddExtendedProperty(name, value);
            }
            int propertyNameCount = context.GetInputCount("extendedpropertyname");
            int propertyValueCount = context.GetInputCount("extendedpropertyvalue");
            int propertyTypeCount = context.GetInputCount("extendedpropertytype");
            // Names and values must pair up exactly, but types may be fewer. Surplus types beyond
            // the name count are never read.
            if (propertyNameCount != propertyValueCount) { throw ApiErrorFactory.Create("Contact Create", "The ExtendedPropertyName count must equal the ExtendPropertyValue count."); }
            for (int i = 0; i < propertyNameCount; i++) {
                string name = context.GetInput("extendedpropertyname", i);
                string value = context.GetInput("extendedpropertyvalue", i);
                // Types are optional per index. Example: three names, three values and one type
                // give Parse on index 0 and KeyValuePair for indexes 1 and 2. A type text Parse
                // does not recognize throws at this point.
                ExtendedPropertyType propertyType = (i < propertyTypeCount) ? ExtendedPropertyType.Parse(context.GetInput("extendedpropertytype", i)) : ExtendedPropertyType.KeyValuePair;
                entry.AddItem(name, value, propertyType);
            }
            agt = context;
            // The token is requested only after every input check has passed, so malformed input
            // fails before any authentication call.
            string authToken = GetAuthToken(context, ContactsFeedClient.ContactsProjection);
            string response;
            // If the fY test holds for the domain input, the default contacts feed URL is used;
            // otherwise a feed URL is built from that domain. Both branches send the same entry
            // XML with version "3.0".
            if (ErrorContext.fY(context.GetInput("domain"))) { response = this.SendRequestWithVersion(GoogleServiceBase.InsertAction, entry.ToXml(), authToken, ContactsFeedClient.DefaultContactsFeedUrl, "3.0"); }
            else { response = this.SendRequestWithVersion(GoogleServiceBase.InsertAction, entry.ToXml(), authToken, ContactsFeedClient.GetContactsFeedUrl(context.GetInput("domain")), "3.0"); }
            // The response is loaded into a fresh FeedCacheSettings held in Reader. The link
            // lookups below read through that inherited Reader.
            Reader = new FeedCacheSettings();
            Reader.oc(true);
            Reader.ow("CacheContent=true");
            Reader.oT(response);
            // Success is written before the links are read, so it is already in the outputs even
            // if a link lookup finds nothing.
            context.AddOutput("success", "true");
            // A single one-slot array is reused for both lookups, and each result is copied to its
            // output immediately after its own read.
            string[] link = new string[1];
            TryReadFirstValue("/entry/link[@rel=\"self\"]", "href", link);
            context.AddOutput("selflink", link[0]);
            TryReadFirstValue("/entry/link[@rel=\"edit\"]", "href", link);
            context.AddOutput("editlink", link[0]);
            this.j();
        }

        /// <summary>
        /// Returns the XML description of this operation's inputs and outputs, with entries
        /// appended in the order shown. The numbered names listed are when# and person#, which are
        /// the fallbacks Execute reads when no event or relation input is present.
        /// </summary>
        public string GetDescription() {
            TextBuilder k = new TextBuilder();
            k.Append("<mirorel:info desc='Creates a google contact.'>"); k.Append(GoogleServiceBase.NamespaceDeclarationXml); k.Append(GoogleServiceBase.AuthTokenInputXml); k.Append(GoogleServiceBase.EmailInputXml); k.Append(GoogleServiceBase.PasswordInputXml);
            k.Append("<input name=fullname                     desc='The fullname of the contact.'  req=true/>");
            k.Append("<input name=nickname                     desc='The nickname of the contact.' />");
            k.Append("<input name=orgname                      desc='The name of the orgnization which the contact belongs to.' />");
            k.Append("<input name=orgtitle                     desc='The title the contact has in the orgnization' />");
            k.Append("<input name=billinginfo                  desc='The billing information of the contact.' />");
            k.Append("<input name=birthday                     desc='The birthday of the contact.(yyyy-MM-dd)' />");
            k.Append("<input name=gender                       desc='The gender of the person represented by the contact.' values='Female,Male' />");
            k.Append("<input name=notes                        desc='The notes for the contact. ' />");
            k.Append("<input name=eventtype#                   desc='The type of the event to create for the contact. Common values: ANNIVERSARY'  def='ANNIVERSARY' />");
            k.Append("<input name=when#                        desc='The time of the event to create.(yyyy-MM-dd)'  />");
            k.Append("<input name=emailaddresstype#            desc='The type of email for the contact. Common values: HOME, WORK' def='HOME' />");
            k.Append("<input name=emailaddress#                desc='The email address of the contact.' />");
            k.Append("<input name=phonenumbertype#             desc='The type of phone number for the contact. Common values: MOBILE, HOME, GOOGLEVOICE, WORKFAX, HOMEFAX, WORK, PAGER' def='HOME' />");
            k.Append("<input name=phonenumber#                 desc='The phone number of the contact.'  />");
            k.Append("<input name=addresstype#                 desc='The type of address for the contact. Common values: HOME, WORK'  def='HOME' />");
            k.Append("<input name=address#                     desc='The address of the contact.' />");
            k.Append("<input name=relationtype#                desc='The person's relationship to the contact. Common values: ASSISTANT, BROTHER, CHILD, DOMESTIC-PARTNER, FATHER, FRIEND, MANAGER, MOTHER, PARENT, PARTNER, REFERRED-BY, RELATIVE, SISTER, SPOUSE'  def='SPOUSE' />");
            k.Append("<input name=person#                      desc='The person who is related to the contact.' />");
            k.Append("<input name=websitetype#                 desc='The type of website for the contact. Common values: HOMEPAGE, BLOG, PROFILE, HOME, WORK, FTP'  def='HOMEPAGE'  />");
            k.Append("<input name=website#                     desc='The website of the contact.' />");
            k.Append("<input name=imtype#                      desc='The instant messaging protocol for the contact. Common values: GOOGLETALK, AIM, YAHOO, SKYPE, MSN, ICQ, JABBER, QQ'  def='GOOGLETALK' />");
            k.Append("<input name=im#                          desc='The instant messaging number or screen name of the contact.' />");
            k.Append("<input name=group#                       desc='Assigns the contact to a group. You can use ContactGroupList to find the ID for the specified group.' />");
            k.Append("<input name=userdefinedname#             desc='Adds custom field name for the contact.' />");
            k.Append("<input name=userdefinedvalue#            desc='Adds custom field value for the contact.' />");
            // The KEYVALUEPAIR default matches what Execute substitutes when an extended property
            // has no type of its own.
            k.Append("<input name=extendedpropertytype#        desc='The type of the extended property to associate with the contact.'  values='KEYVALUEPAIR, XMLBLOB'  def='KEYVALUEPAIR' />");
            k.Append("<input name=extendedpropertyname#        desc='The name of the extended property to associate with the contact. Each contact may have at most ten (10) extended properties associated.' />");
            k.Append("<input name=extendedpropertyvalue#       desc='The value of the extended property to associate with the contact. Each contact may have at most ten (10) extended properties associated.' />");
            // Execute reads this input to choose between the default feed URL and a
            // domain-specific one.
            k.Append("<input name=domain                       desc='If specified, determines whether or not to list domain contacts. Ex: example.com' />");
            k.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            k.Append("<output name=success               desc='True if the contact is created successfully.' />");
            k.Append("<output name=selflink              desc='The selflink of the contact.'/>");
            k.Append("<output name=editlink              desc='The editlink of the contact.'/>");
            k.Append("</mirorel:info>");
            string l = k.ToString();
            return l;
        }
    }
    /// <summary>
    /// Has no request logic of its own: after the optional ErrorContext step, the context is passed
    /// unchanged to the inherited UpdateContact.
    /// </summary>
    internal class DeleteContactOperation : ContactsFeedClient, IApiMethod {
        public void Execute(IRequestContext context) { if (ErrorContext.s()) { ErrorContext.OU(context, null); } UpdateContact(context); }

        public string GetDescription() {
            TextBuilder k = new TextBuilder();
            k.Append("<mirorel:info desc='Deletes a Google contact.'>"); k.Append(GoogleServiceBase.NamespaceDeclarationXml); k.Append(GoogleServiceBase.AuthTokenInputXml); k.Append(GoogleServiceBase.EmailInputXml); k.Append(GoogleServiceBase.PasswordInputXml);
            // Only editlink is marked required. The description pairs it with an optional etag
            // input.
            k.Append("<input  name=editlink              desc='The editlink of the contact/contact group.'   req='true'/>");
            k.Append("<input  name=etag                  desc='Before deleting the item checks if the item has been changed.' />");
            k.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            k.Append("<output name=success               desc='True if the contact is deleted.' />");
            k.Append("</mirorel:info>");
            string l = k.ToString();
            return l;
        }
    }
    /// <summary>
    /// Fetches one contact by its self link and hands the parsed response to the inherited
    /// ParseFeed. The token and raw response are kept in fields after Execute returns.
    /// </summary>
    internal class GetContactOperation : ContactsFeedClient, IApiMethod {
        private string authToken = ""; private string response = "";

        public void Execute(IRequestContext context) {
            // Authentication uses the same contacts projection as the create operation, and the
            // self link is read exactly as given.
            string selfLink; if (ErrorContext.s()) { ErrorContext.OU(context, null); } agt = context; this.authToken = GetAuthToken(context, ContactsFeedClient.ContactsProjection); selfLink = context.GetInput("selflink");
            // The request uses the get action with no body and version "3.0". A response for which
            // the fY test holds throws "No results were returned." before any parsing.
            this.response = SendRequestWithVersion(GoogleServiceBase.GetAction, null, authToken, selfLink, "3.0"); if (ErrorContext.fY(response)) { throw ApiErrorFactory.Create("ContactGetException", "No results were returned."); }
            // The response is loaded into a fresh FeedCacheSettings, the same way as in the create
            // operation. ParseFeed is then called with the contact kind and false.
            Reader = new FeedCacheSettings(); Reader.oc(true); Reader.ow("CacheContent=true"); Reader.oT(this.response); ParseFeed(context, ContactsFeedClient.KindContact, false);
        }

        public string GetDescription() {
            TextBuilder k = new TextBuilder();
            k.Append("<mirorel:info desc='Gets a Google contact.'>"); k.Append(GoogleServiceBase.NamespaceDeclarationXml); k.Append(GoogleServiceBase.AuthTokenInputXml); k.Append(GoogleServiceBase.EmailInputXml); k.Append(GoogleServiceBase.PasswordInputXml);
            k.Append("<input name=selflink                     desc='The self link of the contact to get.'  req=true/>");
            k.Append("<input name=userdefinedfields            desc='Comma separated list of the user defined fields to return. Use &apos;ALL&apos; to fetch all user defined fields.'  def='ALL' />");
            k.Append("<input name=extendedproperties           desc='Comma separated list of the extended properties to return. Use &apos;ALL&apos; to fetch all extended properties.'  def='ALL' />");
            k.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            // Outputs come from the shared ContactsFeedClient.OutputSchema rather than being
            // listed here.
            k.Append(ContactsFeedClient.OutputSchema);
            k.Append("</mirorel:info>");
            string l = k.ToString();
            return l;
        }
    }
}
