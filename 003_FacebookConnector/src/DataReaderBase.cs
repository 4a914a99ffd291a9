/*
 * Abstract CacheManager subclass that stores a ProviderConnection in X and offers two overridable
 * schema reads: one returns the IDataReader's own GetSchemaTable result, the other hands the
 * string and array to GetConnection().A.
 */
using System.Data;
using System.Data.Common;

namespace FacebookConnector
{
    internal abstract class DataReaderBase : CacheManager
    {
        protected internal void AttachContext(
        ProviderConnection cc) { X = cc; }

		internal virtual DataTable ReadSchemaTable(CacheQuery cc, IDataReader
        e, ColumnList<ParamSpec> cc2)
        {
		    DataTable dt = e.GetSchemaTable();
			return dt;
		}
		
		public virtual DataTable GetTable(string str1, 
            string[] strArr1) {
			DataTable dt = GetConnection().A(str1, strArr1);
			return dt;
		}
    }
}
