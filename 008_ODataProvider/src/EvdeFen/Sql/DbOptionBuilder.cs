using System;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
    /// <summary>
    /// Collects the options of a data source (DbOptions to a value) as a provider configures
    /// them, and reads them back typed. Build gives the DbOption a data access reports.
    /// </summary>
    public class DbOptionBuilder
    {
        private readonly Dictionary<DbOptions, object> _values = new Dictionary<DbOptions, object>();

        public void Config(DbOptions option, object value)
        {
            _values[option] = value;
        }

        /// <summary>Takes over every option of another builder.</summary>
        public void Copy(DbOptionBuilder other)
        {
            foreach (KeyValuePair<DbOptions, object> entry in other._values)
                _values[entry.Key] = entry.Value;
        }

        public DbOption Build()
        {
            return new DbOption(new Dictionary<DbOptions, object>(_values));
        }

        public object GetConfigAsObject(DbOptions option)
        {
            return GetConfigAsObject(option, null);
        }

        public object GetConfigAsObject(DbOptions option, object defaultValue)
        {
            object value;
            return _values.TryGetValue(option, out value) && value != null ? value : defaultValue;
        }

        public string GetConfigAsString(DbOptions option)
        {
            return GetConfigAsString(option, null);
        }

        /// <summary>The option as text; a list is joined with commas.</summary>
        public string GetConfigAsString(DbOptions option, string defaultValue)
        {
            object value = GetConfigAsObject(option);
            if (value == null)
                return defaultValue;
            if (value is string[])
                return string.Join(",", (string[])value);
            return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
        }

        public int GetConfigAsInteger(DbOptions option, int defaultValue)
        {
            object value = GetConfigAsObject(option);
            int result;
            if (value is int)
                return (int)value;
            return value != null && int.TryParse(value.ToString(), out result) ? result : defaultValue;
        }

        public bool GetConfigAsBoolean(DbOptions option)
        {
            return GetConfigAsBoolean(option, false);
        }

        public bool GetConfigAsBoolean(DbOptions option, bool defaultValue)
        {
            object value = GetConfigAsObject(option);
            if (value is bool)
                return (bool)value;
            if (value is string)
            {
                string text = ((string)value).Trim();
                if (text.Equals("true", StringComparison.OrdinalIgnoreCase) || text == "1" || text.Equals("yes", StringComparison.OrdinalIgnoreCase))
                    return true;
                if (text.Equals("false", StringComparison.OrdinalIgnoreCase) || text == "0" || text.Equals("no", StringComparison.OrdinalIgnoreCase))
                    return false;
            }
            return defaultValue;
        }

        public string[] GetConfigAsStringArray(DbOptions option)
        {
            return GetConfigAsStringArray(option, null);
        }

        /// <summary>The option as a list; text is split at commas.</summary>
        public string[] GetConfigAsStringArray(DbOptions option, string[] defaultValue)
        {
            object value = GetConfigAsObject(option);
            if (value is string[])
                return (string[])value;
            if (value is string)
            {
                string[] parts = ((string)value).Split(',');
                for (int i = 0; i < parts.Length; i++)
                    parts[i] = parts[i].Trim();
                return parts;
            }
            return defaultValue;
        }
    }

    /// <summary>Which data access chain a provider builds: the plain one or the one with enhanced query processing.</summary>
    public sealed class DataAccessOptions
    {
        public static readonly DataAccessOptions Default = new DataAccessOptions("Default");
        public static readonly DataAccessOptions EnhancedQuery = new DataAccessOptions("EnhancedQuery");

        private readonly string _name;

        private DataAccessOptions(string name)
        {
            _name = name;
        }

        public override string ToString()
        {
            return _name;
        }
    }

    /// <summary>
    /// The NormalizationOptions value: a comma-separated list of NormalizationOptions names,
    /// where "-Name" takes a default one out.
    /// </summary>
    public static class NormalizationOption
    {
        public static readonly string DEFAULT_NORMALIZATIONS = string.Join(",", new string[]
        {
            NormalizationOptions.ImplicitCommaJoin.ToString(),
            NormalizationOptions.TableExprWithQuery.ToString(),
            NormalizationOptions.CriteriaWithSubQuery.ToString(),
            NormalizationOptions.CriteriaWithNot.ToString(),
            NormalizationOptions.Criteria.ToString(),
            NormalizationOptions.ResolveTableAlias.ToString(),
            NormalizationOptions.UniqueAlias.ToString(),
            NormalizationOptions.MinimizeCriteria.ToString(),
            NormalizationOptions.FormulaAlias.ToString(),
            NormalizationOptions.Distinct.ToString()
        });

        /// <summary>The defaults with the given names added, or taken out when they start with "-".</summary>
        public static string AddToDefaultNormalizations(string extra)
        {
            List<string> names = new List<string>(DEFAULT_NORMALIZATIONS.Split(','));
            foreach (string item in (extra ?? "").Split(','))
            {
                string name = item.Trim();
                if (name.Length == 0)
                    continue;
                if (name.StartsWith("-", StringComparison.Ordinal))
                    names.RemoveAll(n => string.Equals(n, name.Substring(1), StringComparison.OrdinalIgnoreCase));
                else if (!names.Exists(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)))
                    names.Add(name);
            }
            return string.Join(",", names.ToArray());
        }
    }
}
