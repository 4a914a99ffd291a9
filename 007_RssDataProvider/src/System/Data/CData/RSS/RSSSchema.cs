/*
 * Answers GetSchema requests for a connection's feed, which has at most one table. Get chooses a
 * collection by its case-insensitive name, and each builder creates a DataTable with fixed
 * columns. Rows are filtered by positional restrictions through Matches. The feed table is
 * reported as a view under catalog and schema RSS, and its columns come from the feed's column
 * list, converted by FeedColumn.
 */
namespace System.Data.CData.RSS
{
    using System.Collections.Generic;
    using RssDataProvider;

    /// <summary>The schema collections of a connection.</summary>
    internal static class RSSSchema
    {
        internal const string Catalog = "RSS";
        internal const string Schema = "RSS";

        internal static DataTable Get(RSSConnection connection, string collection, string[] restrictions)
        {
            // A null collection becomes an empty string, which reaches the default case and throws
            // ArgumentException.
            string name = (collection ?? "").ToUpperInvariant();
            switch (name)
            {
                case "METADATACOLLECTIONS":
                    return Collections(restrictions);
                case "TABLES":
                case "VIEWS":
                    // TABLES and VIEWS return the same row and differ only in the name of the
                    // DataTable.
                    return Tables(connection.Feed, name == "VIEWS" ? "Views" : "Tables", restrictions);
                case "COLUMNS":
                    return Columns(connection.Feed, restrictions);
                default:
                    throw new ArgumentException("The requested collection (" + collection + ") is not defined.");
            }
        }

        /// <summary>
        /// Restrictions are ignored here; the four rows are fixed.
        /// </summary>
        private static DataTable Collections(string[] restrictions)
        {
            DataTable t = new DataTable("MetaDataCollections");
            t.Columns.Add("CollectionName", typeof(string));
            t.Columns.Add("NumberOfRestrictions", typeof(int));
            t.Columns.Add("NumberOfIdentifierParts", typeof(int));
            t.Rows.Add("MetaDataCollections", 0, 0);
            t.Rows.Add("Tables", 4, 3);
            t.Rows.Add("Views", 3, 3);
            t.Rows.Add("Columns", 4, 4);
            return t;
        }

        /// <summary>
        /// A missing restriction array, an index past its end or a null entry matches anything;
        /// otherwise the values are compared ignoring case. For example, with {null, "rss"} any
        /// catalog passes and schema RSS matches.
        /// </summary>
        private static bool Matches(string[] restrictions, int index, string value)
        {
            return restrictions == null || restrictions.Length <= index || restrictions[index] == null
                || string.Equals(restrictions[index], value, StringComparison.OrdinalIgnoreCase);
        }

        private static DataTable Tables(FeedConnection feed, string collection, string[] restrictions)
        {
            DataTable t = new DataTable(collection);
            t.Columns.Add("TABLE_CATALOG", typeof(string));
            t.Columns.Add("TABLE_SCHEMA", typeof(string));
            t.Columns.Add("TABLE_NAME", typeof(string));
            t.Columns.Add("TABLE_TYPE", typeof(string));
            t.Columns.Add("DESCRIPTION", typeof(string));
            // A null table name yields an empty table that still has its columns defined.
            string table = feed.GetTableName();
            // Restriction 3 is the table type, so only null or "VIEW" keeps the row.
            if (table != null && Matches(restrictions, 0, Catalog) && Matches(restrictions, 1, Schema)
                && Matches(restrictions, 2, table) && Matches(restrictions, 3, "VIEW"))
            {
                t.Rows.Add(Catalog, Schema, table, "VIEW", "The items of the feed.");
            }
            return t;
        }

        private static DataTable Columns(FeedConnection feed, string[] restrictions)
        {
            DataTable t = new DataTable("Columns");
            t.Columns.Add("TABLE_CATALOG", typeof(string));
            t.Columns.Add("TABLE_SCHEMA", typeof(string));
            t.Columns.Add("TABLE_NAME", typeof(string));
            t.Columns.Add("COLUMN_NAME", typeof(string));
            t.Columns.Add("ORDINAL_POSITION", typeof(int));
            t.Columns.Add("DATA_TYPE", typeof(string));
            t.Columns.Add("COLUMN_SIZE", typeof(int));
            t.Columns.Add("IS_NULLABLE", typeof(bool));
            t.Columns.Add("IS_KEY", typeof(bool));
            t.Columns.Add("IS_READONLY", typeof(bool));
            t.Columns.Add("DESCRIPTION", typeof(string));
            string table = feed.GetTableName();
            if (table == null || !Matches(restrictions, 0, Catalog) || !Matches(restrictions, 1, Schema) || !Matches(restrictions, 2, table))
            {
                return t;
            }
            // The ordinal counts every column before the column-name filter is applied. That keeps
            // positions stable when a caller restricts to one column: the third column still
            // reports ordinal 3.
            int ordinal = 0;
            foreach (FeedColumn c in FeedColumn.Of(feed.GetColumns()))
            {
                ordinal++;
                if (!Matches(restrictions, 3, c.Name)) continue;
                // A key column is reported as not nullable, and every column is reported as
                // read-only.
                t.Rows.Add(Catalog, Schema, table, c.Name, ordinal, c.TypeName, c.Size, !c.IsKey, c.IsKey, true, c.Description);
            }
            return t;
        }
    }

    /// <summary>A column of the feed table, as ListColumns reports it, with its .NET type.</summary>
    internal sealed class FeedColumn
    {
        internal string Name;
        internal string TypeName;
        internal Type Type;
        internal int Size;
        internal bool IsKey;
        internal string Description;

        /// <summary>
        /// Builds one FeedColumn per row. An empty type name becomes "string", ToInt and ToBoolean
        /// are given -1 and false as fallbacks for size and key, and the .NET type is derived from
        /// the type name.
        /// </summary>
        internal static List<FeedColumn> Of(ItemList<ConfigReader> rows)
        {
            List<FeedColumn> list = new List<FeedColumn>();
            foreach (ConfigReader r in rows)
            {
                FeedColumn c = new FeedColumn
                {
                    Name = r.Get("ColumnName"),
                    TypeName = StringUtil2.IfEmpty(r.Get("DataTypeName"), "string"),
                    Size = StringUtil2.ToInt(r.Get("ColumnSize"), -1),
                    IsKey = StringUtil2.ToBoolean(r.Get("IsKey"), false),
                    Description = r.Get("Description"),
                };
                c.Type = TypeOf(c.TypeName);
                list.Add(c);
            }
            return list;
        }

        /// <summary>The .NET type of a detected type name (FieldTypeDetector's names).</summary>
        internal static Type TypeOf(string typeName)
        {
            // Names are matched exactly and case-sensitively. "date" and "datetime" both map to
            // DateTime and "currency" maps to decimal. Any other name, null included, maps to
            // string.
            switch (typeName)
            {
                case "integer": return typeof(int);
                case "long": return typeof(long);
                case "double": return typeof(double);
                case "currency": return typeof(decimal);
                case "boolean": return typeof(bool);
                case "date":
                case "datetime": return typeof(DateTime);
                default: return typeof(string);
            }
        }
    }
}
