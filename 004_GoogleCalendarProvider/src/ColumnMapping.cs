/*
 * Pairs a source column with a target column and an integer of option bits that HasFlag tests.
 */
namespace GoogleCalendarProvider {
    using System.Data.Common;
    using System.Data.OleDb;
    using EvdeFen.Sql;

    internal sealed class ColumnMapping {
        public ColumnInfo SourceColumn;
        public ColumnInfo TargetColumn;
        public int Options;

        public ColumnMapping(ColumnInfo source, ColumnInfo target, int options) {
            SourceColumn = source;
            TargetColumn = target;
            Options = options;
        }

        /// <summary>
        /// True when Options and flag share a set bit and the masked value is positive, so a zero
        /// flag always gives false.
        /// </summary>
        public bool HasFlag(int flag) {
            return ((Options & flag) > 0);
        }
    }
}
