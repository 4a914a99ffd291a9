using System.Runtime.CompilerServices;

// The part's tests run its internal clients directly, behind the licence check of the public command.
[assembly: InternalsVisibleTo("SharePoint.Tests")]
