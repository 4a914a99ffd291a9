/*
 * Turns statement text into SqlToken values on demand, one token of lookahead at a time.
 * LookaheadToken2 scans ahead from _pos, caches the token and its end offset, then puts _pos back,
 * so peeking repeatedly costs one scan. NextToken moves _pos and _lastEnd to the cached end, and
 * MarkStart, GetStatementText, Save, Restore and Error all read that shared position state. Scan
 * skips whitespace and comments, then picks a token kind from the first character or two.
 * ReadWord, ReadNumber and ReadQuoted advance _pos over the token's text.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace EvdeFen.Sql
{
    /// <summary>
    /// Splits statement text into tokens: words and keywords, [bracketed], "double" and `back`
    /// quoted identifiers, 'string' literals, numbers, @name, :name and ? parameters, operators
    /// and punctuation. Comments (-- and /* */) are skipped. Read for the MySQL dialect, "double"
    /// quoted runs are strings too and a backslash in a string escapes the next character.
    /// </summary>
    public class SqlTokenizer
    {
        /// <summary>
        /// Compared without regard to case. NULL, TRUE and FALSE are listed but Scan checks them
        /// first, so they get the Null and Bool kinds, not Keyword.
        /// </summary>
        private static readonly HashSet<string> Keywords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "LIKE", "IS", "NULL", "BETWEEN", "EXISTS",
            "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "NATURAL", "ON", "USING", "AS",
            "GROUP", "BY", "HAVING", "ORDER", "ASC", "DESC", "LIMIT", "OFFSET", "TOP", "DISTINCT", "ALL",
            "UNION", "EXCEPT", "INTERSECT", "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE", "UPSERT",
            "EXEC", "EXECUTE", "CALL", "CREATE", "DROP", "ALTER", "TABLE", "CASE", "WHEN", "THEN", "ELSE",
            "END", "TRUE", "FALSE", "NULLS", "FIRST", "LAST", "ESCAPE", "FETCH", "NEXT", "ROWS", "ONLY",
            "APPLY", "WITH", "IF", "REPLICATE", "CACHE", "GETDELETED", "MERGE", "COMMIT", "KILL", "RESET"
        };

        private readonly string _text;
        /// <summary>
        /// Where the next scan begins. While a token is cached this stays before that token's
        /// leading whitespace.
        /// </summary>
        private int _pos;
        private int _markStart;
        /// <summary>
        /// End offset of the last consumed token; GetStatementText and CurrentPosition read it.
        /// </summary>
        private int _lastEnd;
        private SqlToken _peeked;
        /// <summary>
        /// Offset just past the cached token, which NextToken copies into _pos and _lastEnd.
        /// </summary>
        private int _peekedEnd;
        private readonly bool _mySql;

        public SqlTokenizer(string text)
        {
            // A null text reads as empty, so the first peek returns SqlToken.Empty.
            _text = text ?? "";
        }

        /// <summary>Reads the text as the dialect writes it (MySQL's strings; others as the plain tokenizer).</summary>
        public SqlTokenizer(string text, IDialect dialect) : this(text)
        {
            // Fixed for the tokenizer's life. It makes "double" quoted runs into string literals
            // and turns on backslash escapes in ReadQuoted.
            _mySql = dialect is MySQLDialect;
        }

        public string GetText()
        {
            return _text;
        }

        /// <summary>True when no token is left.</summary>
        public bool EOF()
        {
            return LookaheadToken2().IsEmpty();
        }

        /// <summary>The offset where the next token's scan starts.</summary>
        public int CurrentPosition()
        {
            // With a token cached, _pos has been put back before that token, so the end of the
            // last consumed token is given instead.
            return _peeked != null ? _lastEnd : _pos;
        }

        /// <summary>Starts the text that GetStatementText returns at the next token.</summary>
        public void MarkStart()
        {
            // SkipSpace does nothing while a token is cached. Only with nothing cached does the
            // mark land on the next token's first character.
            SkipSpace();
            _markStart = CurrentPosition();
        }

        /// <summary>The text from the mark (or the start) to the end of the last token read.</summary>
        public string GetStatementText()
        {
            // For "  SELECT a", MarkStart sets the mark to 2. After reading SELECT and a, _lastEnd
            // is 10, giving "SELECT a". Math.Max keeps the length at zero when nothing has been
            // read since the mark.
            return _text.Substring(_markStart, Math.Max(0, _lastEnd - _markStart));
        }

        /// <summary>Reads and consumes the next token; SqlToken.Empty at the end.</summary>
        public SqlToken NextToken()
        {
            // Peeking first means a token already cached is not scanned twice.
            SqlToken token = LookaheadToken2();
            _peeked = null;
            _pos = _peekedEnd;
            _lastEnd = _peekedEnd;
            return token;
        }

        /// <summary>The next token, left unread.</summary>
        public SqlToken LookaheadToken2()
        {
            if (_peeked == null)
            {
                // Scan moves _pos past the token, so the old value is kept and put back; only
                // NextToken advances.
                int save = _pos;
                _peeked = Scan();
                _peekedEnd = _pos;
                _pos = save;
            }
            return _peeked;
        }

        public SqlToken Next()
        {
            return NextToken();
        }

        /// <summary>Peeks at the next token; Next consumes it.</summary>
        public SqlToken NextKeyword()
        {
            // Only peeks; the token stays unread until Next or NextToken.
            return LookaheadToken2();
        }

        /// <summary>The tokenizer's place, to come back to with Restore.</summary>
        internal int[] Save()
        {
            LookaheadToken2();
            // Peeking leaves _pos and _lastEnd as they were, so this pair is the place before the
            // next token.
            return new int[] { _pos, _lastEnd };
        }

        internal void Restore(int[] mark)
        {
            _pos = mark[0];
            _lastEnd = mark[1];
            // Dropping the cached token makes the next peek scan again from the restored _pos.
            _peeked = null;
        }

        /// <summary>Consumes the next token if it is the given word or symbol.</summary>
        public bool Accept(string text)
        {
            // Goes through SqlToken.Equals(string), so a quoted identifier or string literal never
            // matches the word.
            if (LookaheadToken2().Equals(text))
            {
                NextToken();
                return true;
            }
            return false;
        }

        /// <summary>Consumes the next token, which must be the given word or symbol.</summary>
        public SqlToken Expect(string text)
        {
            // The token is consumed before it is checked, so on a mismatch the error's position
            // falls after the wrong token.
            SqlToken token = NextToken();
            if (!token.Equals(text))
                throw Error(string.Format("Expected '{0}' but found {1}.", text, Describe(token)));
            return token;
        }

        public void EnsureNextToken(string text)
        {
            Expect(text);
        }

        /// <summary>A syntax error at the current position.</summary>
        public SqlParseException Error(string message)
        {
            return new SqlParseException(message, _text, CurrentPosition());
        }

        internal static string Describe(SqlToken token)
        {
            // Used in error messages; the end of the text is written out in words rather than as
            // empty quotes.
            return token.IsEmpty() ? "the end of the statement" : "'" + token.Value + "'";
        }

        private void SkipSpace()
        {
            if (_peeked != null)
                return;
            while (_pos < _text.Length)
            {
                char c = _text[_pos];
                if (char.IsWhiteSpace(c))
                {
                    _pos++;
                }
                else if (c == '-' && Peek(1) == '-')
                {
                    // A line comment runs up to the newline; the loop's whitespace branch then
                    // skips the newline.
                    while (_pos < _text.Length && _text[_pos] != '\n')
                        _pos++;
                }
                else if (c == '/' && Peek(1) == '*')
                {
                    int end = _text.IndexOf("*/", _pos + 2, StringComparison.Ordinal);
                    _pos = end < 0 ? _text.Length : end + 2;
                }
                else
                {
                    break;
                }
            }
        }

        private char Peek(int offset)
        {
            int i = _pos + offset;
            // Past the end it gives '\0', which is neither a digit nor a word character, so the
            // look-ahead tests fail there without an index check.
            return i < _text.Length ? _text[i] : '\0';
        }

        private SqlToken Scan()
        {
            SkipSpace();
            if (_pos >= _text.Length)
                return SqlToken.Empty;
            int start = _pos;
            char c = _text[_pos];
            if (c == '\'')
                return new SqlToken(TokenKind.Str, ReadQuoted('\'', '\''), true, start);
            // Checked before the word branch so that N'abc' is not read as the identifier N. The
            // token's Position stays on the N, and _pos moves to the quote for ReadQuoted.
            if ((c == 'N' || c == 'n') && Peek(1) == '\'')
            {
                // N'...' is a string literal in national characters.
                _pos++;
                return new SqlToken(TokenKind.Str, ReadQuoted('\'', '\''), true, start);
            }
            if (c == '[')
                return new SqlToken(TokenKind.Identifier, ReadQuoted('[', ']'), true, start);
            // Must come before the next test, which otherwise makes every "double" run an
            // identifier.
            if (c == '"' && _mySql)
                return new SqlToken(TokenKind.Str, ReadQuoted('"', '"'), true, start);
            if (c == '"')
                return new SqlToken(TokenKind.Identifier, ReadQuoted('"', '"'), true, start);
            if (c == '`')
                return new SqlToken(TokenKind.Identifier, ReadQuoted('`', '`'), true, start);
            // ".5" is read as a number, but in "t.col" the dot is followed by a letter and becomes
            // a Dot token.
            if (char.IsDigit(c) || (c == '.' && char.IsDigit(Peek(1))))
                return new SqlToken(TokenKind.Number, ReadNumber(), false, start);
            // The prefix stays in the value, so @id gives "@id". A lone ':' or '@' falls through
            // and becomes a one-character operator.
            if ((c == '@' || c == ':') && IsWordChar(Peek(1)))
            {
                _pos++;
                return new SqlToken(TokenKind.Parameter, c + ReadWord(), false, start);
            }
            if (c == '?')
            {
                _pos++;
                return new SqlToken(TokenKind.Parameter, "?", false, start);
            }
            if (IsWordChar(c))
            {
                // Digits were taken by the number branch, so a word here starts with a letter,
                // '_', '$' or '#'.
                string word = ReadWord();
                if (string.Equals(word, "NULL", StringComparison.OrdinalIgnoreCase))
                    return new SqlToken(TokenKind.Null, word, false, start);
                if (string.Equals(word, "TRUE", StringComparison.OrdinalIgnoreCase) || string.Equals(word, "FALSE", StringComparison.OrdinalIgnoreCase))
                    return new SqlToken(TokenKind.Bool, word, false, start);
                return new SqlToken(Keywords.Contains(word) ? TokenKind.Keyword : TokenKind.Identifier, word, false, start);
            }
            // _pos now points past c, so Peek(0) below looks at the following character.
            _pos++;
            switch (c)
            {
                case '(':
                    return new SqlToken(TokenKind.Open, "(", false, start);
                case ')':
                    return new SqlToken(TokenKind.Close, ")", false, start);
                case '.':
                    return new SqlToken(TokenKind.Dot, ".", false, start);
                case '{':
                    return new SqlToken(TokenKind.ESCInitiator, "{", false, start);
                case '}':
                    return new SqlToken(TokenKind.ESCTerminator, "}", false, start);
                case '<':
                    // Gives "<=" or "<>"; a lone '<' falls out of the switch.
                    if (Peek(0) == '=' || Peek(0) == '>')
                        return new SqlToken(TokenKind.Operator, "<" + _text[_pos++], false, start);
                    break;
                case '>':
                case '!':
                    if (Peek(0) == '=')
                        return new SqlToken(TokenKind.Operator, c + "" + _text[_pos++], false, start);
                    break;
                case '|':
                    if (Peek(0) == '|')
                    {
                        _pos++;
                        return new SqlToken(TokenKind.Operator, "||", false, start);
                    }
                    break;
            }
            // Any other character is a one-character operator, such as "=", ",", "*" or "-".
            return new SqlToken(TokenKind.Operator, c.ToString(), false, start);
        }

        private static bool IsWordChar(char c)
        {
            // Letters and digits by char's Unicode test, plus '_', '$' and '#'.
            return char.IsLetterOrDigit(c) || c == '_' || c == '$' || c == '#';
        }

        private string ReadWord()
        {
            int start = _pos;
            while (_pos < _text.Length && IsWordChar(_text[_pos]))
                _pos++;
            return _text.Substring(start, _pos - start);
        }

        private string ReadNumber()
        {
            int start = _pos;
            // Takes any run of digits and dots as one number.
            while (_pos < _text.Length && (char.IsDigit(_text[_pos]) || _text[_pos] == '.'))
                _pos++;
            if (_pos < _text.Length && (_text[_pos] == 'e' || _text[_pos] == 'E'))
            {
                // An exponent counts only if a digit follows the e and its optional sign. "1.5e-3"
                // is one token, while "3ex" rolls back to "3" and leaves "ex" for the next scan.
                int save = _pos++;
                if (_pos < _text.Length && (_text[_pos] == '+' || _text[_pos] == '-'))
                    _pos++;
                if (_pos < _text.Length && char.IsDigit(_text[_pos]))
                {
                    while (_pos < _text.Length && char.IsDigit(_text[_pos]))
                        _pos++;
                }
                else
                {
                    _pos = save;
                }
            }
            return _text.Substring(start, _pos - start);
        }

        /// <summary>Reads a quoted run; a doubled closing quote stands for one.</summary>
        private string ReadQuoted(char open, char close)
        {
            int start = _pos;
            _pos++;
            StringBuilder sb = new StringBuilder();
            // Backslash escapes apply only to MySQL strings, never to [bracketed] or `back` quoted
            // names.
            bool escapes = _mySql && (open == '\'' || open == '"');
            while (true)
            {
                if (_pos >= _text.Length)
                    throw new SqlParseException("Unterminated quoted text.", _text, start);
                char c = _text[_pos++];
                // A backslash as the last character is kept as text, and the loop then reports the
                // run as unterminated.
                if (c == '\\' && escapes && _pos < _text.Length)
                {
                    sb.Append(Unescape(_text[_pos++]));
                    continue;
                }
                if (c == close)
                {
                    // A doubled close stands for one, so 'it''s' gives it's and [a]]b] gives a]b.
                    if (_pos < _text.Length && _text[_pos] == close)
                    {
                        sb.Append(close);
                        _pos++;
                        continue;
                    }
                    return sb.ToString();
                }
                sb.Append(c);
            }
        }

        /// <summary>A MySQL escape: \0 \b \n \r \t \Z stand for control characters, \% and \_ keep
        /// their backslash (LIKE reads them), any other character stands for itself.</summary>
        private static string Unescape(char c)
        {
            switch (c)
            {
                case '0': return "\0";
                case 'b': return "\b";
                case 'n': return "\n";
                case 'r': return "\r";
                case 't': return "\t";
                case 'Z': return "\x1A";
                case '%':
                // These keep their backslash so that a LIKE pattern still sees an escaped
                // wildcard.
                case '_': return "\\" + c;
                default: return c.ToString();
            }
        }
    }
}
