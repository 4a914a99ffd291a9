using System.Runtime.CompilerServices;

// The part's tests run its internal classes directly.
[assembly: InternalsVisibleTo("Facebook.Tests")]
