namespace EvdeFen.Sql
{
    /// <summary>
    /// A table of a FROM clause or the target of a statement: catalog.schema.name with its alias.
    /// A table may instead be a nested query, a nested join (a parenthesized join) or a
    /// table-valued function; the join that follows it in the FROM clause hangs on GetJoin.
    /// </summary>
    public class SqlTable : ISqlElement, ISqlCloneable
    {
        private string _catalog;
        private string _schema;
        private string _name;
        private string _alias;
        private SqlJoin _join;
        private SqlTable _nestedJoin;
        private SqlQueryStatement _query;
        private SqlFormulaColumn _tableValueFunction;
        private SqlCrossApply _crossApply;
        private bool _pseudo;

        public SqlTable(string name) : this(null, null, name, null)
        {
        }

        public SqlTable(string name, string alias) : this(null, null, name, alias)
        {
        }

        public SqlTable(string catalog, string schema, string name) : this(catalog, schema, name, null)
        {
        }

        public SqlTable(string catalog, string schema, string name, string alias) : this(catalog, schema, name, alias, null, null, null, null, null)
        {
        }

        /// <summary>A nested query (a SqlQueryStatement) under a name and alias. The query is typed object so that
        /// SqlTable(null, schema, name) stays the catalog, schema, name constructor.</summary>
        public SqlTable(object query, string name, string alias) : this(null, null, name, alias, null, null, (SqlQueryStatement)query, null, null)
        {
        }

        public SqlTable(string catalog, string schema, string name, string alias, SqlJoin join, SqlTable nestedJoin, SqlQueryStatement query, SqlFormulaColumn tableValueFunction)
            : this(catalog, schema, name, alias, join, nestedJoin, query, tableValueFunction, null)
        {
        }

        public SqlTable(string catalog, string schema, string name, string alias, SqlJoin join, SqlTable nestedJoin, SqlQueryStatement query, SqlFormulaColumn tableValueFunction, SqlCrossApply crossApply)
        {
            _catalog = catalog;
            _schema = schema;
            _name = name;
            _alias = alias;
            _join = join;
            _nestedJoin = nestedJoin;
            _query = query;
            _tableValueFunction = tableValueFunction;
            _crossApply = crossApply;
        }

        public string GetName()
        {
            return _name;
        }

        public string GetCatalog()
        {
            return _catalog;
        }

        public string GetSchema()
        {
            return _schema;
        }

        /// <summary>The alias, or the name when the table has none.</summary>
        public string GetAlias()
        {
            return _alias ?? _name;
        }

        public bool HasAlias()
        {
            return _alias != null;
        }

        /// <summary>The name the table is referred to by in the statement: its alias or its name.</summary>
        public string GetValidName()
        {
            return GetAlias();
        }

        /// <summary>catalog.schema.name, each part bracketed, leaving out the parts not given.</summary>
        public string GetFullName()
        {
            string full = "";
            if (!string.IsNullOrEmpty(_catalog))
                full = SqlBuilder.QuoteName(_catalog) + ".";
            if (!string.IsNullOrEmpty(_schema))
                full += SqlBuilder.QuoteName(_schema) + ".";
            else if (full.Length > 0)
                full += ".";
            return full + SqlBuilder.QuoteName(_name);
        }

        /// <summary>catalog.schema.name with each part in the given quote, e.g. `db`.`proc`.</summary>
        public string GetFullName(char quote)
        {
            string q = quote.ToString();
            string full = "";
            if (!string.IsNullOrEmpty(_catalog))
                full = q + _catalog.Replace(q, q + q) + q + ".";
            if (!string.IsNullOrEmpty(_schema))
                full += q + _schema.Replace(q, q + q) + q + ".";
            return full + q + (_name ?? "").Replace(q, q + q) + q;
        }

        /// <summary>catalog.schema.name with each part between the given open and close quotes, e.g. [cache].[Events].</summary>
        public string GetFullName(char open, char close)
        {
            string c = close.ToString();
            string full = "";
            if (!string.IsNullOrEmpty(_catalog))
                full = open + _catalog.Replace(c, c + c) + close + ".";
            if (!string.IsNullOrEmpty(_schema))
                full += open + _schema.Replace(c, c + c) + close + ".";
            return full + open + (_name ?? "").Replace(c, c + c) + close;
        }

        public SqlJoin GetJoin()
        {
            return _join;
        }

        public bool HasJoin()
        {
            return _join != null;
        }

        public void SetJoin(SqlJoin join)
        {
            _join = join;
        }

        public SqlTable GetNestedJoin()
        {
            return _nestedJoin;
        }

        public bool IsNestedJoinTable()
        {
            return _nestedJoin != null;
        }

        public SqlQueryStatement GetQuery()
        {
            return _query;
        }

        public bool IsNestedQueryTable()
        {
            return _query != null;
        }

        public SqlFormulaColumn GetTableValueFunction()
        {
            return _tableValueFunction;
        }

        public bool IsFunctionValueTable()
        {
            return _tableValueFunction != null;
        }

        public SqlCrossApply GetCrossApply()
        {
            return _crossApply;
        }

        internal void SetCrossApply(SqlCrossApply crossApply)
        {
            _crossApply = crossApply;
        }

        /// <summary>True for the table a column's qualifier names, which stands for no table of its own.</summary>
        public bool IsPseudoTable()
        {
            return _pseudo;
        }

        internal SqlTable AsPseudo()
        {
            _pseudo = true;
            return this;
        }

        public void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
            if (_nestedJoin != null)
                _nestedJoin.Accept(visitor);
            if (_query != null)
                _query.Accept(visitor);
            if (_join != null)
                _join.Accept(visitor);
        }

        public object Clone()
        {
            SqlTable copy = new SqlTable(_catalog, _schema, _name, _alias,
                _join == null ? null : (SqlJoin)_join.Clone(),
                _nestedJoin == null ? null : (SqlTable)_nestedJoin.Clone(),
                _query == null ? null : (SqlQueryStatement)_query.Clone(),
                _tableValueFunction == null ? null : (SqlFormulaColumn)_tableValueFunction.Clone(),
                _crossApply == null ? null : (SqlCrossApply)_crossApply.Clone());
            copy._pseudo = _pseudo;
            return copy;
        }

        public override string ToString()
        {
            return GetFullName();
        }
    }
}
