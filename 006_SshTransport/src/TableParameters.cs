/*
 * Keeps a copy of a table descriptor together with a list of parameters, and checks whether
 * another table names the same object.
 */
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// This class represents MySQL stored procedures.
	/// </summary>
	internal sealed class TableParameters
	{
		/// <summary>
		/// Appends to the existing list, so repeated calls accumulate parameters. The return value
		/// is always zero.
		/// </summary>
		public int Initialize(SqlTable table, ObjectList<StatementParameter> _params)
		{
			if (_params != null)
			{
				for (int i = 0; i < _params.GetCount(); i++)
				{
					parameters.Add(_params.GetAt(i));
				}
			}

			this.table = (SqlTable)table.Clone();
			int _results = 0;
			return _results;
		}

		/// <summary>
		/// The catalog is compared only when this table has one, and names compare without case.
		/// Initialize must run first to set the table.
		/// </summary>
		public bool MatchesTable(SqlTable other)
		{
			string catalog = table.GetCatalog();
			if (catalog != null)
			{
				if (!PathHelpers.EqualsIgnoreCase(catalog, other.GetCatalog()))
				{
					return false;
				}
			}

			string tableName = table.GetName();
			return PathHelpers.EqualsIgnoreCase(tableName, other.GetName());
		}

		public ObjectList<StatementParameter> GetParameters()
		{
			return parameters;
		}

        private ObjectList<StatementParameter> parameters = new ObjectList<StatementParameter>();
        private SqlTable table;
    }
}
