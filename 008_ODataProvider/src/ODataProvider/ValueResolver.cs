/*
 * Resolves localizable text: Resolve returns the override held for the text when the language
 * equals Localizer.C and that override is non-empty, and otherwise returns the text itself. A
 * single shared Instance serves both the LocalizableBase interface and exception creation.
 */
using System;

namespace ODataProvider
{
    internal class ValueResolver : LocalizableBase
    {

        private StringDictionary<string, string> overrides = null;

        protected internal ValueResolver()
        {
            overrides = new StringDictionary<string, string>();
        }

        /// <summary>
        /// language must be non-null because Equals is called on it; for any other language the
        /// text comes back unchanged.
        /// </summary>
        public string Resolve(string language, string text)
        {
            string result = text;
            if (language.Equals(Localizer.C))
            {
                string replacement = overrides.e(text);
                if (!StringHelper.IsNullOrEmpty(replacement))
                {
                    result = replacement;
                }
            }
            return result;
        }

        string LocalizableBase.Localize(string language, string key) { return Resolve(language, key); }

        /// <summary>
        /// Passes the shared Instance together with code, message and args to Localizer.H and
        /// returns its result.
        /// </summary>
        public static CompileException CreateException(string code, string message, params object[] args)
        {
            return Localizer.H(Instance, code, message, args);
        }

        public static ValueResolver Instance = new ValueResolver();

    }
}
