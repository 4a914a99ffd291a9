/*
 * Shared machinery for the insert, update and delete operations. Initialize captures the
 * statement, its request row, connection, parsed query and parameters. ExecuteBatch then turns a
 * bulk statement's temporary table into one multi-item request, and ProcessBatchResults parses the
 * SOAP reply into a LastResultInfo table in the connection's cache. Static helpers split library
 * paths into folder and name, and issue a single-item update through a generated SQL UPDATE.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SharePointProvider
{
	/// <summary>
	/// Common members of the list item operations.
	/// </summary>
internal class ListOperationBase
{
	protected internal ItemList<QueryParameter> queryParameters;
	protected internal CamlQueryBuilder state;

	/// <summary>
	/// Must be called before ExecuteBatch or any use of requestRow, connection or sqlParser. All
	/// inputs are copied into the new request row before the connection prepares it.
	/// </summary>
	protected internal void Initialize(ListQueryStatement context)
	{
		operationContext = context;
		requestRow = context.CreateRequest();
		CamlHelpers.CopyInputs(context.GetInputs(), requestRow, false);
		connection = (SharePointConnection2)context.GetObject("connection");
		sqlParser = (SqlParser)context.GetObject("query");
		this.queryParameters = (ItemList<QueryParameter>)context.GetObject("parameters");
		state = new CamlQueryBuilder();
		ConnectionHelper.Prepare(context, requestRow, connection);
	}

	/// <summary>
	/// Runs the operation for every row of the temporary table of a bulk statement.
	/// Returns false when the statement is not a bulk statement.
	/// </summary>
	protected internal bool ExecuteBatch(string operationName, INodeSink sink)
	{
		bool isBatch = false;
		SqlQueryStatement batchSelect = null;
		string mode = "";
		if (operationName.Equals("spsUpdate"))
		{
			mode = "update";
			// The continueonerror flag is copied from the sink's own request row, so the sink must
			// match the operation name: spsUpdate needs a ListItemUpdater, spsDelete a
			// DeleteItemOperation and spsInsert an InsertItemOperation.
			if (!CamlHelpers.IsNullOrEmpty(((ListItemUpdater)sink).requestRow.FindText("continueonerror")))
				requestRow.AddEntry("continueonerror", ((ListItemUpdater)sink).requestRow.FindText("continueonerror"));
			batchSelect = sqlParser.GetUpdate().GetSelect();
		}
		else if (operationName.Equals("spsDelete"))
		{
			mode = "delete";
			if (!CamlHelpers.IsNullOrEmpty(((DeleteItemOperation)sink).requestRow.FindText("continueonerror")))
				requestRow.AddEntry("continueonerror", ((DeleteItemOperation)sink).requestRow.FindText("continueonerror"));
			batchSelect = sqlParser.GetDelete().GetSelect();
		}
		else if (operationName.Equals("spsInsert"))
		{
			mode = "insert";
			if (!CamlHelpers.IsNullOrEmpty(((InsertItemOperation)sink).requestRow.FindText("continueonerror")))
				requestRow.AddEntry("continueonerror", ((InsertItemOperation)sink).requestRow.FindText("continueonerror"));
			batchSelect = sqlParser.GetInsert().GetSelect();
		}

		// A null select, which any other operation name also leaves, marks a single-item
		// statement; the method then returns false without touching the request.
		if (batchSelect != null)
		{
			isBatch = true;
			bool useDisplayNames = CamlHelpers.ParseBool(connection.GetConnectionProperty("UseDisplayNames"), false);
			string tempTable = "";
			tempTable = batchSelect.GetTableName();
			if (tempTable.Equals(""))
				throw new ActivityException("Unable to determine the name of the temporary table used to perform the bulk operation!");
			string tableName = sqlParser.GetStatement().GetTableName();
			SqlTable table = sqlParser.GetStatement().GetTable();
			// Columns of the temporary table are resolved through this map by their lower-cased
			// names, and an unknown column throws.
			RequestParameters columnMap = BuildColumnMap(table);
			ResultCache cache = connection.GetConnectionContext();
			IDataNode2[] rows;
			try
			{
				rows = cache.ReadRows(tempTable);
			}
			catch (Exception e)
			{
				throw new ProviderException("", ExceptionDescriber.Describe(e));
			}
			requestRow.AddEntry("List", tableName);
			requestRow.AddEntry("ItemCount", rows.Length.ToString());
			ValueList fieldNames = new ValueList();
			// Field names and formats are indexed by first appearance, values by row. For two rows
			// with columns Title and Amount, fieldname 0 and 1 get the internal names, and each
			// lower-cased internal-name key gets one value at index 0 and one at index 1.
			for (int row = 0; row < rows.Length; row++)
			{
				IDataNode2 item = rows[row];
				for (int col = 0; col < item.ListChildren("*").Length; col++)
				{
					string columnName = item.ListChildren("*")[col].ToString();
					ColumnMapping mapping = (ColumnMapping)columnMap.Get(columnName.ToLower());
					if (mapping == null)
						throw new ActivityException("The '" + columnName + "' column is not found in table.");
					if (!fieldNames.Contains(mapping.internalName.ToLower()))
					{
						requestRow.AddEntryAt("fieldname", mapping.internalName, fieldNames.Size());
						requestRow.AddEntryAt("format", mapping.dataType, fieldNames.Size());
						fieldNames.Add(mapping.internalName.ToLower());
					}
					string key = mapping.internalName.ToLower();
					// With UseDisplayNames set, the value is read from the temporary row under the
					// column name as given; otherwise it is read under the internal name.
					requestRow.AddEntryAt(key, item.FindText(useDisplayNames ? columnName : mapping.internalName), row);
				}
			}
			// Cleared before the call because the sink's Accept appends to this list when the sink
			// is the calling operation, as in the insert and delete operations.
			this.batchResults.Clear();
			if (mode.Equals("insert"))
			{
				((IVisitableStatement)operationContext).Invoke(new AddListItemAction(), requestRow, sink);
			}
			else if (mode.Equals("update"))
			{
				requestRow.AddEntry("itemid", "placeholder");
				((IVisitableStatement)operationContext).Invoke(new UpdateAction(), requestRow, sink);
			}
			else if (mode.Equals("delete"))
			{
				requestRow.AddEntry("itemid", "placeholder");
				((IVisitableStatement)operationContext).Invoke(new DeleteAction(), requestRow, sink);
			}
			// An empty result list means no response record reached the sink; the temporary table
			// is then left in place.
			if (this.batchResults.Size() == 0)
				throw new ActivityException("Unable to process the batch operation!");
			try
			{
				// Dropping the temporary table is best effort, and a failure here is ignored.
				cache.DropTable(tempTable);
			}
			catch (Exception)
			{
			}
		}
		return isBatch;
	}

	/// <summary>
	/// Parses the SOAP response of a batch and stores one row per item in LastResultInfo.
	/// </summary>
	protected internal void ProcessBatchResults(ValueList results)
	{
		ResultCache cache = connection.GetConnectionContext();
		ColumnInfo[] columns = new ColumnInfo[1];
		columns[0] = new ColumnInfo("Id", 16, 30);
		try
		{
			// Any earlier LastResultInfo is dropped first, ignoring the error when none exists, so
			// each batch replaces the previous results.
			cache.DropTable("LastResultInfo");
		}
		catch (Exception)
		{
		}
		try
		{
			cache.CreateTable(columns);
		}
		catch (Exception e)
		{
			throw new ProviderException("", ExceptionDescriber.Describe(e));
		}
		// Only the first record's soapresponse is parsed. It is read before the clear below
		// because results is normally this same batchResults list.
		string response = ((DataRecord)results.Get(0)).GetValue("soapresponse");
		this.batchResults.Clear();
		RequestParameters paths = new RequestParameters();
		MirorelXmlBase reader = new MirorelXmlBase(operationContext);
		paths.Put("/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result@ID", "methodid");
		paths.Put("/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result/ErrorCode", "errorcode");
		paths.Put("/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result/ErrorText", "errortext");
		reader.InitializeWithPath(paths, "/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result", false);
		reader.Start(response);
		reader.Finish();
		ItemList<IDataNode2> nodes = reader.GetNodes();
		for (int i = 0; i < nodes.Size(); i++)
		{
			IDataNode2 node = nodes.Get(i);
			string methodId = node.FindText("methodid");
			string errorCode = node.FindText("errorcode");
			// An error code of 0x00000000 marks success. The 0x prefix is removed before the hex
			// parse, so that code gives status 0 and the message Success!, while a failure keeps
			// its parsed code and the server's error text.
			bool success = errorCode.Equals("0x00000000");
			if (errorCode.IndexOf("0x") == 0)
				errorCode = SplitHelper.SubstringFrom(errorCode, 2);
			int statusCode = (int)HexConverter.ParseHex(errorCode);
			string message = success ? "Success!" : node.FindText("errortext");
			string description = message;
			// Keeps the part of the Result ID before the first comma, so a value of 3,Update gives
			// the id 3.
			string id = SplitHelper.Substring(methodId, 0, methodId.IndexOf(","));
			IDataNode2 row = DataRowFactory.Create();
			row.AddEntry("Success", success.ToString());
			row.AddEntry("ErrorStatusCode", statusCode.ToString());
			row.AddEntry("ErrorMessage", message);
			row.AddEntry("ErrorDescription", description);
			row.AddEntry("id", id);
			try
			{
				cache.InsertRow("LastResultInfo", row);
			}
			catch (Exception e)
			{
				throw new ProviderException("", ExceptionDescriber.Describe(e));
			}
		}
	}

	/// <summary>
	/// Maps the lower-case column names of a table to their internal names and data types.
	/// </summary>
	protected internal RequestParameters BuildColumnMap(SqlTable table)
	{
		RequestParameters map = new RequestParameters();
		string name = table.GetName();
		string catalog = table.GetCatalog();
		string schema = table.GetSchema();
		try
		{
			ColumnInfo[] columns = TypeMapper.GetColumns(connection, catalog, schema, name);
			for (int i = 0; i < columns.Length; i++)
			{
				ColumnInfo column = columns[i];
				string columnName = column.GetColumnName();
				// Keys are normalized and lower-cased, matching the lower-cased lookups in
				// ExecuteBatch.
				string key = CamlHelpers.NormalizeColumnName(columnName);
				ColumnMapping mapping = new ColumnMapping(column.GetExtraInfo("internalcolumnname"), column.GetExtraInfo("systemdatatype"));
				map.Put(key.ToLower(), mapping);
			}
		}
		catch (Exception e)
		{
			throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(e), new object[0]);
		}
		return map;
	}

	/// <summary>
	/// Cuts a lookup value just after its first ;# separator, so 12;#Title becomes 12;#. Null or
	/// empty values, and values with no separator, come back unchanged.
	/// </summary>
	protected internal string StripLookupId(string value)
	{
		if (CamlHelpers.IsNullOrEmpty(value))
			return value;
		int index = value.IndexOf(";#");
		if (index >= 0)
			value = SplitHelper.Substring(value, 0, index + 2);
		return value;
	}

	/// <summary>
	/// Returns the text after the last slash, so Sites/Docs/Reports gives Reports; a path without a
	/// slash is returned whole.
	/// </summary>
	protected internal static string GetFileName(string path)
	{
		if (path.Contains("/"))
			path = SplitHelper.Substring(path, path.LastIndexOf('/') + 1, path.Length);
		return path;
	}

	/// <summary>
	/// Returns the text before the last slash, so Sites/Docs/Reports gives Sites/Docs; without a
	/// slash the folder is empty. The copy operation puts this value into the _subsite connection
	/// property.
	/// </summary>
	protected internal static string GetFolderPath(string path)
	{
		if (path.Contains("/"))
			return SplitHelper.Substring(path, 0, path.LastIndexOf("/"));
		return "";
	}

	/// <summary>
	/// Updates the given columns of an item in a library.
	/// </summary>
	protected internal static void UpdateItem(ListQueryStatement context, string library, TypedHashtable<string, string> values, string itemId)
	{
		// The update is described twice: as request entries, and as a generated UPDATE of the
		// named columns where ID equals itemId. That UPDATE replaces the context's query object
		// before ListItemUpdater runs.
		try
		{
			IDataNode2 request = DataRowFactory.Create();
			string table = GetFileName(library);
			request.AddEntry("operationname", "spsUpdate");
			request.AddEntry("ID", itemId);
			request.AddEntry("library", library);
			request.AddEntry("table", table);
			SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
			builder.SetStatement(new SqlUpdateStatement((IDialect)null));
			SqlTable sqlTable = new SqlTable(table);
			SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
			KeyEnumerator keys = values.GetKeyList();
			while (keys.HasNext())
			{
				string key = (string)keys.Next();
				request.AddEntry(key, values.Get(key));
				columns.Add(new SqlGeneralColumn(key, new SqlValueExpression(new SqlValue(SqlValueType.STRING, values.Get(key)))));
			}
			builder.SetTable(sqlTable);
			builder.SetColumns(columns);
			builder.SetCriteria(new SqlCriteria(new SqlGeneralColumn("ID"), ComparisonType.EQUAL, new SqlValueExpression(new SqlValue(SqlValueType.STRING, itemId))));
			context.SetObject("query", SqlParser.Parse(builder.Build()));
			((IVisitableStatement)context).InvokeAndOutput(new ListItemUpdater(), request);
		}
		catch (Exception e)
		{
			throw ErrorFactory.Create("SharePoint Exception", ExceptionDescriber.Describe(e), new object[0]);
		}
	}

	/// <summary>
	/// Filled by Initialize. batchResults collects the response records of a bulk request.
	/// </summary>
	protected internal ValueList batchResults = new ValueList();
	protected internal ListQueryStatement operationContext = null;
	protected internal IDataNode2 requestRow = null;
	protected internal SharePointConnection2 connection = null;
	protected internal SqlParser sqlParser = null;

	/// <summary>
	/// Holds one table column's internal SharePoint name and system data type, used when building
	/// bulk requests.
	/// </summary>
	internal sealed class ColumnMapping
	{
		public string internalName;
		public string dataType;

		public ColumnMapping(string internalName, string dataType)
		{
			this.internalName = internalName;
			this.dataType = dataType;
		}
	}
}
}
