/*
 * Lists a table's navigation columns. It takes the columns that ColumnProvider.O returns for the
 * table named by the tablename variable. For each column whose other:isnavigation extra info reads
 * true, it pushes a row with name and associatedtable taken from other:internalcolumnname and
 * other:navgationreftable.
 */
using System;
namespace ODataProvider
{
	internal class NavigationColumnWriter : ODataProvider.ODataRequestBuilder , ConnectionCommandBase
	{
		public void  Run(ODataProvider.CommandArguments args)
		{
			this.Initialize(args);
			this.WriteNavigationColumns(args);
        }

		/// <summary>
		/// Writes one row for every navigation column of the requested table.
		/// </summary>
		public void  WriteNavigationColumns(ODataProvider.CommandArguments args)
		{
			EvdeFen.Sql.ColumnInfo[] cols = ODataProvider.ColumnProvider.O((EvdeFen.Sql.IDataConnection) this.Connection, args.GetVariable("tablename"));
			for (int i = 0; i < cols.Length; i++)
			{
				// false is the fallback passed to ToBool.
				if (ODataProvider.StringHelper.ToBool(cols[i].GetExtraInfo("other:isnavigation"),false))
				{
					args.SetProperty("name", cols[i].GetExtraInfo("other:internalcolumnname"));
					args.SetProperty("associatedtable", cols[i].GetExtraInfo("other:navgationreftable"));
					args.PushResult();
				}
			}
		}

		public string  GetName()
		{
			System.String message = "";
			return message;
		}
    }
}
