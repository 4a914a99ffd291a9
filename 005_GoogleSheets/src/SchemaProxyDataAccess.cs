/*
 * Data access proxy whose GetTables and GetSchemas return two static arrays without calling the
 * base class. GetTables ignores its catalog, schema and name arguments. Both return whatever was
 * last assigned to the shared statics, null included, and every instance sees the same values.
 */
using EvdeFen.Sql;

namespace GoogleSheets
{
    class SchemaProxyDataAccess : ProxyIDataAccess
    {
        public static TableInfo[] tables;
        public static SchemaInfo[] schemas;

        public SchemaProxyDataAccess(IDataConnection a, IDataAccess b)
            : base(a, b)
        {
        }
        public override TableInfo[] GetTables(string pstrCatalog, string pstrSchema, string pstrName)
        {
            var result = SchemaProxyDataAccess.tables;
            return result;
        }

        public override SchemaInfo[] GetSchemas(string pstrCatalog)
        {
            var result = schemas;
            return result;
        }


    }
}
