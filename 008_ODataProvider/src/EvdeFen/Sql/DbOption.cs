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
    }
}
