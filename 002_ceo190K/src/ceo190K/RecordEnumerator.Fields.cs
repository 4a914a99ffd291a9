/*
 * Declares token tables for the enumerator: one-character operator and punctuation symbols,
 * two-character comparison operators, parentheses, and two groups of uppercase keywords, all as
 * read-only string arrays.
 */
namespace ceo190K
{
    internal partial class RecordEnumerator : System.Collections.IEnumerator
    {
        internal readonly string[] F = new string[]
        {
            ".",
            "+",
            "-",
            "*",
            "/",
            "\\",
            "^",
            "<",
            ">",
            "=",
            ",",
            ";"
        };

        /// <summary>
        /// Each entry is a pair of characters that also appear singly in F, such as "&lt;" and "="
        /// for "&lt;=".
        /// </summary>
        internal readonly string[] O = new string[]
        {
            "<=",
            ">=",
            "<>"
        };

        internal readonly string[] B = new string[]
        {
            "(",
            ")"
        };

        /// <summary>
        /// Keywords are stored in uppercase only.
        /// </summary>
        internal readonly string[] k = new string[]
        {
            "IN",
            "LIKE",
            "IS",
            "NULL"
        };

        /// <summary>
        /// Logical connectives together with BETWEEN.
        /// </summary>
        internal readonly string[] G = new string[]
        {
            "AND",
            "OR",
            "NOT",
            "BETWEEN"
        };

        private string ewy;

        private int ewz;

        private int g;

        private readonly string[] R;

        private bool T;
    }
}
