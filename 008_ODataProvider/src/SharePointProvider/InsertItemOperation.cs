/*
 * Inserts SharePoint list items. Execute tries the inherited bulk path first. Otherwise it
 * resolves the list's internal name, appends a name, value and format entry for each writable
 * column that has an input, and runs AddListItemAction on the request row. Accept collects the
 * response records of a bulk insert into batchResults.
 */
using System;
using System.Data;
using System.IO;
using System.Xml.Xsl;
using System.Xml.XPath;
using EvdeFen.Sql;
using System.Transactions;

namespace SharePointProvider
{
	/// <summary>
	/// INSERT
/// </summary>
internal class InsertItemOperation : ListOperationBase, IOperation, INodeSink
{
	///<summary>
/// <para>Inserts an item, or a batch of items, in a list.</para> 
/// </summary>
public void Execute(ListQueryStatement callContext) {

	   Initialize(callContext);

	   string op = "spsInsert";

	   string id = callContext.GetInput("id");
	   string table = callContext.GetInput("table");
	   bool batchstatus = false;


	   // Only the list name is required; id may be null and is sent as it is.
	   if (table == null)										// Verify the correct parameters are present
		   throw ErrorFactory.Create("Insert", "The list in which the item is to be inserted must be specified.", new object[0]);

	   // A bulk statement is handled entirely by ExecuteBatch, and its per-item results go to
	   // LastResultInfo through ProcessBatchResults instead of the single-item path.
	   batchstatus = ExecuteBatch(op, this);

	   if (!batchstatus)
	   {
		   string temptable = null;			// Internal table name
		   try
		   {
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
		   requestRow.AddEntry("id", id);
		   requestRow.AddEntry("list", temptable);
		   ColumnInfo[] s = null;
		   try
		   {
			   s = TypeMapper.GetColumns(connection, table);
			   ColumnInfo mInfo = null;
			   for (int i = 0; i < s.Length; i++)
			   {
				   mInfo = s[i];
				   string colname = mInfo.GetColumnName();
				   string refname = CamlHelpers.NormalizeColumnName(colname);
		   
				   // Read-only columns and columns without an input are skipped. For inputs Title
				   // and Modified, where Modified is read-only, only Title's internal name, value
				   // and system data type are added.
				   if ((! mInfo.GetIsReadonly()) && (callContext.GetInput(refname) != null))
				   {
					   requestRow.AddEntry("name#", mInfo.GetExtraInfo("internalcolumnname"));
					   requestRow.AddEntry("value#", callContext.GetInput(refname));
					   requestRow.AddEntry("format#", mInfo.GetExtraInfo("systemdatatype"));
				   }
			   }
		   }
		   catch (Exception e)
		   {
				throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(e), new object[0]);
		   }
		   ((IVisitableStatement)callContext).InvokeAndOutput(new AddListItemAction(), requestRow);

	   }
	   else
			ProcessBatchResults(batchResults);
}
public string GetDescription()
		{

				SqlTextBuilder2 qk = new SqlTextBuilder2();
				qk.Append("<mirorel:info" +
						"                     desc='Insert an item in the SharePoint list.'>");
				qk.Append("<input name='*'               desc='The columns to be updated.' />");
				qk.Append("<output name='*'              desc='The Id and other results from the insert.' />");
				qk.Append("</mirorel:info>");
				return qk.ToString();

			}
/// <summary>
/// Each record added here lets ExecuteBatch confirm that the bulk insert got a response.
/// </summary>
public void Accept(IDataNode2 node) {
	   DataRecord tmwBlind = ((IResponseWrapper)node).GetRecord();
	   batchResults.Add(tmwBlind);
	}
}
}
