/*
 * Classifies lexer tokens, including quoted and unquoted strings, brackets, dots, comments, escape
 * delimiters and references.
 */
namespace EvdeFen.Sql
{
    public enum TokenKind
    {
        Identifier,
        Keyword,
        Parameter,
        Str,
        UnquotedStr,
        Number,
        Bool,
        Operator,
        Comment,
        Open,
        Close,
        Dot,
        Null,
        ESCInitiator,
        ESCTerminator,
        Reference
    }

}
