using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// One token of a statement. Value holds the text without its quotes; words compare to plain
    /// text without regard to case.
    /// </summary>
    public class SqlToken
    {
        public TokenKind Kind;
        public string Value;
        public bool WasQuoted;
        public int Position;

        public SqlToken(TokenKind kind, string value) : this(kind, value, false, -1)
        {
        }

        public SqlToken(TokenKind kind, string value, bool wasQuoted, int position)
        {
            Kind = kind;
            Value = value;
            WasQuoted = wasQuoted;
            Position = position;
        }

        /// <summary>The token's text, as the statement parsers read it.</summary>
        public string Text
        {
            get { return Value; }
        }

        public bool IsParameter()
        {
            return Kind == TokenKind.Parameter;
        }

        public bool IsEmpty()
        {
            return Value == null;
        }

        public override bool Equals(object obj)
        {
            if (obj is SqlToken)
            {
                SqlToken other = (SqlToken)obj;
                return other.Kind == Kind && string.Equals(Value, other.Value, StringComparison.OrdinalIgnoreCase);
            }
            if (obj is string)
            {
                // A quoted identifier or a string literal never matches a keyword or symbol.
                return !WasQuoted && string.Equals(Value, (string)obj, StringComparison.OrdinalIgnoreCase);
            }
            return false;
        }

        public override int GetHashCode()
        {
            return Value == null ? 0 : Value.ToUpperInvariant().GetHashCode();
        }

        public override string ToString()
        {
            return Value;
        }

        /// <summary>The end of the statement.</summary>
        public static readonly SqlToken Empty = new SqlToken(TokenKind.Null, null);
        public static readonly SqlToken OpenParen = new SqlToken(TokenKind.Open, "(");
        public static readonly SqlToken CloseParen = new SqlToken(TokenKind.Close, ")");
        public static readonly SqlToken Dot = new SqlToken(TokenKind.Dot, ".");
    }
}
