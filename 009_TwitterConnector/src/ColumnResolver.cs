using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

using EvdeFen.Sql;

namespace Twitter.Connector
{
    /// <summary>
    /// The columns of a query's table, looked up by name.
    /// </summary>
    internal class ColumnSource
    {
        private ColumnInfo[] columns;

        public ColumnSource(ColumnInfo[] columns)
        {
            this.columns = columns ?? new ColumnInfo[0];
        }

        public ColumnSource() : this(null)
        {
        }

        /// <summary>The columns, as an array.</summary>
        public ColumnInfo[] ToArray()
        {
            return (ColumnInfo[])columns.Clone();
        }

        /// <summary>The index of the column named so, or -1.</summary>
        public int IndexOfColumn(string name, string table)
        {
            return GetColumnIndex(name);
        }

        /// <summary>The number of columns, the column at an index, whether it is a key, its name.</summary>
        public int GetCount() { return columns.Length; }
        public ColumnInfo GetAt(int index) { return columns[index]; }
        public bool IsKeyAt(int index) { return columns[index].GetIsKey(); }
        public string GetColumnName(int index) { return columns[index].GetColumnName(); }

        /// <summary>Adds a column.</summary>
        public void Add(ColumnInfo column)
        {
            List<ColumnInfo> list = new List<ColumnInfo>(columns);
            list.Add(column);
            columns = list.ToArray();
        }

        /// <summary>
        /// Keeps the columns whose field (SchemaName, TableName, ColumnName) matches: match type 5
        /// a LIKE pattern, any other equal without regard to case.
        /// </summary>
        public void Filter(int matchType, string pattern, string field)
        {
            List<ColumnInfo> kept = new List<ColumnInfo>();
            foreach (ColumnInfo c in columns)
            {
                string value = field == "SchemaName" ? c.GetSchemaName() : field == "TableName" ? c.GetTableName() : field == "CatalogName" ? c.GetCatalogName() : c.GetColumnName();
                if (matchType == 5 ? LikePattern.Matches(value, pattern) : StringHelper.EqualsIgnoreCase(value, pattern))
                    kept.Add(c);
            }
            columns = kept.ToArray();
        }

        /// <summary>The index of the column, without regard to case, or -1.</summary>
        public int GetColumnIndex(string name)
        {
            for (int i = 0; i < columns.Length; i++)
                if (string.Equals(columns[i].GetColumnName(), name, StringComparison.OrdinalIgnoreCase))
                    return i;
            return -1;
        }

        /// <summary>The ordinal of the column at index, or -1 for none.</summary>
        public int GetId(int index)
        {
            return index < 0 ? -1 : columns[index].GetOrdinal();
        }

        /// <summary>A value of the column's definition ("Required", "other:..."), or null.</summary>
        public string GetColumnInfo(int index, string name)
        {
            return index < 0 ? null : columns[index].GetExtraInfo(name);
        }

        public ColumnInfo Get(int index)
        {
            return index < 0 ? null : columns[index];
        }
    }

    /// <summary>
    /// Column and setting helpers of the query path: the table's columns from its schema script,
    /// the connection settings every request carries, and the column lookups of the filters.
    /// </summary>
    internal static class ColumnResolver
    {
        /// <summary>Connection setting -> request input, for the HTTP settings of each request.</summary>
        private static readonly string[][] RequestSettings = new string[][]
        {
            new string[] { "proxyserver", "proxy_server" }, new string[] { "proxyport", "proxy_port" },
            new string[] { "proxyuser", "proxy_user" }, new string[] { "proxypassword", "proxy_password" },
            new string[] { "proxyauthscheme", "proxy_authscheme" }, new string[] { "proxyautodetect", "proxy_auto" },
            new string[] { "proxyssltype", "proxy_ssltype" }, new string[] { "proxyexceptions", "proxy_exceptions" },
            new string[] { "firewalltype", "firewall_type" }, new string[] { "firewallserver", "firewall_server" },
            new string[] { "firewallport", "firewall_port" }, new string[] { "firewalluser", "firewall_user" },
            new string[] { "firewallpassword", "firewall_password" }, new string[] { "sslservercert", "sslcert" },
            new string[] { "timeout", "timeout" }, new string[] { "logfile", "logfile" }, new string[] { "verbosity", "verbosity" },
            new string[] { "ispremiumtwitter", "ispremiumtwitter" }, new string[] { "supportenhancedsql", "SupportEnhancedSQL" },
        };

        /// <summary>Copies the connection's HTTP settings onto a request.</summary>
        public static void CopyRequestSettings(ExecutionContext2 request, IDataConnection connection)
        {
            foreach (string[] s in RequestSettings)
            {
                string value = connection.GetConnectionProperty(s[0]);
                if (!StringHelper.IsNullOrEmpty(value) && StringHelper.IsNullOrEmpty(request.GetValue(s[1])))
                    request.SetValue(s[1], value);
            }
        }

        /// <summary>The columns of a table, from the connection.</summary>
        public static ColumnInfo[] GetColumns(ConnectionInfo connection, string catalog, string schema, string table)
        {
            return connection.GetColumns(catalog, schema, table);
        }

        public static ColumnInfo GetColumn(string name, ColumnSource columns)
        {
            return columns.Get(columns.GetColumnIndex(name));
        }

