/*
 * Splits an expression string into tokens, one per ReadToken call, advancing position through the
 * text. Each token is classed as operator, operand or quoted string, and GetTokenKind reports the
 * kind of the token just read, so it is meaningful only after ReadToken. Option bit 0x01 turns on
 * single- or double-quoted strings with backslash escapes; without it quote characters are treated
 * as operator characters.
 */
using System;

namespace GoogleSheets {
internal sealed class Tokenizer
{
  private const int TokenOperator = 1;
  private const int TokenOperand = 2;
  private const int TokenString = 3;

  private String expression = null;
  private int position = 0;

  /// <summary>
  /// Stays -1 until ReadToken classifies a token.
  /// </summary>
  private int tokenType = -1;

  private int options = 0;

  /**
   * Constructor gets string to tokenize.
   * 
   * @param expression string to tokenize
   * @param options tokenizer options
   */
  public Tokenizer(String expression, int options) {
    this.expression = ErrorContext.fb(expression);
    position = 0;
    tokenType = -1;
    this.options = options;
  }

    /**
   * Check more characters exist.
   * 
   * @return true if the end of the string has not been reached
   */
  public bool HasMoreInput() {
    return !ErrorContext.fY(expression) && position < expression.Length;

  }

  /**
   * Get next token.
   * 
   * @return the token, or null if no more tokens exist
   * @throws ParseException if an unknown operator is found
   */
  public String ReadToken()
  {

    if (!HasMoreInput())
      return null;

    tokenType = -1;

    TextBuilder sb = new TextBuilder();

    // Quote state: 0 outside quotes, 1 and 2 inside single or double quotes, 3 and 4 just after a
    // backslash in each. The escaped character is appended and the state returns to 1 or 2, while
    // the backslash itself is dropped.
    int iExpParen = 0;

    for (; position < expression.Length; ++position)
    {

      char c = expression[position];
      if ((options & 0x01) != 0) {
        if (iExpParen == 0) {

          if (c == '\'')
            iExpParen = 1;
          else if (c == '\"')
            iExpParen = 2;

          if (iExpParen != 0)
            continue;

        } else {

          if (c == '\\' && iExpParen != 3 && iExpParen != 4) {
            iExpParen = (iExpParen == 1) ? 3 : 4;

          } else if (iExpParen == 1 && c == '\'' || iExpParen == 2 && c == '\"') {
            // Stepping past the closing quote keeps it out of the next token; the quoted text is
            // returned and may be empty.
            ++position;

            if (tokenType == -1)
              tokenType = TokenString;

            iExpParen = 0;

            return sb.ToString();

          } else {
            if (iExpParen == 3)
              iExpParen = 1;

            if (iExpParen == 4)
              iExpParen = 2;

            sb.Append(c);
          }
          continue;
        }
      }

      if (Char.IsWhiteSpace(c)) {

        continue;

      } else if (Char.IsDigit(c) || c == '.' || c == '@') {

        if (tokenType == -1) {

          tokenType = TokenOperand;

        }

        if (tokenType == TokenOperand) {

          // A '.' met while sb.K() is 0 is preceded by '0'.
          if (c == '.' && sb.K() == 0)
            sb.Append('0');

          sb.Append(c);

        } else if (tokenType == TokenOperator) {

          return sb.ToString();

        }

      } else if (Char.IsLetter(c)) {

        if (tokenType == -1) {

          tokenType = TokenOperand;

        }

        if (sb.K() > 0) {

          sb.Append(c);

        } else {

          // true and false are recognised in any case, but only at the start of a token. MatchWord
          // moves position past the word, and the token comes back as the operand "1" or "0".
          if (MatchWord("true")) {
            return "1";
          } else if (MatchWord("false")) {
            return "0";
          }


          sb.Append(c);
        }

      } else {

        if (tokenType == -1) {

          tokenType = TokenOperator;
        }

        if (tokenType == TokenOperator) {

          sb.Append(c);

          char cNext = c;

          // Two-character operators are taken greedily: **, <=, >=, ==, =~, =#, != , && and ||;
          // AppendIfNext moves position onto the second character.
          switch (cNext)
          {
            case '*':
              AppendIfNext(sb, '*');
              break;

            case '<':
            case '>':
              AppendIfNext(sb, '=');
              break;

            case '=':

              // A lone '=' is rejected, so it must be followed by '=', '~' or '#'; the reported
              // position is one past the '='.
              if (!(AppendIfNext(sb, '=') || AppendIfNext(sb, '~') || AppendIfNext(sb, '#')))
                throw new ParseException(position + 1, "Unknown operator.");

              break;

            case '!':
              AppendIfNext(sb, '=');
              break;

            case '&':
              AppendIfNext(sb, '&');
              break;

            case '|':
              AppendIfNext(sb, '|');
              break;
          }

          // An operator ends right after its last character, so adjacent operators come out as
          // separate tokens.
          ++position;

          return sb.ToString();

        } else if (tokenType == TokenOperand) {

          // An operand ends at the first operator character, which stays unconsumed for the next
          // call.
          return sb.ToString();
        }
      }
    }

    return sb.ToString();
  }

  /**
   * Gets current position in the string.
   * 
   * @return the integer index
   */
  public int GetPosition() {
    return position;
}

  /**
   * Gets the type of token returned from the call to <code>ReadToken</code>.
   * @return the integer type of token.
   */
  public int GetTokenKind() {
    return tokenType;
}

  private bool MatchWord(String word) {

    int length = word.Length;

    if (expression.Length >= position+length && StringHelper.Substring(expression, position, position+length).ToLower().Equals(word.ToLower())) {

      position += length;

      return true;
    }

    return false; 
}

  private bool AppendIfNext(TextBuilder sb, char next) {

    if (position + 1 < expression.Length && expression[position+1] == next) {
      sb.Append(next);
      ++position;

      return true;
    } else {
      return false;
}
  }
}
}
