/*
 * Holds four shared static name-to-index dictionaries; none has an initializer here, so each is
 * null until assigned.
 */
using System.Collections.Generic;

namespace FacebookConnector {
    internal sealed class FieldIndexMap {
        internal static Dictionary<string, int> NameToIndex;
        internal static Dictionary<string, int> QueryIndex;
        internal static Dictionary<string, int> JoinIndex;
        internal static Dictionary<string, int> ColumnIndex;
    }
}
