/*
 * Holds the declared parameters of stored procedures, keyed and sorted by parameter name, with
 * typed accessors by position and by name. StoredProcedureCommand uses IndexOfParameter to
 * validate names and GetParameterName2 to map numeric positions to names. Lookups through
 * FindIndex ignore case, while sorting through Compare uses string.CompareTo. Errors for a bad
 * index or name mention the procedure of the first entry when the list is not empty.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System;

    internal class StoredProcedureParameterList : ObjectListBase<SpParameterInfo>
    {
        public StoredProcedureParameterList() : base(new SpParameterInfo[0])
        {
        }

        public StoredProcedureParameterList(SpParameterInfo[] a) : base(a)
        {
        }

        public SpParameterInfo GetParameter(int a)
        {
            return this.h(a);
        }

        public string GetId2(int a)
        {
            return this.h(a).GetId();
        }

        public SpParameterInfo FindParameter(string a)
        {
            return this.q(a);
        }

        /// <summary>
        /// Searches across all procedures in the list and returns the first match.
        /// </summary>
        public int IndexOfParameter(string a)
        {
            return this.FindIndex(null, a);
        }

        /// <summary>
        /// Returns the index of the first entry whose parameter name equals b ignoring case,
        /// limited to procedure a when a is not null or empty. Example: with entries procA.p1 and
        /// procB.p1, FindIndex("procB", "P1") gives 1 and FindIndex(null, "P1") gives 0. A null b
        /// matches nothing, and any exception during the scan yields -1.
        /// </summary>
        public int FindIndex(string a, string b)
        {
            try
            {
                for (int i = 0; i < this.e(); i++)
                {
                    SpParameterInfo info = this.h(i);
                    if (!(StringHelper.IsNullOrEmpty(a) || TextHelper.EqualsIgnoreCase(a, info.GetProcedureName())))
                    {
                        continue;
                    }
                    if ((b != null) && TextHelper.EqualsIgnoreCase(b, info.GetParameterName()))
                    {
                        return i;
                    }
                }
            }
            catch (Exception)
            {
            }
            return -1;
        }

        public string GetCatalogName2(int a)
        {
            return this.h(a).GetCatalogName();
        }

        public string GetSchemaName2(int a)
        {
            return this.h(a).GetSchemaName();
        }

        public string GetProcedureName2(int a)
        {
            return this.h(a).GetProcedureName();
        }

        public string GetParameterName2(int a)
        {
            return this.h(a).GetParameterName();
        }

        public int GetDataType2(int a)
        {
            return this.h(a).GetDataType();
        }

        public string GetDataTypeName2(int a)
        {
            return this.h(a).GetDataTypeName();
        }

        public int GetColumnSize2(int a)
        {
            return this.h(a).GetColumnSize();
        }

        public int GetParamType2(int a)
        {
            return this.h(a).GetParamType();
        }

        public int GetOrdinal2(int a)
        {
            return this.h(a).GetOrdinal();
        }

        public override string GetExtraInfo3(int a, string b)
        {
            return this.h(a).GetExtraInfo(b);
        }

        public override string GetExtraInfo2(string a, string b)
        {
            return this.q(a).GetExtraInfo(b);
        }

        public override string[] ListExtraInfoNames2(int a, string b)
        {
            return this.h(a).ListExtraInfoNames();
        }

        public override string[] ListExtraInfoNames3(string a)
        {
            return this.q(a).ListExtraInfoNames();
        }

        /// <summary>
        /// Null entries compare as equal; string.CompareTo is culture-sensitive and tells case
        /// apart, unlike the case-insensitive FindIndex.
        /// </summary>
        public override int Compare(SpParameterInfo a, SpParameterInfo b)
        {
            if ((a != null) && (b != null))
            {
                return a.GetParameterName().CompareTo(b.GetParameterName());
            }
            return 0;
        }

        /// <summary>
        /// "ColumnName" yields the parameter name and "Direction" the parameter type as a decimal
        /// string, so 1 becomes "1"; an unknown property falls back to the procedure name.
        /// </summary>
        protected internal override string GetPropertyValue(SpParameterInfo a, string b)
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
            if (StringHelper.EqualsIgnoreCase("ColumnName", b))
            {
                return a.GetParameterName();
            }
            if (StringHelper.EqualsIgnoreCase("Direction", b))
            {
                return $"{a.GetParamType()}";
            }
            return a.GetProcedureName();
        }

        public SpParameterInfo[] GetParameters()
        {
            return base.g.O();
        }

        protected internal override string GetKey(SpParameterInfo a)
        {
            return a.GetParameterName();
        }

        /// <summary>
        /// The message names the procedure of entry 0; an empty list gives the shorter form.
        /// </summary>
        protected internal override void ThrowInvalidIndex(int a)
        {
            if (this.e() > 0)
            {
                object[] args = new object[] { a, this.GetProcedureName2(0) };
                throw new CompileException("SqlException", ErrorFactory2.Format("Invalid parameter index [{0}] for procedure '{1}'.", args));
            }
            object[] objArray2 = new object[] { a };
            throw new CompileException("SqlException", ErrorFactory2.Format("Invalid parameter index [{0}].", objArray2));
        }

        /// <summary>
        /// Follows the same rule as ThrowInvalidIndex: entry 0's procedure is named when there is
        /// one.
        /// </summary>
        protected internal override void ThrowInvalidName(string a)
        {
            if (this.e() > 0)
            {
                object[] args = new object[] { a, this.GetProcedureName2(0) };
                throw new CompileException("SqlException", ErrorFactory2.Format("Invalid parameter name '{0}' for procedure '{1}'", args));
            }
            object[] objArray2 = new object[] { a };
            throw new CompileException("SqlException", ErrorFactory2.Format("Invalid parameter name '{0}'.", objArray2));
        }
    }
}
