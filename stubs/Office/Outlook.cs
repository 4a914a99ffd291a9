// Stand-in for the mail program's object model (Microsoft.Office.Interop.Outlook) as far as the
// add-in's Outlook connection calls it: folders and their items, held in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Outlook
{
    public enum OlObjectClass { olAppointment = 26, olContact = 40, olJournal = 42, olMail = 43, olNote = 44, olTask = 48 }

    public class Application
    {
        public _NameSpace GetNamespace(string Type) { return new _NameSpace(); }
    }

    public class _NameSpace
    {
        public void Logon(object Profile = null, object Password = null, object ShowDialog = null, object NewSession = null) { }
        public void Logoff() { }

        public Folder GetFolderFromID(string EntryIDFolder, object EntryIDStore = null)
        {
            // Always throws here, where the mail program returns the folder with that entry ID.
            throw new System.Runtime.InteropServices.COMException("The mail program's folder " + EntryIDFolder + " is not available here.");
        }

        public MAPIFolder PickFolder()
        {
            // Always throws here, where the mail program shows its folder dialog and returns the
            // chosen folder, or null when it is cancelled.
            throw new System.Runtime.InteropServices.COMException("The mail program's folder picker is not available here.");
        }
    }

    public class MAPIFolder
    {
        public string Name { get; set; } = "";
        public string EntryID { get; set; } = "";
        public string StoreID { get; set; } = "";
        public Items Items { get; } = new Items();
    }

    public class Folder : MAPIFolder { }

    public class Items : IEnumerable
    {
        internal readonly List<object> List = new List<object>();
        public int Count { get { return List.Count; } }
        public IEnumerator GetEnumerator() { return List.GetEnumerator(); }
        public bool IncludeRecurrences { get; set; }
        private int _found = -1;
        private string _filter;
        /// <summary>
        /// Does nothing, so items stay in list order; the mail program sorts them by Property.
        /// </summary>
        public void Sort(string Property, object Descending = null) { }
        /// <summary>
        /// Filter is only stored and never applied; the mail program's Find returns only an item
        /// that matches it.
        /// </summary>
        public object Find(string Filter) { _filter = Filter; _found = -1; return FindNext(); }
        /// <summary>The stand-in holds no items that a filter could match beyond the list order.</summary>
        public object FindNext() { _found++; return _found < List.Count ? List[_found] : null; }
    }

    public class MailItem { public OlObjectClass Class { get { return OlObjectClass.olMail; } } public string Subject { get; set; } = ""; public string Body { get; set; } = ""; public string To { get; set; } = ""; public string CC { get; set; } = ""; public string SenderName { get; set; } = ""; public string SenderEmailAddress { get; set; } = ""; public DateTime ReceivedTime { get; set; } }
    public class AppointmentItem { public OlObjectClass Class { get { return OlObjectClass.olAppointment; } } public string Subject { get; set; } = ""; public string Body { get; set; } = ""; public DateTime Start { get; set; } public DateTime End { get; set; } public int Duration { get; set; } public string Location { get; set; } = ""; public string Organizer { get; set; } = ""; public int Importance { get; set; } public int Sensitivity { get; set; } public bool AllDayEvent { get; set; } }
    public class ContactItem { public OlObjectClass Class { get { return OlObjectClass.olContact; } } public string Subject { get; set; } = ""; public string FirstName { get; set; } = ""; public string LastName { get; set; } = ""; public string CompanyName { get; set; } = ""; public string Email1Address { get; set; } = ""; public string BusinessTelephoneNumber { get; set; } = ""; public string HomeTelephoneNumber { get; set; } = ""; public string MobileTelephoneNumber { get; set; } = ""; }
    public class JournalItem { public OlObjectClass Class { get { return OlObjectClass.olJournal; } } public string Subject { get; set; } = ""; public string Type { get; set; } = ""; public DateTime Start { get; set; } public int Duration { get; set; } public string Companies { get; set; } = ""; }
    public class NoteItem { public OlObjectClass Class { get { return OlObjectClass.olNote; } } public string Subject { get; set; } = ""; public string Body { get; set; } = ""; public string Categories { get; set; } = ""; public DateTime CreationTime { get; set; } public DateTime LastModificationTime { get; set; } }
    public class TaskItem { public OlObjectClass Class { get { return OlObjectClass.olTask; } } public string Subject { get; set; } = ""; public string Body { get; set; } = ""; public DateTime StartDate { get; set; } public DateTime DueDate { get; set; } public int Status { get; set; } }
}
