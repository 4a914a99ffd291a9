/*
 * Builds the pieces shared by the Exchange web service operations: the HTTP request settings,
 * folder id lists, impersonation headers, field URI lists and item paths used to read responses. A
 * derived operation must assign Context first, then call CreateRequest, which fills Request. After
 * that, the string helpers can add their output to the SOAP body the operation formats. The
 * recurrence fields are instance state: the field scan in p stores Recurrence_Type and
 * Recurrence_Duration, and the getters throw until a non-empty value has been stored. The static J
 * holds a date pattern with a 12-hour clock and an AM/PM designator.
 */
namespace ceo190K
{
    using System;
    using EvdeFen;
    using System.Data.Common;
    using System.Globalization;
    using System.Windows.Forms;
    using System.Security.Authentication;

    /// <summary>
    /// Helpers for building Exchange web service requests.
    /// </summary>
    internal class EwsOperationBase
    {
        /// <summary>
        /// The web request 
        /// </summary>
        public HttpRequestSettings Request;
        /// <summary>
        /// The caller's context; CreateRequest and every helper that reads inputs use it, so it
        /// must be set before any of them is called.
        /// </summary>
        public OperationContext Context;
        /// <summary>
        /// Creates the web request.   Ex Helper function
        /// </summary>
        public void CreateRequest()
        {
            // All inputs feed the request settings; the settings object is built fresh on each
            // call, so calling this again replaces any earlier settings.
            OperationItem webDataBaseProperties = Context.Input();
            this.Request = new HttpRequestSettings(webDataBaseProperties);
            // A bearer Authorization header is added only when AuthScheme equals "OAuth" ignoring
            // case and the token input is non-empty; any other scheme is left to the settings
            // built above.
            if (AL.EqualsIgnoreCase(webDataBaseProperties.GetAttribute("AuthScheme"), "OAuth") && !AL.IsNullOrEmpty(webDataBaseProperties.GetAttribute("token")))
            {
                this.Request.SetAuthorization("Bearer " + webDataBaseProperties.GetAttribute("token"));
            }

            // The connection id is null unless the flag read in GetConnectionId parses as true.
            this.Request.SetConnectionId(this.GetConnectionId(this.Context));
            this.Request.SetUrl(this.Context.GetInput("server"));
            this.Request.SetContentType("text/xml; charset=utf-8");
            // A non-empty logfile input only turns on the TransferredRequest setting here; the
            // file name itself is not passed in this method.
            if (!AL.IsNullOrEmpty(this.Context.GetInput("logfile")))
            {
                this.Request.SetConfig("TransferredRequest=On");
            }
            String recordtofile = this.Context.GetInput("recordtofile");
            if (!AL.IsNullOrEmpty(recordtofile))
            {
                // The recordtofile value is placed between double quotes inside the config string
                // as given, without escaping.
                this.Request.SetConfig("RecordToFile=\"" + recordtofile + "\"");
            }
        }
        /// <summary>
        /// Builds folder mapping xml request for traversal
        /// </summary>
        public String C(String vsrq, Boolean u, String MasterCategory)
        {
            // Returns one folder id element per line, ready to go inside a folder id list. The u
            // flag chooses DistinguishedFolderId elements checked against a known list, or
            // FolderId elements taken from vsrq as given. An empty vsrq in the u branch matches no
            // known name, so the result is empty.
            String b = "";
            /// Output for FIND REQUEST for 'DistinguishedFolderId Id'
            if (u)
            {
                String availfolders = "";
                // The longer list is used for every version that IsNewerThanExchange2010 does not
                // name as 2007 or 2010. It adds names such as archiveinbox and syncissues, which
                // the shorter list lacks.
                availfolders = this.IsNewerThanExchange2010(MasterCategory) ? "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs" : "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,publicfoldersroot";
                Object[] navpath = AL.Split(availfolders, false, ',');
                for (int i = 0; i < navpath.Length; i++)
                {
                    String k = (String)navpath[i];
                    // "*" emits every known folder, so vsrq is not split in that case.
                    if (vsrq.Equals("*"))
                    {
                        b += AL.Format("        <t:DistinguishedFolderId Id=\"{0}\"/>\r\n", k);
                    }
                    else
                    {
                        /// Changes for empty shared mailboxes. The calendar folder can be selected for empty shared mailboxes,
                        /// so it is used when the folder is in the list of folders and a shared mailbox email is set.
                        String[] selectedfolders = AL.Split(vsrq, false, ',');
                        // The outer loop walks the known list, so the output follows the known
                        // list's order and not the caller's order. For example, "inbox,calendar"
                        // produces calendar before inbox. A name in vsrq that is not in the known
                        // list produces nothing.
                        for (int j = 0; j < selectedfolders.Length; j++)
                        {
                            String i2 = (String)selectedfolders[j];
                            if (k.Equals(i2))
                            {
                                if (!AL.IsNullOrEmpty(this.Context.GetInput("sharedmailboxemail")))
                                {
                                    b += "        <t:DistinguishedFolderId Id=\"calendar\">\n\t" + "   <t:Mailbox>\n\t     <t:EmailAddress>" + this.Context.GetInput("sharedmailboxemail") + "</t:EmailAddress>\n\t   </t:Mailbox>\n" + "        </t:DistinguishedFolderId>\n";
                                }
                                else
                                {
                                    b += AL.Format("        <t:DistinguishedFolderId Id=\"{0}\"/>\r\n", i2);
                                }
                                break;
                            }
                        }
                    }
                }
            }
            else
            {
                /// Output for FIND REQUEST for non 'DistinguishedFolderId Id'
                Object[] navpath = AL.Split(vsrq, false, ',');
                // Ids are emitted in the order the caller gave them, with no check against any
                // list.
                for (int k = 0; k < navpath.Length; k++)
                {
                    String newp = (String)navpath[k];
                    b += AL.Format("        <t:FolderId Id=\"{0}\"/>\r\n", newp);
                }
            }
            return b;
        }
        /// <summary>
        /// Returns the connection id when it is enabled
        /// </summary>
        private String GetConnectionId(OperationContext OXa)
        {
            String o = null;
            // The connection id is read only when the flag input parses as true; an unparseable
            // value counts as false, and the method then returns null.
            if (AL.ParseBool(OXa.GetInput(""), false))
            {
                o = OXa.GetInput("connectionid");
            }
            return o;
        }
        /// <summary>
        /// Builds the ExchangeImpersonation section for the FindFolder request
        /// </summary>
        public String Y(String ImpUser, String ImpType)
        {
            // Returns an empty string when no user is given, so the caller can insert the result
            // into the SOAP header without checking. ImpType becomes both the opening and the
            // closing element name, and ImpUser is inserted as the text between them, without
            // escaping.
            if (!AL.IsNullOrEmpty(ImpUser))
            {
                return AL.Format("    <t:ExchangeImpersonation>\r\n      <t:ConnectingSID>\r\n        <t:{0}>{1}</t:{0}>\r\n      </t:ConnectingSID>\r\n    </t:ExchangeImpersonation>\r\n", ImpType, ImpUser);
            }
            return "";
        }

