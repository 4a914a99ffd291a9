using System.Runtime.CompilerServices;

// The tests run the provider's own protocol classes on a local server.
[assembly: InternalsVisibleTo("MySQL.Tests")]
