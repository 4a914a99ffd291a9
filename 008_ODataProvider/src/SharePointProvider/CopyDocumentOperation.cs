namespace SharePointProvider
{
	using System;
	using System.Data;
	using System.IO;
	using System.Xml.Xsl;
	using System.Xml.XPath;
	using EvdeFen.Sql;
	using System.Transactions;
	using System.Collections.Generic;
	using System.Runtime.CompilerServices;
	
	/// <summary>
	/// COPY
/// </summary>
internal class CopyDocumentOperation : IOperation, INodeSink
{
	  private IDataNode2 _cbnode;
	  private ListQueryStatement _context;
	  private string _itemid = "";
	  private bool callContextComplete = false;
	  private bool returnIDFlag = false;
	  
	  ///<summary>
/// <para>Copies a document and optionally its metadata.</para>
/// <param name="callContext">A ListQueryStatement object representing the call.</param>
///
/// </summary>
public void Execute(ListQueryStatement callContext)
	  {
		string CopyDestinationLibrary;
		string twoWayLibrary;
		
		_context = callContext;
		twoWayLibrary = callContext.GetInput("library");
		SharePointConnection2 connection = (SharePointConnection2)callContext.GetObject("connection");
		connection.SetConnectionProperty("_subsite", ListOperationBase.GetFolderPath(twoWayLibrary));
		callContextComplete = false;
		IDataNode2 request = DataRowFactory.Create();
		
				returnIDFlag = CamlHelpers.ParseBool(callContext.GetInput("ReturnID"), false);
				// The copy returns the ID of the new document when ReturnID asks for it, and whenever
				// metadata is to be copied, since the update needs it.
				int MetadataLength = callContext.GetInputCount("MetadataName");
				if (MetadataLength > 0 || returnIDFlag)
					request.AddEntry("ReturnID", "True");

				// Get required properties
				CopyDestinationLibrary = callContext.GetInput("NewLibrary");
				string DocumentName = callContext.GetInput("DocumentName");

				request.AddEntry("Library", twoWayLibrary);
				request.AddEntry("list", twoWayLibrary);
				request.AddEntry("DocumentName", DocumentName);
				request.AddEntry("NewDocumentName", callContext.GetInput("NewDocumentName"));
				request.AddEntry("NewLibrary", CopyDestinationLibrary);
				request.AddEntry("NewList", CopyDestinationLibrary);
				request.AddEntry("operationname", "spsCopyDocument");
				
				// Copy the document.
				((IVisitableStatement)callContext).Invoke(new ProcedureExecutor(), request, this);
				  
				// Indicate that the callback/aggregation is done
				callContextComplete = true;
				
				// Update document attributes (metadata)
				if (MetadataLength > 0)
				{
					 ItemList<string> MetadataNames = new ItemList<string>();
					 for (int i = 0; i < MetadataLength; i++)
					 {
						  MetadataNames.Add(callContext.GetInputAt("MetadataName", i));
					 }
					 TypedHashtable<string, string> mMetadataList = fileGetMetadata(callContext, twoWayLibrary, MetadataNames, DocumentName);
					 
					 connection.SetConnectionProperty("_subsite", ListOperationBase.GetFolderPath(CopyDestinationLibrary));
					 ListOperationBase.UpdateItem(callContext, CopyDestinationLibrary, mMetadataList, _itemid);
				}
	  }

	  public string GetDescription()
	  {
		return null;
	  }

	  /// <summary>
	  /// <para>Called for each output of the copy request and, after the copy,
	  ///       for each node of the metadata query.
	  /// </para>
	  /// </summary>
	  /// <param name="data"> a node from the output
	  /// </param>
	  public void Accept(IDataNode2 data)
	  {
		DataRecord ai;
		if (!callContextComplete)
		{
			ai = ((IResponseWrapper)data).GetRecord();
			
			_context.SetOutput("result", ai.GetValue("result"));
			
			_itemid = ai.GetValue("ID");
			
			if (returnIDFlag) {
				 _context.SetOutput("ID", _itemid);
				 _context.SetOutput("_dlc_DocId", ai.GetValue("_dlc_DocId"));
				 _context.SetOutput("_dlc_DocIdUrl", ai.GetValue("_dlc_DocIdUrl"));
				 _context.SetOutput("vti_author", ai.GetValue("vti_author"));
				 _context.SetOutput("vti_etag", ai.GetValue("vti_etag"));
				 _context.SetOutput("FileRef", ai.GetValue("FileRef"));
			}
			
			_context.PushRow();
		}
		else
		{
			_cbnode = data;
		}
	  }
	  
		  /// <summary>
/// <para>Reads the metadata of the document that was copied.</para>
/// </summary>
/// <param name="callContext">The call context for the copy.</param>
/// <param name="twoWayLibrary">The library of the source document.</param>
/// <param name="MetadataNames">List of metadata names</param>
/// <param name="DocumentName">Name of the document that was copied</param>
/// <returns>The map containing the metadata names and their values.</returns>
private TypedHashtable<string, string> fileGetMetadata(ListQueryStatement callContext, string twoWayLibrary, ItemList<string> MetadataNames, string DocumentName)
		{
			TypedHashtable<string, string> mWrite;
			try
			{
				IDataNode2 request = DataRowFactory.Create();
				string table = ListOperationBase.GetFileName(twoWayLibrary);
				request.AddEntry("operationname", "spsListItems");
				request.AddEntry("table", table);
				SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
				builder.SetStatement(new SqlSelectStatement((IDialect)null));
				SqlTable sqlTable = new SqlTable(table);
				SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
				foreach (string name in MetadataNames)
				{
					columns.Add(new SqlGeneralColumn(name));
				}
				builder.SetTable(sqlTable);
				builder.SetColumns(columns);
				builder.SetCriteria(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(new SqlValue(SqlValueType.STRING, DocumentName))));
				callContext.SetObject("query", SqlParser.Parse(builder.Build()));
				((IVisitableStatement)callContext).Invoke(new ListQueryExecutor(), request, this);

				TypedHashtable<string, string> values = new TypedHashtable<string, string>();
				foreach (string name in MetadataNames)
				{
					values.Put(name, _cbnode.FindText(name));
				}
				mWrite = values;
			}
			catch (Exception e)
			{
				throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(e), new object[0]);
			}
			return mWrite;
		}

}
}
