/*
 * Builds a Microsoft Graph snoozeReminder request for one event. It reads url, EventId, dateTime
 * and timeZone from the input item and rejects a missing id or a missing date/zone pair. It then
 * stores the target address in g and a JSON body carrying the new reminder time in M.
 */
namespace ceo190K
{
    using System;
    using EvdeFen;
    using System.Data.Common;
    using System.Windows.Forms;

    /// <summary>
    /// Snoozes the reminder of an event through Microsoft Graph.
    /// </summary>
    internal class GraphSnoozeEventReminderProcedure : GraphJsonProcedure
    {
        /// <summary>
        /// Builds the request for the SnoozeEventReminder method.
        /// </summary>
        public override void gs()
        {
            String x = Input.GetAttribute("url");
            /// Build the request for the SnoozeEventReminder method
            String EventId = Input.GetAttribute("EventId");
            // An empty EventId stops the build before g or M is assigned, so no partial request is
            // left behind.
            if (AL.IsNullOrEmpty(EventId))
            {
                Object[] args;
                
                args = new Object[] { "EventId" };
                throw GraphResources.K("500", "Column {0} is required", args);
            }

            String localTime = Input.GetAttribute("dateTime");
            String timeZone = Input.GetAttribute("timeZone");
            if (AL.IsNullOrEmpty(localTime) || AL.IsNullOrEmpty(timeZone))
            {
                Object[] args;
                
                args = new Object[] { "DateTime and TimeZone" };
                throw GraphResources.K("500", "Columns {0} are required", args);
            }
            // The raw dateTime text is parsed and reformatted with an empty format string, and the
            // reformatted text is what goes into the body.
            ServiceDateTime prompt = ServiceDateTime.Parse(localTime);
            localTime = prompt.Format("");
            String content = "{ \n \"newReminderTime\": { \n \"dateTime\": \" " + localTime + "\", \n \"timeZone\": \"" + timeZone + "\" \n }\n}";

            // For example, EventId "AAMk1" gives url, then O, then "events/AAMk1/snoozeReminder".
            this.g = x + O + "events/" + EventId + "/snoozeReminder";
            this.M = content;
        }
    }
}
