using EvdeFen.Sql;
using System;


namespace ODataProvider
{
    //
    // Summary:
    //     The class used to normalize the column name.
    internal class ColumnNameNormalizer : SqlModifier
    {
        //
        // Summary:
        //     The flag indicating whether to remove vowels
        private bool removeVowels;

        //
        // Summary:
        //     The maximum length
        private int maxLength;

        //
        // Summary:
        //     The cache
        private StringDictionary<string, string> cache;

        public ColumnNameNormalizer()
        {
            cache = new StringDictionary<string, string>();
        }

        //
        // Summary:
        //     Sets the maximum length of the normalized column name.
        //
        // Parameters:
        //   maximumLength:
        //     The new maximum length
        public void SetMaxLength(int maximumLength)
        {
            maxLength = maximumLength;
        }

        //
        // Summary:
        //     Marks the normalizer to remove all vowels from the column name.
        //
        // Parameters:
        //   remove:
        //     A flag indicating whether to remove vowels
        public void SetRemoveVowels(bool remove)
        {
            removeVowels = remove;
        }

        //
        // Summary:
        //     Visits the column and normalizes the column name.
        //
        // Parameters:
        //   column:
        //     The column to visit
        protected override SqlColumn Visit(SqlColumn column)
        {
            // Only general columns are renamed; subquery columns are normalized recursively and
            // everything else goes to the base visitor.
            bool flag = !(column is SqlGeneralColumn);
            SqlColumn result;
            if (!flag)
            {
                var table = column.GetTable();
                var resolvedTable = _statement.GetResolvedTable((table == null) ? null : table.GetName());
                var text = column.GetColumnName();
                // The cache key combines the resolved table's full name with the column name, e.g.
                // "Tasks[Title]", so each source column is normalized once and always gets the
                // same result.
                var text2 = StringHelper.ToLowerCase(resolvedTable.GetFullName() + "[" + text + "]");
                flag = !cache.ContainsKey(text2);
                string text3;
                if (!flag)
                {
                    text3 = cache.e(text2);
                }
                else
                {
                    text3 = ResolveConflictingName(cache, resolvedTable, text, maxLength, removeVowels);
                    cache.O(text2, text3);
                }

                // A column that is in the select list keeps its alias; one used elsewhere, such as
                // in a condition, is rebuilt without an alias.
                flag = _statement.GetColumns().IndexOf(column) <= -1;
                if (!flag)
                {
                    result = new SqlGeneralColumn(column.GetTable(), text3, column.GetAlias(), column.GetValueExpr());
                }
                else
                {
                    result = new SqlGeneralColumn(column.GetTable(), text3, column.GetValueExpr());
                }
            }
            else
            {
                flag = !(column is SqlSubQueryColumn);
                if (!flag)
                {
                    // The subquery is cloned before changes, and the column is replaced only when
                    // the clone was actually modified.
                    SqlQueryStatement sqlQueryStatement = (SqlQueryStatement)((SqlSubQueryExpression)column.GetExpr()).GetQuery().Clone();
                    bool modified = Modify(new SqlParser(sqlQueryStatement));
                    flag = !modified;
                    if (!flag)
                    {
                        result = new SqlSubQueryColumn(column.GetAlias(), new SqlSubQueryExpression(sqlQueryStatement));
                    }
                    else
                    {
                        result = column;
                    }
                }
                else
                {
                    result = base.Visit(column);
                }
            }

            return result;
        }

