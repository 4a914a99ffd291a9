/*
 * A list of condition nodes with one flag, set by the constructor and cleared only by
 * ClearPending.
 */
namespace ODataProvider {
    using EvdeFen.Sql;

    class FlaggedRowList : ValueList<ConditionNode> {
        private bool emit;

        public FlaggedRowList(bool pending) {
            emit = pending;
        }

        public bool HasPendingChanges() {
            return emit;
        }

        public void ClearPending() {
            emit = false;
        }
    }
}
