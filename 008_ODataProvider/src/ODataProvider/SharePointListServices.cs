using System;
using System.Data.SqlTypes;
using EvdeFen.Sql;
using ResultRow = ODataProvider.PropertyBag;
using IRowBuilder = ODataProvider.ArgumentWrapper;
using IOperation = ODataProvider.ConnectionCommandBase;
using IResultHandler = ODataProvider.ScriptSource;
using RequestContext = ODataProvider.CommandArguments;
using ExceptionMessages = ODataProvider.ErrorFormatter;
using ConnectorException = ODataProvider.CompileException;
using MessageFormatter = ODataProvider.Localizer;
namespace ODataProvider
{
	/// <summary>
	///  A service that queries SharePoint list
	/// </summary>
	internal class ListQueryOperation : BatchOperation, IOperation, IResultHandler
	{
		internal TokenStoreBase PushedRows;
		/// <summary>
		///  Runs the service.
		/// </summary>
		///  
		/// <param name='context'>
		///  The context of the service call.
		/// </param>
		public void Execute(RequestContext context) 
		{
			/// Get information.
			  base.Initialize(context);
			EvdeFen.Sql.SqlTable table = Query.GetStatement().GetTable();
			///Check edition.
			string edition = StringHelper.IfEmpty(RequestData.GetValue("edition"), ""); 
			///Get existing state object.
			int rowsPushed = 0;
			BatchManager stateStore = (BatchManager)context.GetContextProperty("statestore");
			PushedRows = stateStore.Lk("rowspushed");
			///Create new state object if the state object is null
			if((PushedRows == null)){
				PushedRows = new RowCounter();
				stateStore.US("rowspushed", PushedRows);
			}
			rowsPushed = ((RowCounter)PushedRows).GetCount();
			//Adds the list to datalist.
			RequestData.PutValue("tablename", context.GetVariable("table"));
			bool isExternalList = false;
			String tableName;
			TableInfoList tables;
			String baseTemplate;
			try
			{
				tableName = context.GetVariable("table");
				tables = Connection.ListTables(table.GetCatalog(), table.GetSchema(), tableName);
				if ((tables.e(tableName)))
				{
					RequestData.PutValue("list", ((String)(tables.GetExtraInfo6(context.GetVariable("table"), "internaltablename"))));
					RequestData.PutValue("query:table", ((String)(tables.GetExtraInfo6(context.GetVariable("table"), "internaltablename"))));
					baseTemplate = tables.GetExtraInfo6(context.GetVariable("table"), "basetemplate");
					///
					///If calendar --> need to deal with Recurring events
					///Expand Recurrence in result.
					///
					if (baseTemplate.Equals("Events"))
					{
						RequestData.PutValue("expandrecurrence", "True");
						this.ExpandRecurrence = true;
					}
					else
					{
						if (baseTemplate.Equals("ExternalList"))
						{
							isExternalList = true;
						}
					}
					///
					///Online lists with many items are flagged for the query builder.
					///
					if (((edition.Equals("sharepointonline")) || (edition.Equals("online"))) && (StringHelper.ToInt(tables.GetExtraInfo6(context.GetVariable("table"), "itemcount"), 0) >= 4950))
					{
						this.IsSmallList = true;
					}
				}
			}
			catch (Exception ex)
			{
				throw (ErrorMessages.CreateError("SharePoint Exception", ExceptionMessages.GetMessage(ex), new object[0]));
			}
			
			if ((StringHelper.IsNullOrEmpty(RequestData.GetValue("list"))))
			{
				RequestData.PutValue("list", context.GetVariable("Table"));
				RequestData.PutValue("query:table", context.GetVariable("Table"));
			}
			if ((!StringHelper.IsNullOrEmpty(context.GetVariable("id"))))
			{
				RequestData.PutValue("rec:id", context.GetVariable("id"));
			}
			/// Max Rows
			if (((this.Query != null) && (this.Query.GetSelect().GetLimitExpr() != null)))
			{
				maxRows = this.Query.GetSelect().GetLimit();
			}
			if ((!StringHelper.IsNullOrEmpty(RequestData.GetValue("rows@next"))))
			{
				/// Nextpage token
				RequestData.PutValue("itemmarker", RequestData.GetValue("rows@next"));
			}
			else if (isExternalList)
			{
				RequestData.PutValue("itemmarker", "Paged=TRUE");
			}
			/// If we have a maxrows and we've hit it we are done.
			if (((this.maxRows > -1) && (rowsPushed >= maxRows))) 
			{
				/// Nothing more is returned.
			}
			else
			{
				try
				{
					ObjectList2 names=null;
					ObjectList2 dataTypes=null;
					EvdeFen.Sql.ColumnInfo[] columns = ColumnInfoProvider.n(Connection, table.GetCatalog(), table.GetSchema(), table.GetName());
					foreach (EvdeFen.Sql.ColumnInfo column in columns)
					{
						string internalName = StringHelper.IfEmpty(column.GetExtraInfo("internalcolumnname"), column.GetColumnName());
						if ((columnNamesByKey.ContainsKey(((string)internalName.ToLower()))))
						{
							names = ((ObjectList2)(columnNamesByKey.r(((string)internalName.ToLower()))));
							dataTypes = ((ObjectList2)(dataTypesByKey.r(((string)internalName.ToLower()))));
							names.Add(column.GetColumnName());
							dataTypes.Add(column.GetExtraInfo("other:datasourcedatatype"));
						}
						else
						{
							names = new ObjectList2();
							dataTypes = new ObjectList2();
							names.Add(column.GetColumnName());
							dataTypes.Add(column.GetExtraInfo("other:datasourcedatatype"));
							columnNamesByKey.s(((string)internalName.ToLower()), names);
							dataTypesByKey.s(((string)internalName.ToLower()), dataTypes);
						}
						RequestData.SetValue("internalname#", internalName);
					}
				}
				catch (Exception ex)
				{
					throw (ErrorMessages.CreateError("SharePoint Exception", ExceptionMessages.GetMessage(ex), new object[0]));
				}
				
				try
				{
					ColumnCollection resolvedColumns = new ColumnCollection(ColumnInfoProvider.n(Connection, table.GetCatalog(), table.GetSchema(), Query.GetStatement().GetResolvedTableName(table.GetName())));
					bool ignoreViewFilter = StringHelper.ToBool(Connection.GetConnectionProperty("IgnoreViewFilter"), true);
					String viewId = RequestData.GetValue("viewid");
					if ((!StringHelper.IsNullOrEmpty(viewId)))
					{
						ignoreViewFilter = false;
					}
					if ((!StringHelper.IsNullOrEmpty(context.GetVariable("CAMLQuery"))))
					{
						RequestData.PutValue("filter", context.GetVariable("CAMLQuery"));
					}
					else
					{
						RequestData.PutValue("filter", this.StateStore.G("CAMLQuery", this.Query.GetSelect(), resolvedColumns, RequestData.GetValue("edition"), ignoreViewFilter, IsSmallList));
					}
					if ((!StringHelper.IsNullOrEmpty(context.GetVariable("SPSelectColumns"))))
					{
						RequestData.PutValue("fields", context.GetVariable("SPSelectColumns"));
					}
					else
					{
						RequestData.PutValue("fields", this.StateStore.G("SPSelectColumns", this.Query.GetSelect(), resolvedColumns, RequestData.GetValue("edition"), ignoreViewFilter, IsSmallList));
					}
				}
				catch (Exception ex)
				{
					throw (ErrorMessages.CreateError("SharePoint Exception", ExceptionMessages.GetMessage(ex), new object[0]));
				}
				/// # Additional query options.
				if ((!StringHelper.IsNullOrEmpty(context.GetVariable("QueryOptions"))))
				{
					RequestData.PutValue("queryoptions", context.GetVariable("QueryOptions"));
				}
				/// set pagesize for the query.
				if ((!StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("pagesize"))))
				{
					int pageSize = StringHelper.ToInt(Connection.GetConnectionProperty("pagesize"), -1);
					/// Do not return more than maxrows if specified.
					if (((this.maxRows > -1) && (rowsPushed + pageSize) > this.maxRows)) 
					{
						pageSize = (int) (maxRows - rowsPushed);
					}
					RequestData.PutValue("maxresults", pageSize + "");
				}
				this.PendingErrors.Clear();
				((BusItemCaller)context).CallWithCallback(new ListItemsActivity(), RequestData, this);
				/// Emit results.
				BuildResultRows();
			}
		}
		/// <summary>
		/// Emits the results from the SP list query.
		/// </summary>
		public void BuildResultRows() 
		{
			int pageSize = 1000;
			bool done = false;
			bool createMultiLookupIdColumns = StringHelper.ToBool(Connection.GetConnectionProperty("createmultilookupidcolumns"), true);
			bool createIdColumns = StringHelper.ToBool(Connection.GetConnectionProperty("createidcolumns"), true);
			if (!StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("pagesize")))
			{
				pageSize = StringHelper.ToInt(Connection.GetConnectionProperty("pagesize"));
			}
			ColumnIndexMap index = new ColumnIndexMap();
			int ordinal=0;
			KeyEnumerator keys = columnNamesByKey.i();
			while (keys.Dn())
			{
				ObjectList2 names = (ObjectList2)(columnNamesByKey.r(keys.DS()));
				for (int n = 0; n < names.F(); n++)
				{
					index.s(StringHelper.ToLowerCase((string)names.vS(n)), ordinal);
					ordinal=ordinal+1;
				}
			}
			int nextPageOrdinal = ordinal;
			index.s("rows@next", nextPageOrdinal);
			index = this.AddExtraColumns(index);
			for (int rowIndex = 0; rowIndex < PendingErrors.F() && !done; rowIndex++)
			{
				ResultRow item = (ResultRow)PendingErrors.vS(rowIndex);
				///
				///HV = Hidden Value
				///  RV = Remote Value
				///   These are both boxed together with a ";#".
				///   The RV is always at the first index and the HV
				///   is at the second index
				///
				ObjectList2 fieldNames = item.Z("");
				///
				/// Emit the row.
				///
				ObjectList2 row = new ObjectList2();
				row.vQ(index.e());
				Context.GetWorkItem().SetColumnMap(index);
				for (int fieldIndex = 0; fieldIndex < fieldNames.F(); fieldIndex++)
				{
					string fieldName = (string)fieldNames.vJ(fieldIndex);
					String key = StringHelper.a(fieldName, 4);
					if ((columnNamesByKey.ContainsKey(key)))
					{
						ObjectList2 names = (ObjectList2)(columnNamesByKey.r(key));
						ObjectList2 dataTypes = (ObjectList2)(dataTypesByKey.r(key));
						string rawValue = item.m(fieldName);
						if ((rawValue == null)) continue;
						for (Int32 i = 0; i < dataTypes.F(); i++)
						{
							string columnName = (String)(names.vS(i));
							string dataType = ((String) dataTypes.vS(i));
							dataType = dataType.ToLower();
							String value = rawValue;
							if (dataType.StartsWith("calculated") || dataType.StartsWith("computed"))
							{
								//Calculated values are returned with a type designator
								//such as "datetime;#", "boolean;#", "float;#" or "string;#".
								//Strip off the type designator
								// e.g. "float;#293.41"
								value = value.Replace("datetime;#", "");
								value = value.Replace("boolean;#", "");
								value = value.Replace("float;#", "");
								value = value.Replace("string;#","");
								//An error value is treated as a null,
								//so the rest of this field is skipped.
								if (value.StartsWith("error;#"))
								{
									break;
								}
							}
							else if (((createIdColumns) && (createMultiLookupIdColumns) && (dataType.Equals("lookupmulti"))) || (dataType.Equals("lookup")) || ((dataType.Equals("user"))) || (dataType.Equals("taxonomyfieldtype")))
							{
								///
								/// Format:
								///      Multiple lookup fields provided back: <val1_ID>;#<val1_LookedUpTo_Value>;#<val2_ID>;#<val2_LookedUpTo_Value>
								///		User fields: ID;#Username
								///		Lookup fields provided back: <name>;#<lookup>
								///		taxonomyfieldtype fields provided back: <name>;#<lookup>
								///
								if (value.IndexOf(";#") > 0)
								{
									value = value.Substring(value.IndexOf(";#") + 2);
								}
							}
							else if ((createIdColumns) && ((dataType.Equals("user_id")) || (dataType.Equals("lookup_id")) || (dataType.Equals("taxonomyfieldtype_id")) || (dataType.Equals("lookupmulti_id"))))
							{
								///
								/// Format:
								///      Multiple lookup fields provided back: <val1_ID>;#<val1_LookedUpTo_Value>;#<val2_ID>;#<val2_LookedUpTo_Value>
								///		User fields: ID;#Username
								///		Lookup fields provided back: <name>;#<lookup>
								///		taxonomyfieldtype fields provided back: <name>;#<lookup>
								///
								if (value.IndexOf(";#") > 0)
								{
									value = StringHelper.a(value, 0, value.IndexOf(";#"));
									if (!StringHelper.WO(value))
									{
										value = null;
									}
								}
								else
								{
									value = null;
								}
							} 
							else if (StringHelper.EqualsIgnoreCase("file", dataType))
                            {
								///
								/// For MS Online and others in EncodedAbsUrl
								/// we need to remove the prefix to the URL
								///
								if (value.IndexOf(";#") > 0)
								{
									value = StringHelper.a(value, value.IndexOf(";#") + 2);
								}
							}
							///
							///Add remote value to row Collection Data 
							///(Put in the index whose ordinal is looked up
							///by the column name)
							///
							row.a((int)index.r(StringHelper.ToLowerCase(columnName)), value);
							///Key Value
							row = AddExtraColumnValues(index, row, columnName, value); 
						}
					}
				}
				///
				/// Once this row makes the limit amount of rows we are done.
				///
				if ((this.maxRows > -1) && (((RowCounter)PushedRows).GetCount() + 1 >= maxRows))
				{
					done = true;
				}
				///
				/// Move the next page token if there is one and we have
				/// returned less than the maxlimit amount of rows.
				///
				if (!done)
				{
					if (!this.ExpandRecurrence)
					{
						row.a((int)index.r("rows@next"), item.m("itemmarker"));
					}
					///
					/// Expanded recurrences are not paged, so a full page may
					/// mean that results were missed.
					///
					else if (!((this.maxRows > 0) && (rowIndex + 1 >= this.maxRows)) && (pageSize == rowIndex + 1))
					{
						throw (ErrorMessages.CreateError("SharePoint Exception", "There may be additional results to return that were missed by the query. Specify a higher page size to get all results.", new object[0]));
					}
				}
				//Emits one row.
				((RowCounter)PushedRows).Increment();
				Context.GetWorkItem().SetRow(row);
				Context.PushResult();
			}
		}
		
		/// <summary>
		/// Adds value/version matching for lookup columns.
		/// </summary>
		/// <param name="index"></param>
		/// <param name="row"></param>
		/// <param name="key"></param>
		/// <param name="value"></param>
		private ObjectList2 AddExtraColumnValues(ColumnIndexMap index, ObjectList2 row, String key, String value)
		{
			String lowerKey = key.ToLower();
			if (lowerKey.Equals("editor"))
			{
				row.s((int)index.r("modifiedby"), TrimLookupValue(value));
			}
			else if (lowerKey.Equals("author"))
			{
				row.s((int)index.r("createdby"), TrimLookupValue(value));
				///Update Metadata
				Context.SetProperty("createdby", TrimLookupValue(value)); 
			}
			else if (lowerKey.Equals("_uiversionstring"))
			{
				///Override this value since SP returns n.n as float.
				row.s((int)index.r("version"), value);
			}
			else if (lowerKey.Equals("encodedabsurl"))
			{
				row.s((int)index.r("absurl"), value);
			}
			else if (lowerKey.Equals("_moderationstatus"))
			{
				if (value.Equals("0"))
				{
					row.s((int)index.r("moderationstatus"), "Approved");
				}
				else if (value.Equals("1"))
				{
					row.s((int)index.r("moderationstatus"), "Rejected");
				}
				else if (value.Equals("2"))
				{
					row.s((int)index.r("moderationstatus"), "Pending");
				}
			}
			return row;
		}
		
		/// <summary>
		/// Adds the additional columns to Index, and assigns them the next available values
		/// </summary>
		/// <param name="index">Index to get the next available int</param>
		private ColumnIndexMap AddExtraColumns(ColumnIndexMap index)
		{
			int c = index.e();
			///Add the Additional Columns we care about.
			if (!index.ContainsKey("modifiedby"))
				index.s("modifiedby", c++);
			if (!index.ContainsKey("createdby"))
				index.s("createdby", c++);
			if (!index.ContainsKey("version"))
				index.s("version", c++);
			if (!index.ContainsKey("absurl"))
				index.s("absurl", c++);
			if (!index.ContainsKey("moderationstatus"))
				index.s("moderationstatus", c++);
			return index;
		}
		/// <summary>
		///  Retrieves information about this command's usage.
		/// </summary>
		/// <remarks>
		///  This method is used for documentation purposes.
		/// </remarks>
		/// <returns>
		///  An MIROREL document describing the usage of the command.
		/// </returns>
		public string Describe()
		{
			/// Output the documentation.
			TextBuilder builder = new TextBuilder();
			builder.vQ("<mirorel:info                     desc='Executes a stored procedure.'>");
			builder.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
			builder.vQ("<output name='id'             desc='Id of the returned entity.' />");
			builder.vQ("<output name='*'              desc='Entities may be returned with many values.' />");
			builder.vQ("</mirorel:info>");
			string result = builder.ToString();
			return result;
		}
		public void OnRow(BuilderState c)
		{
			ResultRow row = ((IRowBuilder)c).O();
			PendingErrors.Add(row);
		}

		#region Globals
		/// <summary>
		/// Maximum rows to return
		/// </summary>
		private int maxRows = -1;
		private ColumnIndexMap columnNamesByKey = new ColumnIndexMap();
		private ColumnIndexMap dataTypesByKey = new ColumnIndexMap();
		internal bool ExpandRecurrence = false;
		internal bool IsSmallList = false;
		#endregion //Globals
	}
	internal sealed class RowCounter : TokenStoreBase
	{
		private int count;
		public RowCounter()
		{
			this.count = 0;
		}
		public int GetCount()
		{
			int c = this.count;
			return c;
		}
		public void Increment()
		{
			this.count++;
		}
		public void Reset()
		{
		}
	}
