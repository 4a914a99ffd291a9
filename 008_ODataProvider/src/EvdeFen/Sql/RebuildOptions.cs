using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// How SqlBuilder writes a statement back to text for a target database: how identifiers are
    /// quoted, how parameters are written ("@" keeps their names, "?" writes positional markers),
    /// and whether LIMIT, TOP and OFFSET are written.
    /// </summary>
    public class RebuildOptions
    {
        public static readonly RebuildOptions Default = new RebuildOptions("[{0}]", "@", true, false, true, false, false);
        public static readonly RebuildOptions SQLite = new RebuildOptions("[{0}]", "@", true, false, true, false, false);
        public static readonly RebuildOptions MySQL = new RebuildOptions("`{0}`", "@", true, false, true, false, false) { _autoIncrement = "AUTO_INCREMENT", _backslashEscapes = true };

        private string _identifierPattern;
        private string _paraNamePattern;
        private bool _useLimit;
        private bool _useTop;
        private bool _useOffset;
        private bool _storesUpperCaseIdentifiers;
        private bool _storesLowercaseIdentifiers;
        private string _autoIncrement = "AUTOINCREMENT";
        private bool _backslashEscapes;

        public RebuildOptions(string identifierPattern, string paraNamePattern, bool useLimit, bool useTop, bool useOffset, bool storesUpperCaseIdentifiers, bool storesLowercaseIdentifiers)
        {
            _identifierPattern = identifierPattern;
            _paraNamePattern = paraNamePattern;
            _useLimit = useLimit;
            _useTop = useTop;
            _useOffset = useOffset;
            _storesUpperCaseIdentifiers = storesUpperCaseIdentifiers;
            _storesLowercaseIdentifiers = storesLowercaseIdentifiers;
        }

        public RebuildOptions Clone()
        {
            return (RebuildOptions)MemberwiseClone();
        }

        /// <summary>The name written in the identifier pattern, its closing quote doubled inside it.</summary>
        public string QuoteIdentifier(string name)
        {
            if (name == null)
                return null;
            if (_storesUpperCaseIdentifiers)
                name = name.ToUpperInvariant();
            else if (_storesLowercaseIdentifiers)
                name = name.ToLowerInvariant();
            int at = _identifierPattern.IndexOf("{0}", StringComparison.Ordinal);
            string close = at >= 0 ? _identifierPattern.Substring(at + 3) : "";
            if (close.Length > 0)
                name = name.Replace(close, close + close);
            return string.Format(_identifierPattern, name);
        }

        /// <summary>The identifier pattern, e.g. "[{0}]" or "`{0}`".</summary>
        public void SetIdentifierQuotePattern(string pattern)
        {
            _identifierPattern = pattern;
        }

        /// <summary>The keyword an auto-increment column is written with: AUTOINCREMENT, or AUTO_INCREMENT for MySQL.</summary>
        public string GetAutoIncrementKeyword()
        {
            return _autoIncrement;
        }

        /// <summary>True for MySQL, which reads a backslash in a string as an escape.</summary>
        internal bool GetBackslashEscapes()
        {
            return _backslashEscapes;
        }

        public string GetParaNamePattern()
        {
            return _paraNamePattern;
        }

        public void SetParaNamePattern(string paraNamePattern)
        {
            _paraNamePattern = paraNamePattern;
        }

        public bool GetUseLimit()
        {
            return _useLimit;
        }

        public void SetUseLimit(bool useLimit)
        {
            _useLimit = useLimit;
        }

        public bool GetUseTop()
        {
            return _useTop;
        }

        public bool GetUseOffset()
        {
            return _useOffset;
        }

        public void SetUseOffset(bool useOffset)
        {
            _useOffset = useOffset;
        }

        public bool GetStoresUpperCaseIdentifiers()
        {
            return _storesUpperCaseIdentifiers;
        }

        public void SetStoresUpperCaseIdentifiers(bool value)
        {
            _storesUpperCaseIdentifiers = value;
        }

        public bool GetStoresLowerCaseIdentifiers()
        {
            return _storesLowercaseIdentifiers;
        }

        public void SetStoresLowercaseIdentifiers(bool value)
        {
            _storesLowercaseIdentifiers = value;
        }
    }
}
