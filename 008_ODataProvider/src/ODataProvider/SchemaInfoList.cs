/*
 * Lists schema descriptions ordered by catalog name and then schema name, keyed by schema name.
 * Null entries compare as equal. Property lookup answers only CatalogName, matched
 * case-insensitively, and any other property name yields an empty string.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;

    internal class SchemaInfoList : ObjectListBase<SchemaInfo>
    {
        public SchemaInfoList() : base(new SchemaInfo[0])
        {
        }

        public override int Compare(SchemaInfo a, SchemaInfo b)
        {
            if ((a != null) && (b != null))
            {
                int num = V(a.GetCatalogName(), b.GetCatalogName());
                if (num != 0)
                {
                    return num;
                }
                return V(a.GetSchemaName(), b.GetSchemaName());
            }
            return 0;
        }

        protected internal override string GetKey(SchemaInfo a)
        {
            return a.GetSchemaName();
        }

        protected internal override string GetPropertyValue(SchemaInfo a, string b)
        {
            string str = "";
            if (StringHelper.EqualsIgnoreCase("CatalogName", b))
            {
                return a.GetCatalogName();
            }
            return str;
        }
    }
}