/// <summary>
	///  A service that updates an SPS list.
	/// </summary>
	internal class ListUpdateOperation : BatchOperation, IOperation, IResultHandler
	{
		internal static Char[] Separators;
		/// <summary>
		///  Runs the service.
		/// </summary>
		///  
		/// <param name='context'>
		///  The context of the service call.
		/// </param>
		
		public void Execute(RequestContext context)
		{
			///  Get information.
			  base.Initialize(context);
			///Get mix information constants
			String operationName = "spsUpdate";
			String itemId = "";
			String listName = context.GetVariable("table");
			if ((listName == null))
			{
				throw (ErrorMessages.CreateError("Update", "The list must be specified.", new object[0]));
			}
			///  Validate the query.
			bool handled = false;
			if ((!ValidateStatement(Query.GetStatement())))
			{
				throw (ErrorMessages.CreateError("SharePointException", "The {0} query is invalid. Error: {1}", new object[] { Query.GetOriginal(), validationError }));
			}
			///Run the statement as a batch where possible.
			handled = ExecuteBatch(operationName, this);
			EvdeFen.Sql.SqlTable table = Query.GetStatement().GetTable();
			///Update a single item when no batch was run.
			if ((!(handled)))
			{
				BuilderState item = context.CreateItem();
				///Get name of the table
				String internalTableName = null;
				try
				{
					foreach (EvdeFen.Sql.TableInfo tableInfo in Connection.GetTables(table.GetCatalog(), table.GetSchema(), null))
					{
						if ((tableInfo.GetTableName().ToLower().Equals(listName.ToLower())))
						{
							internalTableName = tableInfo.GetExtraInfo("internaltablename");
							break;
						}
					}
				}
				catch (Exception ex)
				{
					throw (ErrorMessages.CreateError("SharePoint Exception", ExceptionMessages.GetMessage(ex), new object[0]));
				}
				RequestData.PutValue("list", internalTableName);
				/// Get Column Names.
				String columnList = this.StateStore.a(this.Query.GetStatement()).ToLower();
				///Get all of the columns from the query.
				ItemCollection<string> queryColumns = StringHelper.Wf(StringHelper.G(columnList,","));
				try
				{
					EvdeFen.Sql.ColumnInfo[] columns = ColumnInfoProvider.n(Connection, table.GetCatalog(), table.GetSchema(), table.GetName());
					RequestData.Remove("name");
					RequestData.Remove("value");
					RequestData.Remove("format");
					foreach (EvdeFen.Sql.ColumnInfo column in columns)
					{
						string columnName = column.GetColumnName();
						if ((!column.GetIsReadonly()))
						{
							if ((context.GetVariable(columnName) != null))
							{
								RequestData.SetValue("name#", column.GetExtraInfo("internalcolumnname"));
								RequestData.SetValue("value#", context.GetVariable(columnName));
								RequestData.SetValue("format#", "" + column.GetDataType());
							}
							else if ((queryColumns.IndexOf(columnName.ToLower()) != -1)){
								RequestData.SetValue("name#", column.GetExtraInfo("internalcolumnname"));
								RequestData.SetValue("value#", "");
								RequestData.SetValue("format#", "" + column.GetDataType());
							}
						}
						else if ((column.GetIsKey() && (!columnName.Equals("FileRef"))))
						{
							if ((context.GetVariable(columnName) != null))
							{
								itemId = context.GetVariable(columnName);
								
							}
							else
							{
								throw (ErrorMessages.CreateError("Update", "Specify the {0} column  to update data in the {1} table.", new object[] { columnName, listName }));
							}
						}
					}
				}
				catch (Exception ex)
				{
					throw (ErrorMessages.CreateError("SharePoint Exception", ExceptionMessages.GetMessage(ex), new object[0]));
				}
				RequestData.PutValue("itemid", itemId);
				((BusItemCaller)context).CallWithInput(new UpdateListItem(), RequestData);
			}
			else
			{
				/// Emit the batch results.
				ProcessUpdateResponse(this.PendingErrors);
			}
			
		}
		#region PrepareAndValidate functions
		/// <summary>
		/// Qualifies the SQLStatement Query as being the respective type 
		/// (Update) and validates that the information provided in the
		/// Set statement is correct.
		/// 
		/// If anything is found incorrect, it returns false.
		/// </summary>
		/// <param name="statement">SQLStatement Query</param>
		/// <returns>Boolean</returns>
		private bool ValidateStatement(EvdeFen.Sql.SqlStatement statement)
		{
			validationError = null;
			if ((statement is EvdeFen.Sql.SqlUpdateStatement))
			{
				foreach (EvdeFen.Sql.SqlColumn col in statement.GetColumns())
				{
					if ((col is EvdeFen.Sql.SqlGeneralColumn))
					{
						EvdeFen.Sql.SqlExpression e = col.GetValueExpr();
						if ((e != null && !e.IsEvaluatable()))
						{
							validationError = MessageFormatter.r((LocalizableBase)ErrorMessages.Instance, "The value in set clause could not be evaluated.", new object[0]);
							return false;
						}
					}
					else
					{
						validationError = MessageFormatter.r((LocalizableBase)ErrorMessages.Instance, "The column in set clause MUST be the general column.", new object[0]);
						return false;
					}
				}
			}
			else
			{
				validationError = MessageFormatter.r((LocalizableBase)ErrorMessages.Instance, "The statement is not an UPDATE statement.", new object[0]);
				return false;
			}
			return true;
		}

		
		private string validationError = null;
		#endregion //PrepareAndValidate functions
		

		/// <summary>
		///  Retrieves information about this command's usage.
		/// </summary>
		/// <remarks>
		///  This method is used for documentation purposes.
		/// </remarks>
		/// <returns>
		///  An MIROREL document describing the usage of the command.
		/// </returns>
		public string Describe()
		{
			/// Output the documentation.
			TextBuilder builder = new TextBuilder();
			builder.vQ("<mirorel:info                     desc='Updates a SharePoint list.'>");
			builder.vQ("<input name='Id'              desc='The Id of the list item to be updated.' />");
			builder.vQ("<input name='*'               desc='Other columns that need to be updated.' />");
			builder.vQ("<output name='*'              desc='The Id and other results from the update.' />");
			builder.vQ("</mirorel:info>");
			string c = builder.ToString();
			return c;
		}
		
		public void OnRow(BuilderState s)
		{
			ResultRow row = ((IRowBuilder)s).O();
			PendingErrors.Add(row);
		}
	}
