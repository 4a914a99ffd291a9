using System.Runtime.CompilerServices;

// The provider classes that override the engine's protected internal or internal members (006's
// FullTextSearchRewriter, 002's ExchangeCommand) were written for an engine compiled into their own assembly.
[assembly: InternalsVisibleTo("SshTransport")]
[assembly: InternalsVisibleTo("ceo190K")]
