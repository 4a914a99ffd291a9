using System.Collections.Generic;

namespace EvdeFen.Sql
{
    /// <summary>The options of a data source, as a DbOptionBuilder configured them.</summary>
    public class DbOption
    {
        private readonly Dictionary<DbOptions, object> _values;

        public DbOption(Dictionary<DbOptions, object> values)
        {
            _values = values ?? new Dictionary<DbOptions, object>();
        }

        public object Get(DbOptions option)
        {
            object value;
            return _values.TryGetValue(option, out value) ? value : null;
        }

        /// <summary>ResultsIncludeSchema as text, or null.</summary>
        public string GetResultsIncludeSchema()
        {
            object value = Get(DbOptions.ResultsIncludeSchema);
            return value == null ? null : value.ToString();
        }

        public bool GetHasDynamicProperty()
        {
            return IsTrue(Get(DbOptions.HasDynamicProperty));
        }

        public bool GetSourceResolvesAliases()
        {
            return IsTrue(Get(DbOptions.SourceResolvesAliases));
        }

        private static bool IsTrue(object value)
        {
            return value is bool ? (bool)value : value != null && string.Equals(value.ToString(), "true", System.StringComparison.OrdinalIgnoreCase);
        }
    }
}
