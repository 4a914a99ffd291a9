using System.Runtime.CompilerServices;

// The part's tests run its internal operations directly.
[assembly: InternalsVisibleTo("Twitter.Tests")]