        /// <summary>
        /// The values the criteria give a column: the right side of each comparison of the column,
        /// under AND and OR; null for no criteria.
        /// </summary>
        public static SqlExpression[] GetColumnValues(SqlExpression criteria, string column)
        {
            if (criteria == null)
                return null;
            List<SqlExpression> values = new List<SqlExpression>();
            Collect(criteria, column, false, values, false);
            return values.ToArray();
        }

        /// <summary>
        /// The value the criteria give a column: the right side of the first comparison of the
        /// column (of the first LIKE when pattern is set), or null.
        /// </summary>
        public static SqlExpression GetColumnValue(SqlExpression criteria, string column, bool pattern)
        {
            if (criteria == null)
                return null;
            List<SqlExpression> values = new List<SqlExpression>();
            Collect(criteria, column, pattern, values, true);
            return values.Count == 0 ? null : values[0];
        }

        private static void Collect(SqlExpression node, string column, bool likeOnly, List<SqlExpression> values, bool first)
        {
            if (first && values.Count > 0)
                return;
            SqlCriteria criteria = node as SqlCriteria;
            if (criteria != null)
            {
                SqlGeneralColumn left = criteria.GetLeft() as SqlGeneralColumn;
                if (left != null && StringHelper.EqualsIgnoreCase(left.GetColumnName(), column) && (!likeOnly || criteria.GetOperator() == ComparisonType.LIKE))
                    values.Add(criteria.GetRight());
                return;
            }
            SqlCondition condition = node as SqlCondition;
            if (condition != null)
            {
                Collect(condition.GetLeft(), column, likeOnly, values, first);
                Collect(condition.GetRight(), column, likeOnly, values, first);
            }
        }

        /// <summary>The parameter of that name ('@' left out on either side), or null.</summary>
        public static QueryParameter FindParameter(QueryParameterCollection parameters, string name)
        {
            if (parameters == null || name == null)
                return null;
            foreach (QueryParameter p in parameters)
                if (p != null && string.Equals(p.GetName().TrimStart('@'), name.TrimStart('@'), StringComparison.OrdinalIgnoreCase))
                    return p;
            return null;
        }

        private static readonly Regex Attr = new Regex("<attr\\s([^>]*?)/?>", RegexOptions.Singleline);
        private static readonly Regex Pair = new Regex("([\\w:#.]+)\\s*=\\s*\"([^\"]*)\"", RegexOptions.Singleline);

        /// <summary>
        /// The columns a schema script declares (its &lt;attr&gt; elements): name, type, size,
        /// key, read-only and required, description and references; every attribute of the
        /// element is kept as extra information under its own name.
        /// </summary>
        internal static ColumnInfo[] FromScript(string script, string catalog, string schema, string table)
        {
            List<ColumnInfo> columns = new List<ColumnInfo>();
            if (script == null)
                return columns.ToArray();
            int info = script.IndexOf("</mirorel:info>", StringComparison.Ordinal);
            string head = info < 0 ? script : script.Substring(0, info);
            foreach (Match m in Attr.Matches(head))
            {
                SharePointProvider.RequestParameters extra = new SharePointProvider.RequestParameters();
                Dictionary<string, string> a = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (Match p in Pair.Matches(m.Groups[1].Value))
                {
                    a[p.Groups[1].Value] = p.Groups[2].Value;
                    extra.Add(p.Groups[1].Value, p.Groups[2].Value);
                }
                string name;
                if (!a.TryGetValue("name", out name))
                    continue;
                string type;
                a.TryGetValue("xs:type", out type);
                int dataType = DataType(type);
                string value;
                int size = a.TryGetValue("columnsize", out value) ? StringHelper.ToInt(value, 2000) : 2000;
                bool key = a.TryGetValue("key", out value) && StringHelper.ParseBoolean(value, false);
                bool readOnly = a.TryGetValue("readonly", out value) && StringHelper.ParseBoolean(value, false);
                bool required = a.TryGetValue("required", out value) && StringHelper.ParseBoolean(value, false);
                extra.Add("Required", required ? "true" : "false");
                string description = a.TryGetValue("desc", out value) ? value : "";
                string reference = a.TryGetValue("references", out value) ? value : "";
                columns.Add(new ColumnInfo(columns.Count + 1, table + "." + name, catalog, schema, table, null, name, null,
                    dataType, size, 0, 0, type ?? "string", false, false, false, !key, readOnly, key, false, description, reference, extra));
            }
            return columns.ToArray();
        }

        private static int DataType(string type)
        {
            switch ((type ?? "string").ToLowerInvariant())
            {
                case "boolean": case "bool": return ColumnInfo.DATA_TYPE_BOOLEAN;
                case "date": return ColumnInfo.DATA_TYPE_DATE;
                case "datetime": case "timestamp": return ColumnInfo.DATA_TYPE_TIMESTAMP;
                case "int": case "integer": return ColumnInfo.DATA_TYPE_INTEGER;
                case "long": case "bigint": return ColumnInfo.DATA_TYPE_BIGINT;
                case "double": return ColumnInfo.DATA_TYPE_DOUBLE;
                case "float": return ColumnInfo.DATA_TYPE_FLOAT;
                case "decimal": return ColumnInfo.DATA_TYPE_DECIMAL;
                case "time": return ColumnInfo.DATA_TYPE_TIME;
                default: return ColumnInfo.DATA_TYPE_VARCHAR;
            }
        }
    }
}
