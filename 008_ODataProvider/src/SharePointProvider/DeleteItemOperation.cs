/*
 * Deletes SharePoint list items. Execute first tries the inherited bulk path, ExecuteBatch, which
 * feeds each response record through Accept into batchResults and then hands them to
 * ProcessBatchResults. When the statement is not a bulk one, it resolves the list's internal name
 * and the key column's value from the inputs, and runs DeleteAction with the shared request row.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider
{
	/// <summary>
	/// DELETE
/// </summary>
internal class DeleteItemOperation : ListOperationBase, IOperation, INodeSink
{
	///<summary>
/// <para>Deletes an item, or a batch of items, from a list.</para> 
/// </summary>
public void Execute(ListQueryStatement callContext) {

	   // Initialize must run first, because it fills requestRow, connection and sqlParser, which
	   // ExecuteBatch and the single-item path below rely on.
	   Initialize(callContext);

	   string op = "spsDelete";

	   string id = "";
	   string table = callContext.GetInput("table");
	   bool batchstatus = false;


	   if (id == null || table == null)							// Verify the correct parameters are present
		   throw ErrorFactory.Create("Delete", "The list must be specified.", new object[0]);

	   batchstatus = ExecuteBatch(op, this);

	   if (!batchstatus)
	   {
		   string temptable = null;			// Internal table name
		   try
		   {
			   // The list's display name, given as table, is mapped to the internal name the
			   // delete request needs; if the list is not found, temptable stays null.
			   ListMetadata uTbl = new ListMetadata(connection.GetTables(null, null));
			   if (uTbl.Contains(table))
			   {
				   temptable = uTbl.GetValue(table, "internaltablename");
			   }
		   }
		   catch (Exception e)
		   {
				throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(e), new object[0]);
		   }
		   try
		   {
			   ColumnInfo[] s = TypeMapper.GetColumns(connection, table);
			   for (int i = 0; i < s.Length; i++)
			   {
				   ColumnInfo mInfo = s[i];
				   string colname = mInfo.GetColumnName();
				   string refname = CamlHelpers.NormalizeColumnName(colname);

				   // Only the first key column counts: its input, looked up by the normalized
				   // name, becomes the item id, and a missing input fails the delete.
				   if (mInfo.GetIsKey())
				   {
					   if (callContext.GetInput(refname) == null)
						   throw ErrorFactory.Create("SharePoint Exception", "Specify the {0} to delete data from {1}.", new object[] { colname, table });
					   id = callContext.GetInput(refname);
					   break;
				   }
			   }
		   }
		   catch (Exception e)
		   {
				throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(e), new object[0]);
		   }
		   requestRow.AddEntry("itemid", id);
		   // fileref is sent only when supplied, for items in document libraries.
		   if (!CamlHelpers.IsNullOrEmpty(callContext.GetInput("fileref")))
			   requestRow.AddEntry("fileref", callContext.GetInput("fileref"));
		   requestRow.AddEntry("list", temptable);
		   ((IVisitableStatement)callContext).InvokeAndOutput(new DeleteAction(), requestRow);
	   }
	   else
			ProcessBatchResults(batchResults);
}
public string GetDescription()
		{
				SqlTextBuilder2 qk = new SqlTextBuilder2();
				qk.Append("<mirorel:info                     desc='Deletes am item from the SharePoint list.'>");
				qk.Append("<input name='Id'              desc='The Id of the list item to be deleted.' />");
				qk.Append("<input name='FileRef'         desc='A reference to the file to delete if deleting items from a document library.' />");
				qk.Append("<output name='*'              desc='The results from the delete operation.' />");
				qk.Append("</mirorel:info>");
				return qk.ToString();
			}
/// <summary>
/// Receives each response record of a bulk delete; ExecuteBatch throws if none arrives.
/// </summary>
public void Accept(IDataNode2 node) {
	   DataRecord record = ((IResponseWrapper)node).GetRecord();
	   batchResults.Add(record);
	}
}
}
