/*
 * Keeps a sorted set of distinct criteria values as the keys of an OrderedStore, with one shared
 * placeholder as every entry's value. When the constructor flag is set, values whose CU() is false
 * are replaced by an EvaluatedResult of their Jw string from the secondary settings before each
 * lookup and insertion. Values are therefore matched on that string form.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;
    using System.Collections;
    using System.Collections.Generic;

    sealed class DistinctValueSet : OrderedStore<CriteriaValue, object>, CriteriaValue {
        /// <summary>
        /// Values whose CU() is true sort before all others, and two such values compare equal;
        /// otherwise CE on the first value decides.
        /// </summary>
        public sealed class ValueComparer : IComparer<CriteriaValue> {
            public int Compare(CriteriaValue bcv, CriteriaValue ocv) {
                int result = bcv.CU() ? (ocv.CU() ? 0 : -Int32.MaxValue)
                     : (ocv.CU() ? Int32.MaxValue : bcv.CE(ocv));
                return result;
            }
        }

        /// <summary>
        /// A single object shared by all entries, since only the keys are read.
        /// </summary>
        private static object stub = new object();

        private bool cic;

        public DistinctValueSet(bool insensitive) : base(new ValueComparer()) {
            cic = insensitive;
        }

        public void AddValue(CriteriaValue val) {
            if (cic && !val.CU())
                val = new EvaluatedResult(QueryContext.SettingsFor(false).Jw(val.Cx()));
            // A value whose key is already present leaves the set unchanged, so duplicates are
            // dropped; the stored key is the replaced form when the flag is set.
            bool tmp = ContainsValue(val);
            if (!tmp)
                EA(val, stub);
        }

        public bool ContainsValue(CriteriaValue value) {
            bool result;
            if (cic && !value.CU()) {
                value = new EvaluatedResult(QueryContext.SettingsFor(false).Jw(value.Cx()));
            }
            result = ContainsKey(value);
            return result;
        }

        public object Cx() {
            object result = null;
            return result;
        }

        public void CU(object value) {
        }

        public void Cg(object value) {
        }

        public bool CU() {
            bool result = a() == 0;
            return result;
        }

        public int CE(CriteriaValue value) {
            int result = 0;
            return result;
        }

        public int Cg() {
            int result = TypedValues.aN.N.G();
            return result;
        }

        public int CE() {
            int result = -99;
            return result;
        }
    }
}
