using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// The engine's tokenizer reading MySQL text: '...' and "..." strings with backslash escapes,
	/// `...` identifiers. The part's statements, procedure calls and metadata code read SQL with it.
	/// </summary>
	internal class SqlTokenizer : EvdeFen.Sql.SqlTokenizer
	{
		public SqlTokenizer(string text) : base(text, new MySQLDialect())
		{
		}
	}
}
