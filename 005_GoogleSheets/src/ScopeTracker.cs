/*
 * Keeps a stack of ContainerScope entries for the containers currently open. It answers state and
 * item-count questions for the innermost one and falls back to a root state when the stack is
 * empty. current is updated on every push and pop. Popping the last scope sets the root state to
 * 4, and Reset returns to root state 0 with no scopes. FormatNumber and EscapeString share one
 * StringBuilder and clear it at the start of each call.
 */
namespace GoogleSheets
{
    internal sealed class ScopeTracker
    {
        public void PushScope(int containerType)
        {
            // Only types 0 and 1 are pushed; any other value is ignored and current stays as it
            // was.
            bool valid = containerType == 0 || containerType == 1;
            if (valid)
            {
                this.scopes.Add(new ContainerScope(containerType));
                current = (ContainerScope)this.scopes.p(this.scopes.g() - 1);
            }
        }

        public void PopScope()
        {
            bool hasScopes = this.scopes.g() > 0;
            if (hasScopes)
            {
                this.scopes.j(this.scopes.g() - 1);
                // Once no scope remains, current is null and the root state becomes 4, so the
                // caller sees the finished state as soon as the outermost container closes.
                current = this.scopes.g() > 0 ? (ContainerScope)this.scopes.p(this.scopes.g() - 1) : null;
                if (current == null)
                {
                    this.rootState = 4;
                }
            }
        }

        /// <summary>
        /// Needs a current scope; with none, current is null and the increment throws a
        /// NullReferenceException.
        /// </summary>
        public void IncrementItemCount()
        {
            ++current.ItemCount;
        }

        public int GetItemCount()
        {
            int count = current.ItemCount;
            return count;
        }

        public int GetDepth()
        {
            int depth = this.scopes.g();
            return depth;
        }

        public bool HasScope()
        {
            bool hasScope = current != null;
            return hasScope;
        }

        public void Reset()
        {
            this.scopes.Clear();
            current = null;
            this.rootState = 0;
        }

        /// <summary>
        /// State is read from the innermost scope when there is one and from rootState otherwise;
        /// SetState writes to the same place.
        /// </summary>
        public int GetState()
        {
            int state;
            bool hasScope = current != null;
            if (!hasScope)
            {
                state = this.rootState;
                return state;
            }

            state = current.State;
            return state;
        }

        public void SetState(int state)
        {
            bool hasScope = current != null;
            if (hasScope)
            {
                current.State = state;
            }
            else
            {
                this.rootState = state;
            }
        }

        /// <summary>
        /// Drops leading zeros from a number's text while keeping its sign and keeping a zero in
        /// front of a fraction or exponent.
        /// </summary>
        public string FormatNumber(string value)
        {
            buffer.Length = 0;
            StringHolder number = new StringHolder();
            number.K(value);
            number.F();
            if (number.s() == 0)
            {
                return number.W();
            }

            bool negative = false;
            bool allZeros = true;
            bool keepPrevious;

            int index;
            // Scans only the leading run of '-' and '0' characters, noting a minus sign. It stops
            // at the first other character. For "-007.5" the scan notes the minus, passes both
            // zeros and stops at index 3 on '7'.
            for (index = 0; index < number.s() && allZeros; ++index)
            {
                char ch = number.Nq(index);
                if (ch == '-')
                {
                    negative = true;
                    continue;
                }
                if (ch != '0')
                {
                    allZeros = false;
                    switch (ch)
                    {
                        case '.':
                        case 'e':
                        case 'E':
                            keepPrevious = true;
                            break;
                        default:
                            keepPrevious = false;
                            break;
                    }

                    // Stepping back keeps the zero in front of '.', 'e' or 'E'. "0.5" stops on '.'
                    // at index 1 and steps back to 0, and "-0.5" steps back to index 1, so exactly
                    // one zero follows the sign.
                    if (keepPrevious)
                    {
                        --index;
                    }
                    if (index < 0)
                    {
                        index = 0;
                    }
                    break;
                }
            }

            // Text made only of zeros and minus signs, such as "000" or "-0", becomes "0" with no
            // sign.
            if (allZeros)
            {
                buffer.Append("0");
                string zero = buffer.ToString();
                return zero;
            }

            if (negative)
            {
                buffer.Append('-');
            }
            buffer.Append(number.NK(index));
            string result = buffer.ToString();
            return result;
        }

        public string EscapeString(string value, bool escapeNonAscii)
        {
            buffer.Length = 0;
            string hexDigits = "0123456789ABCDEF";
            for (int i = 0; i < value.Length; ++i)
            {
                char ch = value[i];
                bool plain;
                switch (ch)
                {
                    case '"':
                    case '\\':
                    case '/':
                        plain = false;
                        break;
                    default:
                        plain = true;
                        break;
                }

                // For '"', '\\' and '/', only the backslash is written here; the character itself
                // is written unchanged by the printable branch below.
                if (!plain)
                {
                    buffer.Append('\\');
                }
                if (ch == '\b')
                {
                    buffer.Append("\\b");
                    continue;
                }
                if (ch == '\f')
                {
                    buffer.Append("\\f");
                    continue;
                }
                if (ch == '\n')
                {
                    buffer.Append("\\n");
                    continue;
                }
                if (ch == '\r')
                {
                    buffer.Append("\\r");
                    continue;
                }
                if (ch == '\t')
                {
                    buffer.Append("\\t");
                    continue;
                }
                bool printable = (ch & 65535) >= 32 && (!escapeNonAscii || (ch & 65535) <= 126 || !((ch & 65535) < 255));
                if (!printable)
                {
                    buffer.Append("\\u00");
                    buffer.Append(hexDigits[(ch & 255) >> 4]);
                    buffer.Append(hexDigits[ch & 15]);
                }
                else
                {
                    buffer.Append(ch);
                }
            }

            string result = buffer.ToString();
            return result;
        }

        private ItemList scopes = new ItemList();
        private System.Text.StringBuilder buffer = new System.Text.StringBuilder();
        private ContainerScope current = null;
        private int rootState = 0;
    }
}
