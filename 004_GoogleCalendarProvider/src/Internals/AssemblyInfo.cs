using System.Runtime.CompilerServices;

// The part's tests run its internal operations on input they give them.
[assembly: InternalsVisibleTo("GoogleCalendar.Tests")]