/// <summary>
	///  ListView Operations in SharePoint.
	/// </summary>
	internal class ListViewOperation : BatchOperation, IOperation, IResultHandler
	{
		/// <summary>
		/// Gets the service.
		/// </summary>
		/// <param name="operationName">operationname</param>
		/// <returns></returns>
		public static IOperation CreateOperation(string operationName)
		{
			IOperation ret = null;
			if (operationName.Equals("spsListViews"))
			{
				ret = new ListViews();
			}
			else if (operationName.Equals("spsAddView"))
			{
				ret = new AddViewActivity();
			}
			else if (operationName.Equals("spsUpdateView"))
			{
				ret = new UpdateView();
			}
			else if (operationName.Equals("spsDeleteView"))
			{
				ret = new DeleteViewActivity();
			}
			else {
				throw (new ConnectorException("operation", "The operation [" + operationName + "] has not been mapped."));
			}
			return ret;
		}


		/// <summary>
		///  Runs the service.
		/// </summary>
		///  
		/// <param name='context'>
		///  The context of the service call.
		/// </param>
		public void Execute(RequestContext context)
		{
			/// Get information.
			  base.Initialize(context);
			string operationName = context.GetVariable("operationname");
			//Adds the list to datalist.
			RequestData.PutValue("nextpage", RequestData.GetValue("rows@next"));
			if ((!StringHelper.IsNullOrEmpty(context.GetVariable("id"))))
			{
				string[] idParts = StringHelper.sZ(context.GetVariable("id"), "|");
				if ((idParts.Length != 2))
				{
					throw (ErrorMessages.CreateError("SharePoint Exception", "Invalid Id.", new object[0]));
				}
				RequestData.PutValue("list", idParts[0]);
				RequestData.PutValue("viewid", idParts[1]);
			}
			PendingErrors.Clear();
			((BusItemCaller)context).CallWithCallback(CreateOperation(operationName), RequestData, this);
			/// Max Rows
			if (((this.Query != null) && (this.Query.GetSelect() != null) && (this.Query.GetSelect().GetLimitExpr() != null) && (this.Query.GetSelect().GetLimitExpr().IsEvaluatable())))
			{
				maxRows = this.Query.GetSelect().GetLimit();
			}
			AddViewIds();
		}

		/// <summary>
		/// Emits the result of the query
		/// </summary>
		public void AddViewIds()
		{
			for (int i = 0; i < PendingErrors.F(); i++)
			{
				ResultRow view = (ResultRow)PendingErrors.vS(i);
				ResultRow result = ((IRowBuilder)Context.GetWorkItem()).O();
				result.rH(view.V());
				//
				// We need a unique key for this record if CheckHasId has been
				// enabled. The combination of the list and the view should be
				// sufficient.
				//
				Context.SetProperty("sps:id", view.m("list") + "|" + view.m("viewid"));
				Context.PushResult();
			}
		}
		


		/// <summary>
		///  Retrieves information about this command's usage.
		/// </summary>
		/// <remarks>
		///  This method is used for documentation purposes.
		/// </remarks>
		/// <returns>
		///  An MIROREL document describing the usage of the command.
		/// </returns>
		public string Describe()
		{
			/// Output the documentation.
			TextBuilder builder = new TextBuilder();
			builder.vQ("<mirorel:info                     desc='Executes a stored procedure.'>");
			builder.vQ("<input name='operationname'   desc='The name of the operation being executed.' required='true' />");
			builder.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
			builder.vQ("<output name='id'             desc='Id of the returned entity.' />");
			builder.vQ("<output name='*'              desc='Entities may be returned with many values.' />");
			builder.vQ("</mirorel:info>");
			string result = builder.ToString();
			return result;
		}
		public void OnRow(BuilderState c)
		{
			ResultRow row = ((IRowBuilder)c).O();
			PendingErrors.Add(row);
		}
		#region Global Variables
		private int maxRows = -1;
		#endregion //Global Variables
	}
	internal class SessionCookieSetter : BatchOperation, IResultHandler
	{
		public string CookieValue;
		public String Expires;
		private ObjectList2 results = new ObjectList2();
		public SessionCookieSetter()
		{
		}
		public void ApplySession(RequestContext context, BuilderState input)
		{
			this.Connection = (SharePointConnection2)context.GetContextProperty("connection");
			((BusItemCaller)context).CallWithCallback(new SharePointCookieActivity(), input, this);
			try
			{
				if (results.F() > 0)
				{
					ResultRow cookieRow = (ResultRow)results.vS(0);
					if (cookieRow.F("cookie") > 0)
					{
						this.CookieValue = cookieRow.m("cookie");
					}
					if (cookieRow.F("expires") > 0)
					{
						this.Expires = cookieRow.m("expires");
					}
					else
					{
						long minutes = (long)(System.TimeSpan.FromTicks(((System.DateTime)System.DateTime.UtcNow).AddDays(1).Ticks - ((System.DateTime)new System.DateTime(1970, 1, 1)).Ticks).TotalMinutes);
						this.Expires = minutes + "";
					}
				}
			}
			catch (Exception)
			{
				throw (ErrorMessages.CreateError("SharePoint Exception", "Connection set property failed.", new object[0]));
			}
			results.Clear();
		}
		public void OnRow(BuilderState c)
		{
			ResultRow row = ((IRowBuilder)c).O();
			results.Add(row);
		}
		
	}
	internal class TermStoreLookup : BatchOperation, IOperation, IResultHandler
	{
		/// <summary>
		///  Runs the service.
		/// </summary>
		///  
		/// <param name='context'>
		///  The context of the service call.
		/// </param>
		public void Execute(RequestContext context)
		{
			/// Get information.
			  base.Initialize(context);
			///Get the name of the column.
			string columnName = context.GetVariable("columnname");
			PendingErrors.Clear();
			((BusItemCaller)context).CallWithCallback(new ListColumnsAction(), RequestData, this);
			String termStoreId = "";
			String termSetId = "";
			String anchorId = "";
			int i;

			for (i = 0; i < PendingErrors.F(); i++)
			{
				ResultRow column = (ResultRow)PendingErrors.vS(i);
				if ((column.m("sps:name").ToLower().Equals(columnName.ToLower())))
				{
					if ((!StringHelper.IsNullOrEmpty(column.m("sps:termstoreid"))))
					{
						termStoreId = column.m("sps:termstoreid");
					}
					if ((!StringHelper.IsNullOrEmpty(column.m("sps:termsetid"))))
					{
						termSetId = column.m("sps:termsetid");
					}
					if ((!StringHelper.IsNullOrEmpty(column.m("sps:anchorid"))))
					{
						anchorId = column.m("sps:anchorid");
					}
					break;
				}

			}

			if ((!StringHelper.IsNullOrEmpty(termStoreId) && !StringHelper.IsNullOrEmpty(termSetId)))
			{
				///Add the list to datalist.
				RequestData.PutValue("termstoreid", termStoreId);
				RequestData.PutValue("termsetid", termSetId);

				if ((anchorId.IndexOf("0000") == -1 && anchorId.IndexOf("0-0") == -1))
				{
					RequestData.PutValue("termid", anchorId);
				}
				RequestData.PutValue("lcid", context.GetVariable("localeid"));
				PendingErrors.Clear();
				((BusItemCaller)context).CallWithCallback(new GetTermSetsActivity(), RequestData, this);
				this.RemoveEmptyTerms();
			}
			
		}
		public void RemoveEmptyTerms()
		{		
			for (int i = 0; i < PendingErrors.F(); i++)
			{
				ResultRow term = (ResultRow)PendingErrors.vS(i);
				if ((StringHelper.IsNullOrEmpty(term.m(""))))
					continue;
				ResultRow result = ((IRowBuilder)Context.GetWorkItem()).O();
				result.rH(term.V());
				Context.PushResult();
			}
		}
		/// <summary>
		///  Retrieves information about this command's usage.
		/// </summary>
		/// <remarks>
		///  This method is used for documentation purposes.
		/// </remarks>
		/// <returns>
		///  An empty string.
		/// </returns>
		public string Describe()
		{
			string result = "";

			return result;
		}
		public void OnRow(BuilderState c)
		{
			ResultRow row = ((IRowBuilder)c).O();
			PendingErrors.Add(row);
		}

	}
	/// <summary>
	///  Role Assignment Operations in SharePoint.
	/// </summary>
	internal class RoleAssignmentOperation : BatchOperation, IOperation
    {
		/// <summary>
		///  Retrieves information about this command's usage.
		/// </summary>
		/// <remarks>
		///  This method is used for documentation purposes.
		/// </remarks>
		/// <returns>
		///  Always null.
		/// </returns>
		public string Describe()
		{
            return null;
		}
		

		/// <summary>
		///  Runs the service.
		/// </summary>
		///  
		/// <param name='context'>
		///  The context of the service call.
		/// </param>
		public void Execute(RequestContext context)
		{
            ResultCollector assignments = new ResultCollector();
            // Get information.
            base.Initialize(context);
            string objectName = context.GetVariable("ObjectName");
            if (StringHelper.IsNullOrEmpty(objectName))
            {
                throw (ErrorMessages.CreateError("SharePoint Exception", "The ObjectName must be specified.", new object[0]));
            }
            RequestData.PutValue("listName", objectName);
            //List all users or groups with unique role assignments
            ((BusItemCaller)context).CallWithCallback(new ListPermissionsActivity(), RequestData, assignments);

            for (int i = 0; i < assignments.Items.r(); i++)
            {
                ///
                /// Get member display name and login name.
                ///
                BuilderState assignment = assignments.Items.K(i);
                RoleMemberReader reader = new RoleMemberReader();
                if (!StringHelper.IsNullOrEmpty(assignment.GetValue("MemberDeferred")))
                {
                    RequestData.PutValue("MemberDeferred", assignment.GetValue("MemberDeferred"));
                    ((BusItemCaller)context).CallWithCallback(new GetRoleAssignmentMemberActivity(), RequestData, reader);
                    reader.RequireSingleMember();
                    ///
                    /// Get role list of the member.
                    ///
                    RequestData.PutValue("roledefinitionbindingsdeferred", assignment.GetValue("roledefinitionbindingsdeferred"));
                    ((BusItemCaller)context).CallWithCallback(new GetRoleDefinitionBindings(), RequestData, reader);
                    reader.CollectMembers();
                }
                else
                {
                    throw (ErrorMessages.CreateError("SharePoint Exception", "The member URI of the Role Assignment does not find.", new object[0]));
                }
                ///
                /// Member ID
                ///
                context.SetProperty("MemberID", (reader.Member.m("id")));
                ///
                /// Role List
                ///
                context.SetProperty("Mask", reader.GetPermissionMask());
                bool isUser = StringHelper.EqualsIgnoreCase(reader.Member.m("type"), "sp.user");
                context.SetProperty("MemberIsUser", isUser + "");
                context.SetProperty("MemberGlobal", !isUser + "");
                ///
                /// If User, Login Name
                ///
                context.SetProperty("RoleName", (reader.Member.m("loginname")));
                context.PushResult();
            }
        }

        private sealed class ResultCollector : IResultHandler
        {
            public void OnRow(BuilderState c)
            {
                Items.Add(c);
            }
            public ItemCollection<BuilderState> Items = new ItemCollection<BuilderState>();
        }
        private sealed class RoleMemberReader : IResultHandler
        {
            public ResultRow Member;

            public void OnRow(BuilderState c)
            {
                pending.Add(c);
            }
            public void RequireSingleMember()
            {
                if ((pending.F() != 1))
                {
                    throw (ErrorMessages.CreateError("SharePoint Exception", "The member of the Role Assignment does not find.", new object[0]));
                }
                Member = ((IRowBuilder)pending.vS(0)).O();
                pending.Clear();
            }
            public void CollectMembers()
            {
                foreach (Object binding in pending)
                {
                    bindings.Add(binding);
                }
                pending.Clear();
            }
            public string GetPermissionMask()
            {
                long mask = 0;
                foreach (Object binding in bindings)
                {
                    BuilderState row = (BuilderState)binding;
                    mask = mask | StringHelper.sU(row.GetValue("PermissionLow"), 0L);
                }
                long value = mask;
                string result = "" + value;
                return result;
            }
            private ObjectList2 bindings = new ObjectList2();
            private ObjectList2 pending = new ObjectList2();
        }
    }
}
