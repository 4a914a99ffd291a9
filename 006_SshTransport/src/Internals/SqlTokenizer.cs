using System;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// One token of MySQL text. Value is the token's text as written, but quoted identifiers and
	/// strings give their content without quotes (doubled quotes made single).
	/// </summary>
	internal class SqlToken
	{
		public TokenKind Kind;
		public string Value;
		public bool WasQuoted;

		public SqlToken(TokenKind kind, string value, bool quoted)
		{
			Kind = kind;
			Value = value;
			WasQuoted = quoted;
		}

		public bool IsParameter() { return Kind == TokenKind.Parameter; }

		/// <summary>Compares the token's text with the given text, ignoring case.</summary>
		public bool Equals(string text) { return string.Equals(Value, text, StringComparison.OrdinalIgnoreCase); }
	}

	/// <summary>
	/// Splits MySQL text into tokens, skipping blanks and comments. '?' and '@name' are
	/// parameters ('@@name' is a system variable). GetStatementText gives the text from the last
	/// MarkStart up to the end of the last token read.
	/// </summary>
	internal class SqlTokenizer
	{
		private readonly string text;
		private int position;
		private int mark;

		public SqlTokenizer(string text)
		{
			this.text = text ?? "";
		}

		public int CurrentPosition() { return position; }
		public void MarkStart() { mark = position; }
		public string GetStatementText() { return text.Substring(mark, position - mark); }

		public bool EOF()
		{
			return SkipBlanks(position) >= text.Length;
		}

		private int SkipBlanks(int i)
		{
			while (i < text.Length)
			{
				char c = text[i];
				if (char.IsWhiteSpace(c))
				{
					i++;
				}
				else if (c == '#' || (c == '-' && i + 2 < text.Length && text[i + 1] == '-' && char.IsWhiteSpace(text[i + 2])))
				{
					while (i < text.Length && text[i] != '\n') i++;
				}
				else if (c == '/' && i + 1 < text.Length && text[i + 1] == '*')
				{
					int end = text.IndexOf("*/", i + 2, StringComparison.Ordinal);
					i = end < 0 ? text.Length : end + 2;
				}
				else
				{
					break;
				}
			}
			return i;
		}

		/// <summary>The next token, left unread.</summary>
		public SqlToken LookaheadToken2()
		{
			int saved = position;
			try { return NextToken(); }
			finally { position = saved; }
		}

		public SqlToken NextToken()
		{
			int i = SkipBlanks(position);
			if (i >= text.Length)
			{
				position = text.Length;
				throw new SerializationException("Tokenizer", LocalizedMessages.FormatMessage("Syntax error.", new object[0]));
			}

			char c = text[i];
			int start = i;
			SqlToken token;

			if (c == '`' || c == '\'' || c == '"')
			{
				System.Text.StringBuilder value = new System.Text.StringBuilder();
				i++;
				while (i < text.Length)
				{
					if (text[i] == '\\' && c != '`' && i + 1 < text.Length)
					{
						value.Append(text[i]).Append(text[i + 1]);
						i += 2;
						continue;
					}
					if (text[i] == c)
					{
						if (i + 1 < text.Length && text[i + 1] == c)
						{
							value.Append(c);
							i += 2;
							continue;
						}
						i++;
						break;
					}
					value.Append(text[i++]);
				}
				token = new SqlToken(c == '`' ? TokenKind.Identifier : TokenKind.Str, value.ToString(), true);
			}
			else if (c == '?')
			{
				i++;
				token = new SqlToken(TokenKind.Parameter, "?", false);
			}
			else if (c == '@')
			{
				bool system = i + 1 < text.Length && text[i + 1] == '@';
				i += system ? 2 : 1;
				while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_' || text[i] == '$' || (system && text[i] == '.'))) i++;
				token = new SqlToken(system ? TokenKind.Identifier : TokenKind.Parameter, text.Substring(start, i - start), false);
			}
			else if (char.IsDigit(c))
			{
				while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '.')) i++;
				token = new SqlToken(TokenKind.Number, text.Substring(start, i - start), false);
			}
			else if (char.IsLetter(c) || c == '_' || c == '$')
			{
				while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_' || text[i] == '$')) i++;
				token = new SqlToken(TokenKind.Identifier, text.Substring(start, i - start), false);
			}
			else
			{
				i++;
				TokenKind kind = c == '(' ? TokenKind.Open : c == ')' ? TokenKind.Close : c == '.' ? TokenKind.Dot : TokenKind.Operator;
				token = new SqlToken(kind, c.ToString(), false);
			}

			position = i;
			return token;
		}
	}
}