        /// <summary>
        /// Specifies the traversal settings for the FindItem operation.
        /// </summary>
        protected internal String K()
        {
            // Traversal defaults to "Shallow" when empty. The check is case-sensitive, so "deep"
            // is rejected and only the three exact spellings pass.
            String a = AL.DefaultIfEmpty(this.Context.GetInput("traversal"), "Shallow");
            if (!a.Equals("Shallow") && !a.Equals("Deep") && !a.Equals("SoftDeleted"))
            {
                throw new OperationException("ExchangeError", "Traversal must be be one of [\"Shallow\", \"Deep\", \"SoftDeleted\"].");
            }
            return a;
        }
        /// <summary>
        /// Builds the FieldURI and IndexedFieldURI elements for the request.
        /// </summary>
        /// <returns>String</returns>
        public String Q(OperationContext properties)
        {
            String select = properties.GetInput("select");
            String fielduri = "          <t:FieldURI FieldURI=\"{0}\" />\r\n";
            String fieldindex = "          <t:IndexedFieldURI FieldURI=\"{0}\" FieldIndex=\"{1}\" />\r\n";
            // select is read with GetInput and lowercased here, so calling this method with no
            // select input would fail at this point rather than return an empty string.
            select = select.ToLower();
            String b = "";
            // Each clause other than the last one needs a non-empty select, because IndexOf
            // greater than 0 needs at least one character before the match. The whole condition
            // therefore reduces to select being non-empty.
            if ((select.IndexOf("itemid") > 0 && select.IndexOf("itemchangekey") > 0 && select.Length > "itemid".Length + ",".Length + "itemchangeky".Length) || (select.IndexOf("itemid") > 0 && select.Length > "itemid".Length) || (select.IndexOf("itemchangekey") > 0 && select.Length > "itemchangekey".Length) || select.Length > 0)
            {
                for (int i = 0; i < properties.CountInput("fieldname"); i++)
                {
                    String fieldname = properties.GetInputAt("fieldname", i).ToLower();
                    // A field is kept only when it has a fielduri. Matching is a substring test on
                    // the lowercased select text, so a field name that appears inside another
                    // selected name also matches.
                    if (!AL.IsNullOrEmpty(properties.GetInputAt("fielduri", i)) && (select.Equals("*") || select.IndexOf(fieldname) > -1))
                    {
                        if (AL.IsNullOrEmpty(properties.GetInputAt("fieldindex", i)))
                        {
                            // Before appending, the output so far is searched for the exact
                            // formatted element, so repeated fieldname entries with the same URI
                            // (and index) appear only once.
                            if (b.IndexOf(AL.Format(fielduri, properties.GetInputAt("fielduri", i))) < 0)
                            {
                                b += AL.Format(fielduri, properties.GetInputAt("fielduri", i));
                            }
                        }
                        else
                        {
                            if (b.IndexOf(AL.Format(fieldindex, new String[] { properties.GetInputAt("fielduri", i), properties.GetInputAt("fieldindex", i) })) < 0)
                            {
                                b += AL.Format(fieldindex, new String[] { properties.GetInputAt("fielduri", i), properties.GetInputAt("fieldindex", i) });
                            }
                        }
                    }
                }
            }
            return b;
        }
        /// <summary>
        /// Returns the part of the response path that starts at the relationship
        /// </summary>
        public String u(String relationship, String response, String columnname)
        {
            // Returns the part of response that starts at the first "relationship/". For example,
            // "Attendees" with "/Items/Attendees/Attendee[1]/Name" gives
            // "Attendees/Attendee[1]/Name".
            Int32 indexvalue = response.IndexOf(relationship + "/");
            String temp = StringHelpers.Substring(response, indexvalue);
            Int32 openBracket = temp.IndexOf("[");
            Int32 closeBracket = temp.IndexOf("]");
            // When a column name is given and both brackets occur after position 0, the text is
            // cut before the first "[". The example above then becomes "Attendees/Attendee".
            if (openBracket > 0 && closeBracket > 0 && !AL.IsNullOrEmpty(columnname))
            {
                temp = StringHelpers.Substring(temp, 0, openBracket);
            }
            return temp;
        }
        /// <summary>
        /// Maps the table name to the classname
        /// </summary>
        public String N(String type)
        {
            // Only the contacts case is a substring test, so any table name containing "contact"
            // maps to Contact. Calendar, tasks and folders must match exactly, ignoring case, and
            // every other name falls back to Message.
            if (type.ToLower().Equals("calendar"))
            {
                return "CalendarItem";
            }
            else if (type.ToLower().IndexOf("contact") > -1)
            {
                return "Contact";
            }
            else if (type.ToLower().Equals("tasks"))
            {
                return "Task";
            }
            else if (type.ToLower().Equals("folders"))
            {
                return "Folder";
            }
            else
            {
                return "Message";
            }
        }
        /// <summary>
        /// Fetches the item and shape element
        /// Possibe values include: Calendar | Contacts | Misc Tasks
        /// </summary>
        public String A(String type)
        {
            // The two calendar attendee tables read from the same CalendarItem path as calendar.
            // Unlike N, contacts must match exactly here, so "mycontacts" falls through to
            // /Items/Message.
            if (type.ToLower().Equals("calendar") || type.ToLower().Equals("calendar_requiredattendees") || type.ToLower().Equals("calendar_optionalattendees"))
            {
                return "/Items/CalendarItem";
            }
            else if (type.ToLower().Equals("contacts"))
            {
                return "/Items/Contact";
            }
            else if (type.ToLower().Equals("tasks"))
            {
                return "/Items/Task";
            }
            else if (type.ToLower().Equals("folders"))
            {
                return "/Folders/Folder";
            }
            else if (AL.EqualsIgnoreCase(type, "Calendar_ModifiedOccurrences"))
            {
                return "/Items/CalendarItem/ModifiedOccurrences/Occurrence";
            }
            return "/Items/Message";
        }
        /// <summary>
        /// Extracts the recurrence rule during serialization
        /// </summary>
        public void D(OperationContext updateProperties, String type)
        {
            // This overload runs p with an empty operation, which takes the field-scan branch.
            this.p(updateProperties, type, "");
        }
        /// <summary>
        /// Extracts the recurrence rule during serialization
        /// </summary>
        public void p(OperationContext updateProperties, String type, String operation)
        {
            if (AL.IsNullOrEmpty(operation))
            {
                // Every fieldname entry is scanned, so when a name repeats, the last matching
                // fieldvalue is the one stored.
                for (int i = 0; i < updateProperties.CountInput("fieldname"); i++)
                {
                    if (AL.EqualsIgnoreCase(updateProperties.GetInputAt("fieldname", i), "Recurrence_Type"))
                    {
                        this.D(updateProperties.GetInputAt("fieldvalue", i));
                    }
                    else if (AL.EqualsIgnoreCase(updateProperties.GetInputAt("fieldname", i), "Recurrence_Duration"))
                    {
                        this.V(updateProperties.GetInputAt("fieldvalue", i));
                    }
                }
            }
            else
            {
                OrderedNameMap seData = new OrderedNameMap();
                XmlItemReader recurRule = new XmlItemReader(updateProperties);
                if (type.Equals("Calendar"))
                {
                    seData.Put("", "rec_type");
                    seData.Put("", "rec_dur");
                    recurRule.SetMappings(seData, "", false);
                }
                else if (type.Equals("Tasks"))
                {
                    seData.Put("", "rec_type");
                    seData.Put("", "rec_dur");
                    recurRule.SetMappings(seData, "", false);
                }
            }
        }
        /// <summary>
        /// Assigns the Recurrence_Type extended prop
        /// </summary>
        public void D(String value)
        {
            this.recurrenceType = value;
        }
        /// <summary>
        /// Assigns the Recurrence_Duration extended prop
        /// </summary>
        public void V(String value)
        {
            this.recurrenceDuration = value;
        }
        /// <summary>
        /// Returns the Recurrence_Type extended prop
        /// </summary>
        public String Y()
        {
            // The getter throws until D(string) has stored a non-empty value, either from a direct
            // call or from the field scan in p.
            if (AL.IsNullOrEmpty(this.recurrenceType))
            {
                throw new OperationException("ExchangeError", "Recurrence_Type field must be set.");
            }
            return this.recurrenceType;
        }
        /// <summary>
        /// Returns the Recurrence_Duration extended prop
        /// </summary>
        public String Q()
        {
            // Like Y(), this throws until V has stored a non-empty value.
            if (AL.IsNullOrEmpty(this.recurrenceDuration))
            {
                throw new OperationException("ExchangeError", "Recurrence_Duration field must be set.");
            }
            return this.recurrenceDuration;
        }
        /// <summary>
        /// Returns true if the server version is newer than Exchange 2010
        /// </summary>
        private Boolean IsNewerThanExchange2010(String mastercategory)
        {
            // Only the five version names listed count as old. Any other value, including an empty
            // or unknown one, is treated as newer.
            mastercategory = mastercategory.ToLower();
            if (mastercategory.Equals("exchange2007") || mastercategory.Equals("exchange2007_sp1") || mastercategory.Equals("exchange2010") || mastercategory.Equals("exchange2010_sp1") || mastercategory.Equals("exchange2010_sp2"))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the recurrence type for extended properties add/update operations
        /// </summary>
        private String recurrenceType = "";
        /// <summary>
        /// Returns the recurrence duration for extended properties add/update operations
        /// </summary>
        private String recurrenceDuration = "";

        /// <summary>
        /// A .NET custom date format with a month, day and hour without leading zeros, a four-digit
        /// year and an AM/PM designator.
        /// </summary>
        public static String J = "M/d/yyyy h:mm:ss tt";
    }
}
