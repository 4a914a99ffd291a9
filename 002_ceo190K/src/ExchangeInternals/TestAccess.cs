[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Exchange.Tests")]
