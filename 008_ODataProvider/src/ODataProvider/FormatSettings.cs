/*
 * Holds formatting options: a format string, two types and two cultures, where each culture getter
 * falls back to a default while its field is unset.
 */
using System;

namespace ODataProvider {
    internal class FormatSettings {
        private System.Type dataType;
        private System.Type valueType;
        private System.Globalization.CultureInfo culture;
        private System.Globalization.CultureInfo invariantCulture;
        private string format = null;

        public string GetFormat() {
            return format;
        }

        public void SetFormat(string value) {
            format = value;
        }

        public System.Type GetDataType() {
            return dataType;
        }

        public System.Type GetValueType() {
            return valueType;
        }

        /// <summary>
        /// Falls back to the current thread's culture until a culture is set; setting null restores
        /// that fallback.
        /// </summary>
        public System.Globalization.CultureInfo GetCulture() {
            System.Globalization.CultureInfo result;
            if (culture == null) {
                result = System.Globalization.CultureInfo.CurrentCulture;
            } else {
                result = culture;
            }

            return result;
        }

        public void SetCulture(System.Globalization.CultureInfo value) {
            culture = value;
        }

        /// <summary>
        /// Falls back to the invariant culture when unset, but any culture that was set is returned
        /// as is, even a non-invariant one.
        /// </summary>
        public System.Globalization.CultureInfo GetInvariantCulture() {
            System.Globalization.CultureInfo result;
            if (invariantCulture == null) {
                result = System.Globalization.CultureInfo.InvariantCulture;
            } else {
                result = invariantCulture;
            }

            return result;
        }

        public void SetInvariantCulture(System.Globalization.CultureInfo value) {
            invariantCulture = value;
        }
    }
}
