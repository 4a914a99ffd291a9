/*
 * Reads the pieces of CREATE, DROP and ALTER TABLE statements straight off a tokenizer, using
 * SqlStatementReader only for names. ParsingColumnDefinitionsInParentheses drives the column list:
 * each entry is either a column definition, read by ParseColumnDefinition, or a PRIMARY KEY
 * (names) clause that flags definitions already in the collection. ParseColumnDefinition reads the
 * name, an optional type with size and scale, an optional string path, and then loops over
 * modifier keywords until one does not match. Because a PRIMARY KEY clause only searches the
 * definitions added so far, a column defined after that clause is not flagged by it.
 */
namespace EvdeFen.Sql
{
    /// <summary>Pieces of the table statements (CREATE, DROP, ALTER TABLE) read straight from a tokenizer.</summary>
    internal static class ParseHelper
    {
        /// <summary>Reads IF EXISTS when it comes next.</summary>
        public static bool IfExistsExists(SqlTokenizer tokenizer)
        {
            // Returns false without reading anything further when IF does not come next; once IF
            // is taken, EXISTS must follow.
            if (!tokenizer.Accept("IF"))
                return false;
            tokenizer.Expect("EXISTS");
            return true;
        }

        /// <summary>name, schema.name or catalog.schema.name as {catalog, schema, name}.</summary>
        public static string[] ParseIdentifier(SqlTokenizer tokenizer)
        {
            // A reader with no dialect, so only the engine's own name syntax is read here.
            return new SqlStatementReader(tokenizer, null).ReadQualifiedName();
        }

        /// <summary>A comma-separated list of column names.</summary>
        public static SqlCollection<SqlColumn> ParseColumns(SqlTokenizer tokenizer, SqlStatement statement)
        {
            // The statement's dialect processor is used when a statement is given;
            // ParseColumnsInParentheses passes null, so key lists are read without one.
            SqlStatementReader reader = new SqlStatementReader(tokenizer, statement == null ? null : statement.GetDialectProcessor());
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            do
            {
                // Only the last part of a qualified name is kept: "t.a, b" gives the columns a and
                // b.
                columns.Add(new SqlGeneralColumn(reader.ReadQualifiedName()[2]));
            } while (tokenizer.Accept(","));
            return columns;
        }

        /// <summary>( definition, ... [, PRIMARY KEY (names)] ).</summary>
        public static void ParsingColumnDefinitionsInParentheses(SqlTokenizer tokenizer, SqlCollection<SqlColumnDefinition> definitions)
        {
            tokenizer.Expect("(");
            do
            {
                // A PRIMARY KEY clause can sit between column definitions; it adds no definition
                // of its own.
                if (tokenizer.Accept("PRIMARY"))
                {
                    tokenizer.Expect("KEY");
                    foreach (SqlColumn key in ParseColumnsInParentheses(tokenizer))
                    {
                        foreach (SqlColumnDefinition definition in definitions)
                        {
                            // Names are matched without regard to case. A key name with no
                            // matching definition flags nothing, and every definition with that
                            // name is flagged.
                            if (string.Equals(definition.ColumnName, key.GetColumnName(), System.StringComparison.OrdinalIgnoreCase))
                                definition.IsKey = true;
                        }
                    }
                }
                else
                {
                    definitions.Add(ParseColumnDefinition(tokenizer));
                }
            } while (tokenizer.Accept(","));
            tokenizer.Expect(")");
        }

        private static SqlCollection<SqlColumn> ParseColumnsInParentheses(SqlTokenizer tokenizer)
        {
            tokenizer.Expect("(");
            SqlCollection<SqlColumn> columns = ParseColumns(tokenizer, null);
            tokenizer.Expect(")");
            return columns;
        }

        /// <summary>name type[(size[, scale])] followed by PRIMARY KEY, NOT NULL, NULL, DEFAULT value, AUTOINCREMENT, UNIQUE.</summary>
        public static SqlColumnDefinition ParseColumnDefinition(SqlTokenizer tokenizer)
        {
            SqlStatementReader reader = new SqlStatementReader(tokenizer, null);
            SqlColumnDefinition definition = new SqlColumnDefinition();
            definition.ColumnName = reader.ReadName();
            // The type is optional; when the next token is neither an identifier nor a keyword,
            // DataType stays unset.
            SqlToken type = tokenizer.LookaheadToken2();
            if (type.Kind == TokenKind.Identifier || type.Kind == TokenKind.Keyword)
            {
                tokenizer.NextToken();
                definition.DataType = type.Value;
                if (tokenizer.Accept("("))
                {
                    // Size and scale are kept as token text, not numbers: DECIMAL(10, 2) gives
                    // ColumnSize "10" and Scale "2".
                    definition.ColumnSize = tokenizer.NextToken().Value;
                    if (tokenizer.Accept(","))
                        definition.Scale = tokenizer.NextToken().Value;
                    tokenizer.Expect(")");
                }
            }
            // A string literal after the type is stored as the column's Path.
            if (tokenizer.LookaheadToken2().Kind == TokenKind.Str)
                definition.Path = tokenizer.NextToken().Value;
            // Modifiers may come in any order and may repeat, and a later one overrides an earlier
            // one: NOT NULL NULL leaves the column nullable. UNIQUE is read and not stored.
            while (true)
            {
                if (tokenizer.Accept("PRIMARY"))
                {
                    tokenizer.Expect("KEY");
                    definition.IsKey = true;
                }
                else if (tokenizer.Accept("NOT"))
                {
                    tokenizer.Expect("NULL");
                    definition.IsNullable = false;
                }
                else if (tokenizer.Accept("NULL"))
                {
                    definition.IsNullable = true;
                }
                else if (tokenizer.Accept("DEFAULT"))
                {
                    SqlToken value = tokenizer.NextToken();
                    // A string default is written back as a quoted literal with its quotes
                    // doubled, so a token value of it's becomes 'it''s'. Any other token, such as
                    // a number, is kept as its text.
                    definition.DefaultValue = value.Kind == TokenKind.Str ? "'" + value.Value.Replace("'", "''") + "'" : value.Value;
                }
                else if (tokenizer.Accept("AUTOINCREMENT") || tokenizer.Accept("AUTO_INCREMENT") || tokenizer.Accept("IDENTITY"))
                {
                    definition.IsAutoIncrement = true;
                }
                else if (!tokenizer.Accept("UNIQUE"))
                {
                    // Returns at the first token that is not a modifier, which leaves the comma or
                    // closing parenthesis for the caller.
                    return definition;
                }
            }
        }
    }
}
