using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("GoogleSheets.Tests")]
