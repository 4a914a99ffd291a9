// The part's tests reach its internals (they begin behind the license check).
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("RSS.Tests")]
