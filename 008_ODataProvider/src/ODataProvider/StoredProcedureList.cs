/*
 * Holds stored procedure descriptions ordered by catalog, then schema, then procedure name, and
 * keyed by procedure name. Accessors that take an index call h and those that take a name call q,
 * and bad input is reported through CompileException messages naming the index or name.
 * GetPropertyValue maps catalog, schema, name and type property names, and ShouldInclude adds one
 * filter mode that leaves out hidden procedures.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;

    internal class StoredProcedureList : ObjectListBase<SpInfo>
    {
        public StoredProcedureList(SpInfo[] a) : base(a)
        {
        }

        public StoredProcedureList() : base(new SpInfo[0])
        {
        }

        public SpInfo GetProcedure(int a)
        {
            return this.h(a);
        }

        public string GetCatalogName3(int a)
        {
            return this.h(a).GetCatalogName();
        }

        public string GetSchemaName3(int a)
        {
            return this.h(a).GetSchemaName();
        }

        public string GetProcedureName3(int a)
        {
            return this.h(a).GetProcedureName();
        }

        public SpInfo[] GetAllProcedures()
        {
            return base.g.O();
        }

        protected internal override string GetKey(SpInfo a)
        {
            return a.GetProcedureName();
        }

        protected internal override void ThrowInvalidIndex(int a)
        {
            object[] args = new object[] { a };
            throw new CompileException("SqlException", ErrorFactory2.Format("Invalid procedure index [{0}].", args));
        }

        protected internal override void ThrowInvalidName(string a)
        {
            object[] args = new object[] { a };
            throw new CompileException("SqlException", ErrorFactory2.Format("Invalid procedure name '{0}'", args));
        }

        public override string GetExtraInfo5(int a, string b)
        {
            return this.h(a).GetExtraInfo(b);
        }

        public override string GetExtraInfo4(string a, string b)
        {
            return this.q(a).GetExtraInfo(b);
        }

        /// <summary>
        /// b is not used; the names come from the indexed entry alone.
        /// </summary>
        public override string[] ListExtraInfoNames4(int a, string b)
        {
            return this.h(a).ListExtraInfoNames();
        }

        public override string[] ListExtraInfoNames5(string a)
        {
            return this.q(a).ListExtraInfoNames();
        }

        /// <summary>
        /// Property names match case-insensitively, and an unknown name falls back to the procedure
        /// name, so "Owner" returns the same as "ProcedureName".
        /// </summary>
        protected internal override string GetPropertyValue(SpInfo a, string b)
        {
            if (StringHelper.EqualsIgnoreCase("CatalogName", b))
            {
                return a.GetCatalogName();
            }
            if (StringHelper.EqualsIgnoreCase("SchemaName", b))
            {
                return a.GetSchemaName();
            }
            if (StringHelper.EqualsIgnoreCase("ProcedureName", b))
            {
                return a.GetProcedureName();
            }
            if (StringHelper.EqualsIgnoreCase("ProcedureType", b))
            {
                return a.GetProcedureType();
            }
            return a.GetProcedureName();
        }

        public override int Compare(SpInfo a, SpInfo b)
        {
            // If either side is null, the two compare as equal.
            if ((a != null) && (b != null))
            {
                int num = V(a.GetCatalogName(), b.GetCatalogName());
                if (num != 0)
                {
                    return num;
                }
                num = V(a.GetSchemaName(), b.GetSchemaName());
                if (num != 0)
                {
                    return num;
                }
                return V(a.GetProcedureName(), b.GetProcedureName());
            }
            return 0;
        }

        /// <summary>
        /// For filter mode 0x3e9 only the hidden flag decides and c and d are ignored; other modes
        /// go to base.n.
        /// </summary>
        protected internal override bool ShouldInclude(SpInfo a, int b, string c, string d)
        {
            if (b == 0x3e9)
            {
                return !a.GetIsHidden();
            }
            return base.n(a, b, c, d);
        }
    }
}
