/*
 * Buffers builder states in arrival order, marking each as buffered; TakeItems hands the list over
 * and starts an empty one, whereas GetItems returns the live list.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal class RecordBuffer : ScriptSource {
        private ValueList<BuilderState> items = new ValueList<BuilderState>();
        private int count = 0;

        /// <summary>
        /// Each item must be an ArgumentWrapper, or the cast throws.
        /// </summary>
        public void AddItem(BuilderState item) {
            ((ArgumentWrapper)item).SetBuffered(true);
            this.items.Add(item);
            count++;
        }

        internal ValueList<BuilderState> GetItems() {
            return this.items;
        }

        internal ValueList<BuilderState> TakeItems() {
            ValueList<BuilderState> taken = this.items;
            this.items = new ValueList<BuilderState>();
            ValueList<BuilderState> result = taken;
            return result;
        }
    }
}
