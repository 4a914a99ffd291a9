/*
 * Forms a chain of data access links. Each virtual member forwards to the next link, so a subclass
 * overrides only the calls its layer answers and lets the rest pass through. When the next link is
 * null, each member falls back to a default of its own: an empty option set, isolation level 0,
 * auto-commit on, empty metadata arrays, no-op actions, and NotSupportedException for PrepareQuery
 * and ExecuteQuery. The connection and next link are protected fields shared with subclasses, and
 * SetNext can change the next link after construction.
 */
using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A link of a provider's data access chain: every member hands the call on to the next
    /// data access, and a subclass overrides what its layer does itself (the metadata tables,
    /// caching, logging...). At the end of the chain the metadata lists are empty and a query
    /// is not supported.
    /// </summary>
    public class ProxyIDataAccess : IDataAccess
    {
        /// <summary>
        /// Each link keeps its own connection; GetConnection returns this field and does not ask
        /// the next link.
        /// </summary>
        protected IDataConnection connection;
        protected IDataAccess next;

        /// <summary>The next link, under the name some links read it by.</summary>
        protected IDataAccess _next
        {
            // Reads and writes the same field as next, so a subclass using either name sees the
            // other's changes.
            get { return next; }
            set { next = value; }
        }

        /// <summary>The connection, under the name some links read it by.</summary>
        protected IDataConnection n
        {
            // Has no setter, so this name cannot replace the connection.
            get { return connection; }
        }

        /// <summary>A link whose connection and next link are set later.</summary>
        protected ProxyIDataAccess()
        {
        }

        /// <summary>
        /// Either argument may be null; a null next makes this link the end of the chain.
        /// </summary>
        public ProxyIDataAccess(IDataConnection connection, IDataAccess next)
        {
            this.connection = connection;
            this.next = next;
        }

        public virtual IDataConnection GetConnection()
        {
            return connection;
        }

        public virtual IDataAccess GetNext()
        {
            return next;
        }

        public virtual void SetNext(IDataAccess next)
        {
            this.next = next;
        }

        public virtual DbOption GetDbOption()
        {
            // At the end of the chain, a DbOption built from null is returned.
            return next == null ? new DbOption(null) : next.GetDbOption();
        }

        public virtual int GetIsolationLevel()
        {
            return next == null ? 0 : next.GetIsolationLevel();
        }

        public virtual bool GetAutoCommit()
        {
            // The short-circuit makes auto-commit true at the end of the chain.
            return next == null || next.GetAutoCommit();
        }

        public virtual CatalogInfo[] GetCatalogs()
        {
            // At the end of the chain, a new empty array is returned on each call, never null.
            return next == null ? new CatalogInfo[0] : next.GetCatalogs();
        }

        public virtual SchemaInfo[] GetSchemas(string catalog)
        {
            return next == null ? new SchemaInfo[0] : next.GetSchemas(catalog);
        }

        public virtual TableInfo[] GetTables(string catalog, string schema, string table)
        {
            return next == null ? new TableInfo[0] : next.GetTables(catalog, schema, table);
        }

        public virtual TableInfo[] GetViews(string catalog, string schema, string view)
        {
            return next == null ? new TableInfo[0] : next.GetViews(catalog, schema, view);
        }

        public virtual ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            return next == null ? new ColumnInfo[0] : next.GetColumns(catalog, schema, table);
        }

        public virtual IndexInfo[] GetIndexes(string catalog, string schema, string table)
        {
            return next == null ? new IndexInfo[0] : next.GetIndexes(catalog, schema, table);
        }

        public virtual SpInfo[] GetProcedures(string catalog, string schema, string procedure)
        {
            return next == null ? new SpInfo[0] : next.GetProcedures(catalog, schema, procedure);
        }

        public virtual SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
        {
            return next == null ? new SpParameterInfo[0] : next.GetProcedureParameters(catalog, schema, procedure);
        }

        public virtual IResultSet PrepareQuery(SQLQuery sqlQuery)
        {
            // Only the two query calls fail at the end of the chain; the SQLQuery text goes into
            // the message through its ToString.
            if (next == null)
                throw new NotSupportedException("The query is not supported: " + sqlQuery);
            return next.PrepareQuery(sqlQuery);
        }

        public virtual IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection commandParameters, int behavior)
        {
            if (next == null)
                throw new NotSupportedException("The query is not supported: " + sqlQuery);
            return next.ExecuteQuery(sqlQuery, commandParameters, behavior);
        }

        public virtual void TestConnection()
        {
            // At the end of the chain, connection and transaction actions quietly do nothing.
            if (next != null)
                next.TestConnection();
        }

        public virtual void Connect()
        {
            if (next != null)
                next.Connect();
        }

        public virtual void Disconnect()
        {
            if (next != null)
                next.Disconnect();
        }

        public virtual void Reset()
        {
            if (next != null)
                next.Reset();
        }

        public virtual void SetAutoCommit(bool commitOption)
        {
            if (next != null)
                next.SetAutoCommit(commitOption);
        }

        public virtual void BeginTransaction()
        {
            if (next != null)
                next.BeginTransaction();
        }

        public virtual void CommitTransaction()
        {
            if (next != null)
                next.CommitTransaction();
        }

        public virtual void RollbackTransaction()
        {
            if (next != null)
                next.RollbackTransaction();
        }

        public virtual void SetIsolationLevel(int level)
        {
            if (next != null)
                next.SetIsolationLevel(level);
        }
    }
}
