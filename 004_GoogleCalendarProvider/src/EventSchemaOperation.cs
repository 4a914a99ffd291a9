/*
 * Builds the column schema of a calendar events table by emitting one metadata row per column, in
 * a fixed order. Execute calls AddColumn once per column, and every row is tagged with the table
 * name taken from the context's tablename value. Each row holds the column name, the data type
 * name, the table name, an internal name under other:internalncolumname, a description, and
 * read-only and nullable flags. AddColumn then adds at most one extra flag, chosen by the column
 * name. Several internal names written here are the names CalendarQueryBuilder matches when it
 * turns filters and inserted values into request parameters.
 */
using EvdeFen.Sql;
using System;
namespace GoogleCalendarProvider {
	internal class EventSchemaOperation : OperationBase, Document {
		public string GetRootElement()
        {
			return null;
		}
		/// <summary>
		/// The extra flag comes from an else-if chain, so a name gets at most one extra entry, and
		/// names outside the chain get none. Matching is exact and case-sensitive.
		/// </summary>
		private void AddColumn(string name, string dataType, string tableName, bool readOnly, string internalName, string description, bool nullable)
        {
			this.b.addColumn("ColumnName", name);
			this.b.addColumn("DataTypeName", dataType);
			this.b.addColumn("TableName", tableName);
			this.b.addColumn("other:internalncolumname", internalName);
			this.b.addColumn("Description", description);
			// IsReadOnly uses C# bool formatting and is written as True or False; IsNullable goes
			// through ConnectionStringUtil.mh instead.
			this.b.addColumn("IsReadOnly", "" + readOnly);
			this.b.addColumn("IsNullable", ConnectionStringUtil.mh(nullable));
			// Id is the only column marked IsKey. CalendarQueryBuilder sets hasKeyFilter when a
			// filter hits a key column, which switches event requests to the /events/{id} path.
			bool flag = name.Equals("Id");
			if (flag) {
				this.b.addColumn("IsKey", "true");
			}
			else {
				// SearchTerms and SingleEvents are flagged as pseudo columns. Their internal
				// names, q and singleEvents, are event-list query parameters of the Calendar API
				// rather than event fields.
				bool flag2 = name.Equals("SearchTerms");
				if (flag2) {
					this.b.addColumn("IsPseudoColumn", "true");
				}
				else {
					bool flag3 = name.Equals("SingleEvents");
					if (flag3) {
						this.b.addColumn("IsPseudoColumn", "true");
					}
					else {
						// The attendee and reminder-override columns hold comma-separated lists.
						// For each of them, other:commavalue names a flattened field that
						// corresponds to the [index] path in its internal name.
						bool flag4 = name.Equals("AttendeesEmails");
						if (flag4) {
							this.b.addColumn("other:commavalue", "attendees_email");
						}
						else {
							bool flag5 = name.Equals("AttendeesResponseStatus");
							if (flag5) {
								this.b.addColumn("other:commavalue", "attendees_responseStatus");
							}
							else {
								bool flag6 = name.Equals("AttendeesDisplayNames");
								if (flag6) {
									this.b.addColumn("other:commavalue", "attendees_displayName");
								}
								else {
									// CalendarId is the only column flagged with
									// other:mirrorvalue.
									bool flag7 = name.Equals("CalendarId");
									if (flag7) {
										this.b.addColumn("other:mirrorvalue", "true");
									}
									else {
										bool flag8 = name.Equals("ReminderOverrideMethods");
										if (flag8) {
											this.b.addColumn("other:commavalue", "reminders_overrides_method");
										}
										else {
											bool flag9 = name.Equals("ReminderOverrideMinutes");
											if (flag9) {
												this.b.addColumn("other:commavalue", "reminders_overrides_minutes");
											}
										}
									}
								}
							}
						}
					}
				}
			}
			this.b.next();
		}
		public void Execute(HttpClientHelper context)
        {
			this.g(context);
			// The same column set is produced for whatever table name the context supplies, and
			// each row repeats that name.
			string text = context.getValue("tablename");
			// Many columns pass an empty internal name. Only columns with a non-empty internal
			// name carry a service field name that differs from the column name, such as
			// start_dateTime for StartDateTime.
			this.AddColumn("Id", "string", text, true, "", "The Id of the event.", false);
			this.AddColumn("CalendarId", "string", text, true, "", "Calendar Id", false);
			this.AddColumn("Summary", "string", text, false, "", "The title of the event.", true);
			this.AddColumn("Description", "string", text, false, "", "The description of the event.", true);
			this.AddColumn("Location", "string", text, false, "", "The geographic location of the event as free-form text.", true);
			this.AddColumn("AllDayEvent", "boolean", text, false, "", "This value sets whether or not the event is an all-day event.", true);
			// StartDate and EndDate use the date type, and StartDateTime and EndDateTime use
			// datetime. InsertEventOperation sets hasDates only when both StartDate and EndDate
			// are non-empty.
			this.AddColumn("StartDate", "date", text, false, "start_date", "The start date if this is an all-day event.", true);
			// start_dateTime is the name CalendarQueryBuilder checks when it turns a < or <=
			// filter into timeMax.
			this.AddColumn("StartDateTime", "datetime", text, false, "start_dateTime", "The (inclusive) start time of the event. For a recurring event, this value is the start time of the first instance.", true);
			this.AddColumn("StartDateTimeZone", "string", text, false, "start_timeZone", "The time zone in which the start date time is specified.", true);
			this.AddColumn("EndDate", "date", text, false, "end_date", "The end date if this is an all-day event.", true);
			// end_dateTime is the name CalendarQueryBuilder checks when it turns a > or >= filter
			// into timeMin.
			this.AddColumn("EndDateTime", "datetime", text, false, "end_dateTime", "The (exclusive) end time of the event. For a recurring event, this value is the end time of the first instance.", true);
			this.AddColumn("EndDateTimeZone", "string", text, false, "end_timeZone", "The time zone in which the end date time is specified.", true);
			this.AddColumn("OriginalStartTimeDateTime", "datetime", text, false, "originalStartTime_dateTime", "For an instance of a recurring event, this value is the time when the event would start according to the recurrence data in the recurring event identified by RecurringEventId.", true);
			// BuildColumnValues matches this column case-insensitively as sendNotification. On
			// INSERT it sends the value as a query parameter named by this internal name,
			// sendNotifications, rather than as a body value.
			this.AddColumn("SendNotification", "boolean", text, false, "sendNotifications", "This value sets whether to send a notification when performing an insert or update.", true);
			this.AddColumn("Kind", "string", text, true, "", "The type of the resource, returned in the format calendar#event.", false);
			this.AddColumn("ETag", "string", text, true, "", "The ETag of the resource.", false);
			this.AddColumn("Status", "string", text, false, "", "The status of the event.", true);
			this.AddColumn("HTMLLink", "string", text, true, "", "The absolute link to the event in the Google Calendar Web UI.", false);
			this.AddColumn("Created", "datetime", text, true, "", "The creation time of the event.", false);
			this.AddColumn("Updated", "datetime", text, true, "", "The latest modification time of the event.", false);
			// ColorId is the only column typed as integer; every other non-text column here is
			// boolean, date or datetime.
			this.AddColumn("ColorId", "integer", text, false, "colorId", "The color of the event. This value is an Id referring to an entry in the event section of the colors definitions.", true);
			this.AddColumn("CreatorEmail", "string", text, true, "creator_email", "The creator's email address, if available.", false);
			this.AddColumn("CreatorDisplayName", "string", text, true, "creator_displayName", "The creator's name, if available.", false);
			this.AddColumn("OrganizerEmail", "string", text, false, "organizer_email", "The organizer's email address, if available.", false);
			this.AddColumn("OrganizerDisplayName", "string", text, false, "organizer_displayName", "The organizer's name, if available.", true);
			this.AddColumn("Recurrences", "string", text, false, "recurrence", "A pipe-separated list of RRULE, EXRULE, RDATE, and EXDATE lines for a recurring event. This field is omitted for single events or instances of recurring events. OriginalStartTimeDateTime must be set in order to modify this value.", true);
			this.AddColumn("RecurringEventId", "string", text, true, "", "For an instance of a recurring event, this value is the event Id of the recurring event itself.", false);
			this.AddColumn("Transparency", "string", text, false, "transparency", "This value sets whether the event blocks time on the calendar. If set to transparent, the event does not block time on the calendar.  If set to opaque, the event blocks time; this is the default value.", true);
			this.AddColumn("Visibility", "string", text, false, "", "The visibility of the event.", true);
			this.AddColumn("ICalUid", "string", text, true, "", "The event Id in the iCalendar format.", false);
			this.AddColumn("Sequence", "string", text, false, "", "The sequence number as per iCalendar.", false);
			// The three attendee columns and the two reminder-override columns are the five that
			// AddColumn gives an other:commavalue entry.
			this.AddColumn("AttendeesEmails", "string", text, false, "attendees[index]/email", "A comma-separated list of attendee's email addresses, if available.", true);
			this.AddColumn("AttendeesDisplayNames", "string", text, false, "attendees[index]/displayName", "A comma-separated list of attendee's names, if available.", true);
			this.AddColumn("AttendeesResponseStatus", "string", text, false, "attendees[index]/responseStatus", "A comma-separated list of attendee's response status, if available.", true);
			this.AddColumn("AttendeesOmitted", "boolean", text, true, "", "This field sets whether attendees have been omitted from the event's representation. When updating an event, this field can be used to update only the participant's response. When retrieving an event, the attendees that are returned are restricted to only the participant by the MaxAttendees query parameter.", true);
			this.AddColumn("ExtendedPropertiesPrivateKey", "string", text, false, "extendedProperties_private_key", "This field contains properties that are private to the copy of the event that appears on the calendar.", true);
			this.AddColumn("ExtendedPropertiesPrivateValue", "string", text, false, "extendedProperties_private_value", "This field contains properties that are private to the copy of the event that appears on the calendar.", true);
			this.AddColumn("ExtendedPropertiesSharedKey", "string", text, false, "extendedProperties_shared_key", "This field contains properties that are shared between copies of the event on other attendees' calendars.", true);
			this.AddColumn("ExtendedPropertiesSharedValue", "string", text, false, "extendedProperties_shared_value", "This field contains properties that are shared between copies of the event on other attendees' calendars.", true);
			this.AddColumn("AnyoneCanAddSelf", "boolean", text, true, "anyoneCanAddSelf", "This value sets whether anyone can invite themselves to the event.", true);
			this.AddColumn("GuestsCanInviteOthers", "boolean", text, false, "guestsCanInviteOthers", "This value sets whether attendees other than the organizer can invite others to the event.", true);
			this.AddColumn("GuestsCanSeeOtherGuests", "boolean", text, false, "guestsCanSeeOtherGuests", "This value sets whether attendees other than the organizer can see who the event's attendees are.", true);
			this.AddColumn("GuestsCanModify", "boolean", text, false, "guestsCanModify", "Whether attendees other than the organizer can modify the event.", true);
			this.AddColumn("PrivateCopy", "boolean", text, true, "", "This value sets whether this is a private event copy where changes are not shared with other copies on other calendars.", false);
			this.AddColumn("RemindersUseDefault", "boolean", text, false, "reminders_useDefault", "This value sets whether the default reminders of the calendar apply to the event.", false);
			this.AddColumn("ReminderOverrideMethods", "string", text, false, "reminders/overrides[index]/method", "A comma-separated list of the methods used by the reminder. The possible values are EMAIL, SMS, and POPUP.", true);
			this.AddColumn("ReminderOverrideMinutes", "string", text, false, "reminders/overrides[index]/minutes", "A comma-separated list of the minutes before the start of the event when the corresponding ReminderOverrideMethod should trigger.", true);
			// SearchTerms and SingleEvents are read-only and non-nullable, so they serve as filter
			// inputs, with CalendarQueryBuilder sending equality filters on non-date columns as
			// name=value parameters.
			this.AddColumn("SearchTerms", "string", text, true, "q", "Free text search terms to find events that match these terms in any field, except for extended properties.", false);
			this.AddColumn("SingleEvents", "string", text, true, "singleEvents", "Whether to expand recurring events into instances", false);
		}
	}
}