        //
        // Summary:
        //     Normalizes the column name.
        //
        // Parameters:
        //   cache:
        //     The cache
        //
        //   table:
        //     The table containing the column
        //
        //   columnName:
        //     The column name to normalize
        //
        //   maximumLength:
        //     The maximum length of the normalized name
        //
        //   remove:
        //     A flag indicate whether removing vowels from the column name.
        //
        // Returns:
        //     The normalized column name if succeeded.
        public static string ResolveConflictingName(StringDictionary<string, string> cache, SqlTable table, string columnName, int maximumLength, bool remove)
        {
            string text = columnName;
            bool flag = remove;
            if (flag)
            {
                string[] array = Vowels;
                for (int j = 0; j < array.Length; j++)
                {
                    string text2 = array[j];
                    text = text.Replace(text2, "");
                }
            }
            
            // One character is reserved, so names end up at most maximumLength - 1 long; a limit
            // of 0 or 1 leaves names untruncated.
            maximumLength--;
            flag = maximumLength > 0 && text.Length > maximumLength;
            if (flag)
            {
                // For example, with a limit of 8, "Description" with vowels removed becomes
                // "Dscrptn" (7 characters) and is kept as it is.
                text = TextHelper.Substring(text, 0, maximumLength);
            }

            flag = IsConflicting(cache, table, text);
            if (flag)
            {
                text = ResolveConflict(cache, table, text, maximumLength);
                flag = text == null;
                if (flag)
                {
                    string text3 = "ColumnNameNormalizer";
                    string text4 = "Cannot resolve the conflicted column [{0}]";
                    var array = new object[1];
                    array[0] = columnName;
                    // Null comes back only after ResolveConflict has trimmed the name down to
                    // empty without finding a free suffix.
                    throw ErrorFactory2.Create(text3, text4, array);
                }
            }

            return text;
        }

        //
        // Summary:
        //     Determines if the given column name conflicts with an unresolvable column in
        //     the given table.
        //
        // Parameters:
        //   cache:
        //     The cache
        //
        //   table:
        //     The table containing the column
        //
        //   normalized:
        //     The normalized column name
        //
        // Returns:
        //     If it conflicts, true; otherwise, false.
        private static bool IsConflicting(StringDictionary<string, string> cache, SqlTable table, string normalized)
        {
            var flag = cache != null;
            if (flag)
            {
                // A conflict counts only for cache entries from the same table: a key starting
                // with "<table>[" whose stored value equals the candidate name.
                string text = StringHelper.ToLowerCase(table.GetFullName() + "[");
                KeyEnumerator enumerator = cache.b();
                while (enumerator.Dn())
                {
                    string text2 = (string)enumerator.DS();
                    string current = cache.e(text2);
                    var sameName = StringHelper.EqualsIgnoreCase(normalized, current);
                    flag = !sameName || !(text2.Length > text.Length);
                    if (!flag)
                    {
                        var text3 = TextHelper.Substring(text2, 0, text.Length);
                        flag = !StringHelper.EqualsIgnoreCase(text, text3);
                        if (!flag)
                        {
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        //
        // Summary:
        //     Resolves the conflict by appending a least integer that doesn't conflict with
        //     other unresolvable columns.
        //
        // Parameters:
        //   cache:
        //     The cache
        //
        //   table:
        //     The table containing the column
        //
        //   normalized:
        //     The normalized column name
        //
        //   maximumLength:
        //     The maximum length
        //
        // Returns:
        //     The resolved column name.
        private static string ResolveConflict(StringDictionary<string, string> cache, SqlTable table, string normalized, int maximumLength)
        {
            var isEmpty = StringHelper.IsNullOrEmpty(normalized);
            if (isEmpty)
            {
                return null;
            }

            // Drops the last character and tries numeric suffixes 0, 1, 2… while the number's
            // digits fit in the remaining length; once they no longer fit, it drops another
            // character and starts again.
            var shortened = TextHelper.Substring(normalized, 0, normalized.Length - 1);
            int available = maximumLength > 0 ? maximumLength - shortened.Length : int.MaxValue;
            int num = 0;
            while (true)
            {
                var flag = (num.ToString().Length <= available);
                // For example, a limit of 7 with "Dscrpt" gives "Dscrp" and 2 free characters, so
                // suffixes 0 to 99 are tried before shortening to "Dscr".
                if (!flag) {
                    return ResolveConflict(cache, table, shortened, maximumLength);
                }

                var conflicting = IsConflicting(cache, table, shortened + num);

                flag = conflicting;
                if (!flag)
                {
                    break;
                }
                num++;
            }
            return shortened + num;
        }

        //
        // Summary:
        //     The list of vowels
        private static string[] Vowels =
        {
            "a",
            "e",
            "i",
            "o",
            "u",
            "y",
            "A",
            "E",
            "I",
            "O",
            "U",
            "Y"
        };
    }
}
