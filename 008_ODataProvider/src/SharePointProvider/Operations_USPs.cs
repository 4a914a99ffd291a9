/*
 * Implements SharePoint "stored procedure" handlers that build a request row from procedure
 * inputs, list metadata and a parsed SQL statement. Each handler passes that row, with itself as
 * the INodeSink, to IOperationRunner, then walks the records its Accept method stored in
 * batchResults. The usual order is Initialize, fill requestRow, clear batchResults, run the
 * operation, then call a Process or Return method. Paging is carried between calls through the
 * rows@next value, and a SQL LIMIT caps how many rows are produced. ConnectionCookieSetter breaks
 * the pattern and keeps its results in public fields.
 */
using System;

using EvdeFen.Sql;

namespace SharePointProvider
{
	//USP with parameters apart from connection
	internal class ProcedureExecutor : ListOperationBase, IActionHandler, INodeSink
	{
		/// <summary>
		/// Row cap taken from the SQL LIMIT after the operation has run. The value -1 means no
		/// LIMIT was parsed. ReturnPagedRows compares paging marker counts against it.
		/// </summary>
		private int rows_returned = -1;

		/// <summary>
		/// Resolves the operationname input to a new operation instance by exact, case-sensitive
		/// string comparison, so each call builds a fresh object. A name not listed raises
		/// DataException naming the operation, so a new operation needs its own branch here. A null
		/// name fails on the first Equals call with NullReferenceException.
		/// </summary>
		public static IActionHandler MapOperation(string Namespace)
		{
			IActionHandler key = null;

			if (Namespace.Equals("spsListDocuments"))
			{
				key = new ListDocumentsOperation();
			}    
			else if (Namespace.Equals("spsListItems"))
			{
				key = new ListItemsOperation();
			}    
			else if (Namespace.Equals("spsAddFolder"))
			{
				key = new AddFolderAction();
			}    
			else if (Namespace.Equals("spsDescribeList"))
			{
				key = new DescribeListOperation();
			}    
			else if (Namespace.Equals("spsListLists"))
			{
				// spsListLists is served by ListItemQuery; the name must match exactly as written.
				key = new ListItemQuery();
			}    
			else if (Namespace.Equals("spsListRoles"))
			{
				key = new ListRolesOperation();
			}    
			else if (Namespace.Equals("spsAddRoles"))
			{
				key = new AddRoleAction();
			}    
			else if (Namespace.Equals("spsUpdateRole"))
			{
				key = new UpdateRoleOperation();
			}    
			else if (Namespace.Equals("spsDeleteRole"))
			{
				key = new DeleteRoleOperation();
			}    
			else if (Namespace.Equals("spsUpdateItem"))
			{
				key = new UpdateAction();
			}    
			else if (Namespace.Equals("spsUploadDocument"))
			{
				key = new UploadDocumentOperation();
			}    
			else if (Namespace.Equals("spsDownloadDocument"))
			{
				key = new DownloadDocumentOperation();
			}    
			else if (Namespace.Equals("spsCheckInDocument"))
			{
				key = new CheckInDocumentOperation();
			}    
			else if (Namespace.Equals("spsCheckOutDocument"))
			{
				key = new CheckOutDocumentOperation();
			}    
			else if (Namespace.Equals("spsCopyDocument"))
			{
				key = new CopyDocumentOperation();
			}    
			else if (Namespace.Equals("spsDeleteDocument"))
			{
				key = new DeleteDocumentOperation();
			}    
			else if (Namespace.Equals("spsListUsers"))
			{
				key = new ListUsersOperation();
			}    
			else if (Namespace.Equals("spsAddUsersToGroup"))
			{
				key = new AddUsersToGroupAction();
			}    
			else if (Namespace.Equals("spsAddUsersToRole"))
			{
				key = new AddUsersToRoleOperation();
			}    
			else if (Namespace.Equals("spsUpdateUser"))
			{
				key = new UpdateUserOperation();
			}    
			else if (Namespace.Equals("spsDeleteUser"))
			{
				key = new DeleteUserOperation();
			}    
			else if (Namespace.Equals("spsDeleteUserFromGroup"))
			{
				key = new DeleteUserFromGroupOperation();
			}    
			else if (Namespace.Equals("spsDeleteUserFromRole"))
			{
				key = new DeleteUserFromRoleOperation();
			}    
			else if (Namespace.Equals("spsAddAttachment"))
			{
				key = new AddAttachmentAction();
			}    
			else if (Namespace.Equals("spsListAttachments"))
			{
				key = new ListAttachmentsOperation();
			}    
			else if (Namespace.Equals("spsDeleteAttachment"))
			{
				key = new DeleteAttachmentOperation();
			}    
			else if (Namespace.Equals("spsDiscardCheckOutDocument"))
			{
				key = new DiscardCheckOutOperation();
			}    
			else if (Namespace.Equals("spsListVersions"))
			{
				key = new ListVersionsOperation();
			}    
			else if (Namespace.Equals("spsGetOnlineCookie"))
			{
				key = new GetOnlineCookieOperation();
			}    
			else if (Namespace.Equals("spsListGroups"))
			{
				key = new ListGroupsOperation();
			}    
			else if (Namespace.Equals("spsAddGroups"))
			{
				key = new AddGroupAction();
			}
			else if (Namespace.Equals("spsUpdateGroup"))
			{
				key = new UpdateGroupOperation();
			}
			else if (Namespace.Equals("spsDeleteGroup"))
			{
				key = new DeleteGroupOperation();
			}
			else if (Namespace.Equals("spsDownloadAttachment"))
			{
				key = new DownloadAttachmentOperation();
			}
			else if (Namespace.Equals("spsListSubSites"))
			{
				key = new ListSubSitesOperation();
			}
			else if (Namespace.Equals("spsAddList"))
			{
				key = new CreateListAction();
			}
			else
			{
				// Execute calls MapOperation only after requestRow has been filled, but before
				// anything runs, so an unknown name ends the call with nothing executed.
				throw new DataException("operation", "The operation [" + Namespace + "] has not been mapped.");
			}

			return key;
		}

		/// <summary>
		/// Normalises the library input against list metadata and adds the list's internal name. It
		/// then forwards the paging marker, runs the mapped operation, reads the LIMIT and passes
		/// the collected records to ReturnPagedRows. Initialize is called before connection,
		/// requestRow and sqlParser are touched.
		/// </summary>
		public void Execute(ActionContext procedure)
		{
			Initialize(procedure);

            // A missing library input becomes an empty string, which skips the whole library block
            // below.
            string library = (procedure.BQ("library") == null) ? "" : procedure.BQ("library");

			string parentFolder = "";

            // The input is split at the first slash only when that slash is neither the first nor
            // the last character. For example, 'Docs/A/B' gives library 'Docs' and parentFolder
            // 'A/B', while '/Docs' and 'Docs/' stay whole with no parent folder.
            if (library.IndexOf("/") > 0 && library.IndexOf("/") < library.Length - 1)
            {
                parentFolder = library.Substring(library.IndexOf("/") + 1);
                library = library.Substring(0, library.IndexOf("/"));
            }

			if (!String.IsNullOrEmpty(library))
			{
				try
				{
					// List metadata is fetched for every call that names a library, and fetched
					// again below if a list is named. Any failure is rewrapped as a SharePoint
					// Exception.
					MetadataTable dt = new MetadataTable(this.connection.GetTables(null, null));	

					// The name is looked up in lower case. Only libraries whose basetemplate is
					// DocumentLibrary and that have a non-empty default view URL get their name
					// rewritten.
					if(dt.e(library.ToLower()))
					{
						//Change values when not using subfolders
						if("DocumentLibrary".Equals(dt.EU(library, "basetemplate")) && !String.IsNullOrEmpty(dt.EU(library, "defaultviewurl")))
						{
							string defaultviewurl = (string)dt.EU(library, "defaultviewurl");

							// Only a view URL containing '/Forms/' after its first character is
							// used. StringHelper.k gets the URL, 1 and the index of '/Forms'. If
							// its result contains a slash and does not end in one, only the part
							// after the last slash is kept, so 'sites/team/Shared Documents' would
							// become 'Shared Documents'.
							if(defaultviewurl.IndexOf("/Forms/") > 0)
							{
								library = StringHelper.k(defaultviewurl, 1, defaultviewurl.IndexOf("/Forms"));
                                if (library.IndexOf("/") > -1 && !library.EndsWith("/"))
                                {
                                    library = library.Substring(library.LastIndexOf("/") + 1);
                                }
								// A folder path split off earlier is re-appended, so for
								// 'Docs/A/B' the derived library name is followed by '/A/B'.
								if(parentFolder.Length > 0)
								{
									library = library + "/" + parentFolder;
								}
								// The rewritten library reaches requestRow only on this path;
								// other inputs leave the library entry as it was.
								this.requestRow.AddEntry("library", library);
							}
						}
					}
				}
				catch(Exception ex)
				{
					throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(ex));
				}
			}

			string list = procedure.BQ("list");			
			
			if(!String.IsNullOrEmpty(list))
			{
				// The table entry keeps the name as given. The list entry is added only when the
				// lower-cased name is found in the metadata, and it uses that entry's
				// internaltablename.
				this.requestRow.AddEntry("table", list);
				try
				{
					MetadataTable dt = new MetadataTable(this.connection.GetTables(null, null));	
					
					if(dt.e(list.ToLower()))
					{
						this.requestRow.AddEntry("list", dt.EU(list.ToLower(), "internaltablename"));
					}
				}
				catch(Exception ex)
				{
					throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(ex));
				}
			}

			string statement = procedure.BQ("operationname");			
			
			// The incoming rows@next marker is forwarded as nextpage. ReturnPagedRows later writes
			// each record's nextpage back as rows@next, completing the round trip between calls.
			this.requestRow.AddEntry("nextpage", this.requestRow.FindText("rows@next"));
			
			// batchResults is cleared so only records stored by Accept during this run are walked.
			// MapOperation is evaluated before the run.
			this.batchResults.Clear();
			((IOperationRunner)procedure).p(MapOperation(statement), this.requestRow, this);	

			// The LIMIT is read after the operation has run. Each step is null-checked, so a
			// missing parser, select or LIMIT leaves rows_returned at -1.
			if(sqlParser != null && sqlParser.GetSelect() != null && sqlParser.GetSelect().GetLimitExpr() != null)
			{
                rows_returned = sqlParser.GetSelect().GetLimit();
			} 
		
			ReturnPagedRows();
		} 

		/// <summary>
		/// Walks batchResults in order. For each record it passes results.G() to L on a new output
		/// record from operationContext.Bg(), sets rows@next from the record's nextpage, then calls
		/// operationContext.Bt.
		/// </summary>
		public void ReturnPagedRows()
		{
			int i = 0;
			while(i < this.batchResults.Count)
			{
				DataRecord results = (DataRecord) this.batchResults[i];				

				DataRecord rec = ((IResponseWrapper)this.operationContext.Bg()).P();			
				
				rec.L(results.G());

                if ( !String.IsNullOrEmpty(results.s("nextpage")))
                {
                    // A record's nextpage is checked only when it is non-empty, and only a result
                    // of exactly two parts from mJ on a newline is compared with the LIMIT.
                    string[] marker = StringUtil.mJ(results.s("nextpage"), "\n");
                    if (marker.Length == 2)
                    {
                        int cur_marker = StringUtil.kQ(marker[1]);
                        // Example: with LIMIT 50 and a second part for which kQ gives 50, the
                        // record is passed to Bt and the loop breaks before rows@next is set. No
                        // further page marker reaches the caller.
                        if (cur_marker == rows_returned)
                        {
                            operationContext.Bt();
                            break;
                        }
                    }
                }

                operationContext.Kx("rows@next", results.s("nextpage"));

				operationContext.Bt();

				i++;
			} 
		} 
  
        /// <summary>
        /// Returns fixed mirorel:info text in which operationname is the one required input and any
        /// other input or output name is allowed.
        /// </summary>
        public string BuildDescription()
        {
            TextBuffer o = new TextBuffer();

            o.fV("<mirorel:info                     desc='Executes a stored procedure.'>");
            o.fV("<input name='operationname'   desc='The name of the operation being executed.' required='true' />");
            o.fV("<input name='*'               desc='Inputs may vary for various operations.' />");
            o.fV("<output name='id'             desc='Id of the returned entity.' />");
            o.fV("<output name='*'              desc='Entities may be returned with many values.' />");
            o.fV("</mirorel:info>");
            
            return o.ToString();
        }
 
		/// <summary>
		/// Unwraps the node through IResponseWrapper and keeps the record for ReturnPagedRows. The
		/// explicit cast throws InvalidCastException for nodes that do not implement
		/// IResponseWrapper.
		/// </summary>
		public void Accept(IDataNode2 d)
		{
			DataRecord result = ((IResponseWrapper)d).P();

			this.batchResults.Add(result);
		} 
	}



	//USP for SELECT statements with no specialized USP
	internal class ListQueryExecutor : ListOperationBase, IActionHandler, INodeSink
	{ 
		/// <summary>
		/// Row cap from the SQL LIMIT. The value -1 switches off every limit check in Execute and
		/// ProcessRows.
		/// </summary>
		private int rows_returned = -1;
        /// <summary>
        /// Keyed by lower-cased internal column name. Each value is a ValueList of the column names
        /// sharing that internal name, index-aligned with the matching type list in fieldTypeMap.
        /// </summary>
        private ValueMap CaseSensitiveFieldMap = new ValueMap();
        private ValueMap fieldTypeMap = new ValueMap();

        /// <summary>
        /// Set in Execute for lists whose basetemplate is Events. ProcessRows then writes no
        /// rows@next and raises an error when a page fills up.
        /// </summary>
        internal bool expandRecurrence = false;

        /// <summary>
        /// Rows produced so far across all pages of one query. Because it is ThreadStatic, it is
        /// shared by every instance on the same thread and outlives this object. That is why
        /// Execute resets it only when no rows@next marker arrives, which is the first page.
        /// </summary>
        [ThreadStatic]
        private static int b_rows_processed;

		/// <summary>
		/// Builds a list item query from the parsed SELECT and adds the filter and fields entries.
		/// Before that it resolves the list's internal name and template, an id, the paging marker,
		/// the LIMIT and the column maps. It then runs ListItemsOperation and hands the records to
		/// ProcessRows. ProcessRows relies on the maps filled here, so this order must stay.
		/// </summary>
		public void Execute(ActionContext procedure)
		{
			Initialize(procedure);

            SqlTable sr = sqlParser.GetStatement().GetTable();

			this.requestRow.AddEntry("tablename", procedure.BQ("table"));

            bool externalList = false;

			try
			{
				string NameKey = procedure.BQ("table");
                MetadataTable dt = connection.FindTables(sr.GetCatalog(), sr.GetSchema(), NameKey);

				// The metadata lookup uses the table name as given. When the name is unknown, no
				// template is checked and the fallback below supplies the list name.
				if(dt.e(NameKey))
				{
					this.requestRow.AddEntry("list", dt.EU(procedure.BQ("table"), "internaltablename"));
					this.requestRow.AddEntry("query:table", dt.EU(procedure.BQ("table"), "internaltablename"));

					//Mark tables with EventPost recurrences as expanded.
					string basetemplate = dt.EU(procedure.BQ("table"), "basetemplate");
					// Events lists request expanded recurrences, which changes how ProcessRows
					// handles paging. An ExternalList is only remembered, for the first-page
					// marker below.
					if(basetemplate.Equals("Events"))
					{
						this.requestRow.AddEntry("expandrecurrence", "True");
                        expandRecurrence = true;
					}
                    else if (basetemplate.Equals("ExternalList"))
                    {
                        externalList = true;
                    }
				}
                
			}
			catch(Exception ex)
			{
				throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(ex));
			}

			// If the metadata gave no internal name, the Table input itself is used for both list
			// and query:table.
			if(String.IsNullOrEmpty(this.requestRow.FindText("list")))
			{
				this.requestRow.AddEntry("list", procedure.BQ("Table"));
				this.requestRow.AddEntry("query:table", procedure.BQ("Table"));
			}
			
			if(!String.IsNullOrEmpty(procedure.BQ("id")))
			{
				this.requestRow.AddEntry("rec:id", procedure.BQ("id"));
			}

			if(sqlParser != null && sqlParser.GetSelect().GetLimitExpr() != null)
			{
                rows_returned = sqlParser.GetSelect().GetLimit();
			} 

			// A rows@next marker means a follow-up page: it is forwarded as itemmarker and the
			// running row count is kept. Without one, this is the first page, so the count
			// restarts at zero and an external list gets the Paged=TRUE marker.
			if(!String.IsNullOrEmpty(this.requestRow.FindText("rows@next")))
			{
				this.requestRow.AddEntry("itemmarker", this.requestRow.FindText("rows@next"));
			}
			else
			{
                if (externalList)
                {
                    this.requestRow.AddEntry("itemmarker", "Paged=TRUE");
                }

                b_rows_processed = 0;
			}

            // When earlier pages have already reached the LIMIT, the call returns before any
            // request is made, so no rows are produced. For example, LIMIT 100 with 100 rows
            // already counted stops here.
            if (rows_returned > -1 && b_rows_processed >= rows_returned)
            {
                return;
            }

			try
			{
				// Every column is registered under its lower-cased output name. Two columns
				// sharing an internal name, such as 'Owner' and an id variant, land in the same
				// entry, so one returned value later fills several output columns.
				ColumnInfo[] columns = SettingsParser.b(connection, sr.GetCatalog(), sr.GetSchema(), sr.GetName());
				foreach (ColumnInfo ci in columns)
				{

                    string outputColumnName = StringUtil.z(ci.GetExtraInfo("internalcolumnname"), ci.GetColumnName());
                    if (this.CaseSensitiveFieldMap.ContainsKey(outputColumnName.ToLower()))
                    {
                        ValueList names = (ValueList)CaseSensitiveFieldMap[outputColumnName.ToLower()];
                        ValueList types = (ValueList)fieldTypeMap[outputColumnName.ToLower()];
                        names.Add(ci.GetColumnName());
                        types.Add(ci.GetExtraInfo("DataSourceDataType"));
                    }
                    else
                    {
                        ValueList names = new ValueList();
                        ValueList types = new ValueList();
                        names.Add(ci.GetColumnName());
                        types.Add(ci.GetExtraInfo("DataSourceDataType"));
                        this.CaseSensitiveFieldMap.W(outputColumnName.ToLower(), names);
                        this.fieldTypeMap.W(outputColumnName.ToLower(), types);
                    }


					// One internalname# entry is added per column, including repeats of the same
					// internal name.
					this.requestRow.AddEntry("internalname#", outputColumnName);
				}
			}
			catch(Exception ex)
			{
				throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(ex));
			}

			try
			{
				// The filter builder sees the columns of the resolved table name, while the maps
				// above use the name exactly as it appears in the statement.
				ColumnSet ciQuery = new ColumnSet(SettingsParser.b(connection, sr.GetCatalog(), sr.GetSchema(), sqlParser.GetStatement().GetResolvedTableName( sr.GetName() ) ));

                // The IgnoreViewFilter connection property is passed to both QueryFilterBuilder
                // calls.
                bool re_orderby = StringUtil.W(connection.GetConnectionProperty("IgnoreViewFilter"), false);

				// An explicit CAMLQuery input takes precedence over the filter built from the
				// parsed SELECT. SPSelectColumns below follows the same rule for fields.
				if(!String.IsNullOrEmpty(procedure.BQ("CAMLQuery")))
				{						
					this.requestRow.AddEntry("filter", procedure.BQ("CAMLQuery"));
				} 
				else
				{
					this.requestRow.AddEntry("filter",
						QueryFilterBuilder.Y("CAMLQuery", 
								sqlParser.GetSelect(), 
								ciQuery,
								this.requestRow.FindText("edition"),
                            re_orderby));
				} 
				
				if(!String.IsNullOrEmpty(procedure.BQ("SPSelectColumns")))
				{
					this.requestRow.AddEntry("fields", procedure.BQ("SPSelectColumns"));
				} 
				else
				{
					this.requestRow.AddEntry("fields",
						QueryFilterBuilder.Y("SPSelectColumns", 
								sqlParser.GetSelect(), 
								ciQuery,		
								this.requestRow.FindText("edition"),
                            re_orderby));
				} 

			}
			catch(Exception ex)
			{
				throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(ex));
			}

			if(!String.IsNullOrEmpty(procedure.BQ("QueryOptions")))
			{				
				this.requestRow.AddEntry("queryoptions", procedure.BQ("QueryOptions"));
			} 
			
			// maxresults is set only when a pagesize property exists, and it is reduced so the
			// last page does not pass the LIMIT. Example: LIMIT 250 with 200 rows already counted
			// and pagesize 100 gives 200 + 100 > 250, so maxresults becomes 50.
			if (!String.IsNullOrEmpty(connection.GetConnectionProperty("pagesize")))
			{	
                int sp_config_pagesize = StringUtil.b(connection.GetConnectionProperty("pagesize"), -1);

                if (rows_returned > -1 && b_rows_processed + sp_config_pagesize > rows_returned)
                {
                    sp_config_pagesize = rows_returned - b_rows_processed;
                }

                this.requestRow.AddEntry("maxresults", sp_config_pagesize + "");
			}

            // Only ListItemsOperation is run here. batchResults is cleared first so ProcessRows
            // sees just this page's records.
            this.batchResults.Clear();
            ((IOperationRunner)procedure).p(new ListItemsOperation(), this.requestRow, this);

            ProcessRows();
		}
		
		/// <summary>
		/// Produces one output row per collected record. Each entry from results.e("") is passed
		/// through StringHelper.O and, when it matches a registered internal name, its raw value is
		/// written to every column mapped to it, converted by that column's type.
		/// SetCommonProperties then adds alias columns. The paging marker and counters are updated
		/// before operationContext.Bt is called.
		/// </summary>
		public void ProcessRows()
		{
			// Default page size, used only by the recurrence check below; the pagesize connection
			// property replaces it when set.
			int batch_size = 1000;
			bool stopProcessing = false;
            bool createMultiLookupIdColumns = StringUtil.W(connection.GetConnectionProperty("createmultilookupidcolumns"), true);
            bool createIdColumns = StringUtil.W(connection.GetConnectionProperty("createidcolumns"), true);

			if(!String.IsNullOrEmpty(connection.GetConnectionProperty("pagesize")))
			{
				batch_size = StringUtil.kQ(connection.GetConnectionProperty("pagesize"));
			}

			int rows_processed = 0;
			int i = 0; 
			while(i < this.batchResults.Count && !stopProcessing)
			{
				DataRecord results = (DataRecord) this.batchResults[i];

				ValueList records = results.e("");
				int k = 0;
				while(k < records.e())
				{
					String cell_key = (String)records.a(k);
                    cell_key = StringHelper.O(cell_key, 4);
                    if (this.CaseSensitiveFieldMap.ContainsKey(cell_key))
                    {
                        ValueList names = (ValueList)this.CaseSensitiveFieldMap[cell_key];
                        ValueList types = (ValueList)this.fieldTypeMap[cell_key];
                        string raw_value = results.s(cell_key);

                        // Names and types are index-aligned, so j selects one mapped column and
                        // its type, and the type is compared in lower case.
                        for (int j = 0; j < types.e(); j++)
                        {
                            string _n = (string)names.s(j);
                            string _v = (string)types.s(j);
                            string outputColumnName = StringUtil.kZ(_n);
                            string cell_value = raw_value;
                            _v = _v.ToLower();

                            // Calculated and computed values lose their type prefixes, so
                            // 'float;#3.5' becomes '3.5'. A value starting with 'error;#' ends the
                            // loop for this key, so neither this column nor the rest of its mapped
                            // columns are written.
                            if ((_v.StartsWith("calculated") || _v.StartsWith("computed")))
                            {
                                cell_value = cell_value.Replace("datetime;#", "");
                                cell_value = cell_value.Replace("boolean;#", "");
                                cell_value = cell_value.Replace("float;#", "");
                                cell_value = cell_value.Replace("string;#", "");

                                if (cell_value.StartsWith("error;#"))
                                {
                                    break;
                                }

                            }
                            else if ((createIdColumns && createMultiLookupIdColumns && _v.Equals("lookupmulti")) || _v.Equals("lookup") || _v.Equals("user") || _v.Equals("taxonomyfieldtype"))
                            {
                                if (cell_value.IndexOf(";#") > 0)
                                {
                                    cell_value = cell_value.Substring(cell_value.IndexOf(";#") + 2);
                                }

                            }
                            else if (createIdColumns && (_v.Equals("user_id") || _v.Equals("lookup_id") || _v.Equals("taxonomyfieldtype_id") || _v.Equals("lookupmulti_id")))
                            {
                                if (cell_value.IndexOf(";#") > 0)
                                {
                                    cell_value = StringHelper.k(cell_value, 0, cell_value.IndexOf(";#"));
                                }
                                else
                                {
                                    cell_value = null;
                                }
                            }


                            // Each mapped column is written with its own converted value, and the
                            // alias columns are derived from that same text.
                            this.operationContext.Kx(outputColumnName, cell_value);
                            SetCommonProperties(outputColumnName, cell_value);
                        }
                    }

					k++;
				} 

				//Reached designated limit, if any
				if(rows_returned > -1 && b_rows_processed >= rows_returned)
				{
					stopProcessing = true;
				} 

				if(!stopProcessing)
				{
                    // Expanded recurrences return no paging marker. Instead, when the record count
                    // reaches batch_size without meeting the LIMIT, an error is raised. Example:
                    // with pagesize 100 and no LIMIT, the 100th record (rows_processed 99) gives
                    // batch_size == 100 and throws.
                    if (!expandRecurrence)
                    {
                        this.operationContext.Kx("rows@next", results.s("itemmarker"));
                    }
                    else if ((rows_returned <= 0 || (rows_returned > 0 && (rows_processed + 1) < rows_returned)) && batch_size == (rows_processed + 1))
                    {
                        throw SharePointErrorFactory.D("SharePoint Exception", "There may be additional results to return that were missed by the query. Specify a higher page size to get all results.");
                    }
				} 

				// b_rows_processed counts across pages, while rows_processed counts this call
				// only. Both rise for every record that gets this far.
				b_rows_processed++;

                operationContext.Bt();
				rows_processed++; 

				i++;
			} 
		}

        /// <summary>
        /// Adds alias columns for a few internal names, compared case-insensitively. Editor and
        /// author go through StripLookupId into modifiedby and createdby, _uiversionstring becomes
        /// version, and encodedabsurl becomes absurl. Moderation codes 0, 1 and 2 become Approved,
        /// Rejected and Pending. Any other code, and every other column, adds nothing.
        /// </summary>
        void SetCommonProperties(string columnName, string value)
        {
            string name = columnName.ToLower();

            if (name.Equals("editor"))
            {
                operationContext.Kx("modifiedby", this.StripLookupId(value));
            }
            else if (name.Equals("author")) {

                operationContext.Kx("createdby", this.StripLookupId(value));
            }
            else if (name.Equals("_uiversionstring"))
            {
                operationContext.Kx("version", value);
            }
            else if (name.Equals("encodedabsurl"))
            {
                operationContext.Kx("absurl", value);
            }
            else if (name.Equals("_moderationstatus"))
            {
                if (value.Equals("0"))
                {
                    operationContext.Kx("moderationstatus", "Approved");
                }
                else if (value.Equals("1"))
                {
                    operationContext.Kx("moderationstatus", "Rejected");
                }
                else if (value.Equals("2"))
                {
                    operationContext.Kx("moderationstatus", "Pending");
                }
            }

        }
 
 
        /// <summary>
        /// Fixed description text; unlike ProcedureExecutor it marks no input as required.
        /// </summary>
        public string BuildDescription()
        {
            TextBuffer o = new TextBuffer();

            o.fV("<mirorel:info                     desc='Executes a stored procedure.'>");
            o.fV("<input name='*'               desc='Inputs may vary for various operations.' />");
            o.fV("<output name='id'             desc='Id of the returned entity.' />");
            o.fV("<output name='*'              desc='Entities may be returned with many values.' />");
            o.fV("</mirorel:info>");
            
            return o.ToString();
        }
 
		/// <summary>
		/// Stores each unwrapped record in batchResults for ProcessRows; the node must implement
		/// IResponseWrapper.
		/// </summary>
		public void Accept(IDataNode2 d)
		{
			DataRecord result = ((IResponseWrapper)d).P();

			this.batchResults.Add(result);
		} 
	}



	/// <summary>
	/// Updates list items either through ExecuteBatch or, for one item, by building name#, value#
	/// and format# entries from the inputs and passing them with the item id to UpdateAction.
	/// </summary>
	class ListItemUpdater : ListOperationBase, IActionHandler, INodeSink
	{
		/// <summary>
		/// The table input is required. ExecuteBatch is tried first with the spsUpdate namespace
		/// and this handler. Only when it returns false is a single item updated from the current
		/// inputs; a true result sends batchResults to ProcessBatchResults instead.
		/// </summary>
		public void Execute(ActionContext procedure)
		{
			Initialize(procedure);

			string ns = "spsUpdate";
			string id = "";

			string table = procedure.BQ("table");

            if (table == null)
				throw SharePointErrorFactory.D("Update", "The list must be specified.");
			
			bool opstate = false;
			opstate = ExecuteBatch(ns, this);

            SqlTable sr = sqlParser.GetStatement().GetTable();

			if (!opstate)
			{
				IDataNode2 ProcedureInput = procedure.Bp();
				string internaltablename = null;
				try
				{
					// The table is matched case-insensitively against the connection's tables, and
					// the first match supplies internaltablename. With no match, list is added as
					// null.
					TableInfo[] tables = connection.GetTables(sr.GetCatalog(), sr.GetSchema());
					for ( int i = 0; i < tables.Length; i++ )
					{
						TableInfo ti = tables[i];
						if(ti.GetTableName().ToLower().Equals(table.ToLower()))
						{
							internaltablename = ti.GetExtraInfo("internaltablename");
							break;
						} 
					}
				}
				catch(Exception e)
				{
					throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(e));
				}
				
				requestRow.AddEntry("list", internaltablename);

				try
				{

                    ColumnInfo[] columns = SettingsParser.b(connection, sr.GetCatalog(), sr.GetSchema(), sr.GetName());
                    // Writable columns with an input value become a name#, value# and format#
                    // triple built from the internal column name and the system data type. Any
                    // other column that is a key, except FileRef, supplies the item id. A key
                    // without input throws, and that error is caught below and rethrown through
                    // ErrorFormatter as a SharePoint Exception.
                    foreach (ColumnInfo ci in columns)
                    {

						string colname = ci.GetColumnName();
						string colvalue = StringUtil.kZ(colname);
						
                        if (!ci.GetIsReadonly() && procedure.BQ(colvalue) != null)
						{
							requestRow.AddEntry("name#", ci.GetExtraInfo("internalcolumnname") );
							requestRow.AddEntry("value#", procedure.BQ(colvalue) );
                            requestRow.AddEntry("format#", ci.GetExtraInfo("systemdatatype") );
						}
                        else if (ci.GetIsKey() && !colname.Equals("FileRef"))
						{
							if(procedure.BQ(colvalue) != null)
							{
								id = procedure.BQ(colvalue);
							}
							else
							{
								throw SharePointErrorFactory.D("Update", "Specify the " + colname + " column  to update data in the " + table + " table.");
							}
						} 

                    } //-end foreach
				}
				catch(Exception ex)
				{
					throw SharePointErrorFactory.D("SharePoint Exception", ErrorFormatter.W(ex));
				}

				// If no key column supplied a value, itemid is sent as an empty string.
				// UpdateAction is passed to Kr with no sink argument.
				requestRow.AddEntry("itemid", id);

				((IOperationRunner)procedure).Kr(new UpdateAction(), requestRow);
			} 
			else
			{
				ProcessBatchResults(this.batchResults);
			} 
		}

 
        /// <summary>
        /// Fixed description of the update's inputs and outputs.
        /// </summary>
        public string BuildDescription()
        {
            TextBuffer o = new TextBuffer();

            o.fV("<mirorel:info                     desc='Updates a SharePoint list.'>");
            o.fV("<input name='Id'              desc='The Id of the list item to be updated.' />");
            o.fV("<input name='*'               desc='Other columns that need to be updated.' />");
            o.fV("<output name='*'              desc='The Id and other results from the update.' />");
            o.fV("</mirorel:info>");
            
            return o.ToString();
        }
 
		/// <summary>
		/// Keeps each unwrapped record for ProcessBatchResults on the batch path.
		/// </summary>
		public void Accept(IDataNode2 d)
		{
			DataRecord result = ((IResponseWrapper)d).P();

			this.batchResults.Add(result);			
		}
	}



	//USP with parameters apart from connection
	internal class ViewQueryExecutor : ListOperationBase, IActionHandler, INodeSink
	{ 
		/// <summary>
		/// Taken from the LIMIT only when the limit expression is evaluatable; otherwise it stays
		/// -1.
		/// </summary>
		private int rows_returned = -1;

		/// <summary>
		/// Maps only the four view operation names, matched exactly. Any other name, including
		/// those handled by ProcedureExecutor, raises DataException.
		/// </summary>
		public static IActionHandler MapOperation(string Namespace)
		{
			IActionHandler key = null;

			if (Namespace.Equals("spsListViews"))
			{
				key = new ListViewsOperation();
			}    
			else if (Namespace.Equals("spsAddView"))
			{
				key = new AddViewOperation();
			}    
			else if (Namespace.Equals("spsUpdateView"))
			{
				key = new UpdateViewOperation();
			}    
			else if (Namespace.Equals("spsDeleteView"))
			{
				key = new DeleteViewOperation();
			}   
			else
			{
				throw new DataException("operation", "The operation [" + Namespace + "] has not been mapped.");
			}

			return key;
		}
 
		/// <summary>
		/// Forwards rows@next as nextpage, splits an optional composite id into list and view, runs
		/// the mapped view operation with this handler as sink, then hands the collected records to
		/// ProcessViews.
		/// </summary>
		public void Execute(ActionContext procedure)
		{
			Initialize(procedure);

			string statement = procedure.BQ("operationname");

			requestRow.AddEntry("nextpage", requestRow.FindText("rows@next"));

			if( !String.IsNullOrEmpty(procedure.BQ("id")) )
			{
                // ProcessViews builds ids as list + '|' + viewid. Here mJ on '|' must yield
                // exactly two parts: the first is added as list and the second as viewid, and any
                // other count throws Invalid Id.
                string[] id = StringUtil.mJ(procedure.BQ("id"), "|");
                if (id.Length != 2)
                {
                    throw SharePointErrorFactory.D("SharePoint Exception", "Invalid Id.");
                }
                requestRow.AddEntry("list", id[0]);
                requestRow.AddEntry("viewid", id[1]);
			}
			
			this.batchResults.Clear();
			((IOperationRunner)procedure).p(MapOperation(statement), this.requestRow, this);
            if (sqlParser != null && sqlParser.GetSelect() != null && sqlParser.GetSelect().GetLimitExpr() != null && sqlParser.GetSelect().GetLimitExpr().IsEvaluatable() )
			{
                rows_returned = sqlParser.GetSelect().GetLimit();
			} 
		
			ProcessViews();
		} 
		
		/// <summary>
		/// For each collected record, passes results.G() to L on a new output record and adds
		/// sps:id as list and viewid joined by '|'. That is the same form Execute accepts as its id
		/// input, so the value can be passed back in.
		/// </summary>
		public void ProcessViews()
		{
			int i = 0;
			while(i < this.batchResults.Count)
			{
				DataRecord results = (DataRecord) this.batchResults[i];

                DataRecord rec = ((IResponseWrapper)this.operationContext.Bg()).P();

                rec.L(results.G());

                operationContext.Kx("sps:id", results.s("list") + "|" + results.s("viewid"));

                operationContext.Bt();

                i++;
            }
        }

  
 
        /// <summary>
        /// Fixed description text; operationname is the one required input.
        /// </summary>
        public string BuildDescription()
        {
            TextBuffer o = new TextBuffer();

            o.fV("<mirorel:info                     desc='Executes a stored procedure.'>");
            o.fV("<input name='operationname'   desc='The name of the operation being executed.' required='true' />");
            o.fV("<input name='*'               desc='Inputs may vary for various operations.' />");
            o.fV("<output name='id'             desc='Id of the returned entity.' />");
            o.fV("<output name='*'              desc='Entities may be returned with many values.' />");
            o.fV("</mirorel:info>");
            

            return o.ToString();
        }
 
        /// <summary>
        /// Stores each unwrapped record for ProcessViews.
        /// </summary>
        public void Accept(IDataNode2 d)
        {
            DataRecord result = ((IResponseWrapper)d).P();

            this.batchResults.Add(result);
        }
    }



	// "Stored procedure" that mimics a dual use-case and supports existing, tested 
	// subprocedures from other "USPs". 
	internal class ConnectionCookieSetter : ListOperationBase, INodeSink
	{
		/// <summary>
		/// Cookie from the first GetOnlineCookieOperation record. It is left unchanged when nothing
		/// is returned or the W check on cookie is not positive.
		/// </summary>
		public string cookie;
		/// <summary>
		/// Expiry from the record. When the record has none, it is set to the minute count since
		/// the Unix epoch for one day from now.
		/// </summary>
		public string expires;

		/// <summary>
		/// Records collected by Accept during one SetConnectionCookie call. They are cleared at the
		/// end, but not when the try block throws.
		/// </summary>
		private ValueList results = new ValueList();

		/// <summary>
		/// Skips Initialize and takes connection from procedure.Bt("connection") cast to
		/// SharePointConnection2. It runs GetOnlineCookieOperation with the caller's arguments and
		/// this handler, then reads only the first record. Errors while reading become one generic
		/// message, and the original text is dropped.
		/// </summary>
		public void SetConnectionCookie(ActionContext procedure, IDataNode2 Arguments)
		{
			this.connection = (SharePointConnection2) procedure.Bt("connection");
			((IOperationRunner)procedure).p(new GetOnlineCookieOperation(), Arguments, this);

			try
			{
				if(results.e() > 0)
				{
					DataRecord result = (DataRecord)results.s(0);
					if(result.W("cookie") > 0)
					{
						this.cookie = result.s("cookie");
					}  	
					
					if(result.W("expires") > 0)
					{
						this.expires = result.s("expires");
					} 
					else
					{
						// Fallback expiry: the ticks of now plus one day, minus the ticks of the
						// Unix epoch, taken as whole minutes. Compared with the current epoch
						// minute count, this adds 1440.
						long ticksUTC = DateTime.UtcNow.AddDays(1).Ticks;
						long ticksStartOfEpoch = new DateTime(1970, 1, 1).Ticks;
						long expiresInMinutes = (long) new TimeSpan(ticksUTC - ticksStartOfEpoch).TotalMinutes;
						this.expires = expiresInMinutes + "";
					} 
				}
			}
			catch(Exception)
			{
				throw SharePointErrorFactory.D("SharePoint Exception", "Connection set property failed.");
			}

			results.Clear();
		}

		public void Accept(IDataNode2 d)
		{
			DataRecord result = ((IResponseWrapper)d).P();
			results.Add(result);
		} 
	}


	// "Stored procedure" that mimics a dual use-case and supports existing, tested 
	// subprocedures from other "USPs". 
	internal class TaxonomyFieldResolver : ListOperationBase, IActionHandler, INodeSink
	{
		/// <summary>
		/// Resolves a taxonomy column in two runs. DescribeListOperation supplies field rows, and
		/// the row whose sps:name matches columnname case-insensitively gives the term store, term
		/// set and anchor ids. GetTermsOperation then runs with those ids and the locale id.
		/// batchResults is cleared before each run, so only the second run's records reach
		/// ProcessTermResults.
		/// </summary>
		public void Execute(ActionContext procedure)
		{
			Initialize(procedure);
				
			string columnname = procedure.BQ("columnname");

			this.batchResults.Clear();
			((IOperationRunner)procedure).p(new DescribeListOperation(), requestRow, this);

			string termstoreid = "";
			string termsetid = "";
			string anchorid = "";

			// Only the first matching field is used, and its empty values leave the defaults as
			// empty strings.
			for(int i = 0; i < this.batchResults.Count; i++) 
			{
				DataRecord resrow = (DataRecord) this.batchResults[i];

				if(resrow.s("sps:name").ToLower().Equals(columnname.ToLower()))
				{
					if(!String.IsNullOrEmpty(resrow.s("sps:termstoreid")))
					{
						termstoreid = resrow.s("sps:termstoreid");
					}
					if(!String.IsNullOrEmpty(resrow.s("sps:termsetid")))
					{
						termsetid = resrow.s("sps:termsetid");
					}
					if(!String.IsNullOrEmpty(resrow.s("sps:anchorid")))
					{
						anchorid = resrow.s("sps:anchorid");
					}
					break;
				} 
			}

			// Both the term store id and the term set id are required. A missing field, or one
			// without them, ends with an error naming the column.
			if(termstoreid.Equals("") || termsetid.Equals(""))
			{
				throw SharePointErrorFactory.D("SharePoint Exception", "A taxonomy field with the name " + columnname + " could not be located.");
			}

			requestRow.AddEntry("termstoreid", termstoreid);
			requestRow.AddEntry("termsetid", termsetid);

			if(anchorid.IndexOf("0000") == -1 && anchorid.IndexOf("0-0") == -1)
			{
				requestRow.AddEntry("termid", anchorid);
			}

			requestRow.AddEntry("lcid", procedure.BQ("localeid"));

			this.batchResults.Clear();
			((IOperationRunner)procedure).p(new GetTermsOperation(), requestRow, this);

			ProcessTermResults();			
		}

		/// <summary>
		/// Walks the term records in order, skipping those that fail the IsNullOrEmpty test below.
		/// Each remaining record has result.G() passed to L on a new output record, followed by a
		/// call to operationContext.Bt.
		/// </summary>
		public void ProcessTermResults()
		{
			int i = 0;
			while(i < this.batchResults.Count) 
			{
				DataRecord result = (DataRecord) this.batchResults[i];

				if(!String.IsNullOrEmpty(result.s("")))
				{
					DataRecord rec = ((IResponseWrapper)this.operationContext.Bg()).P();			
				
	                rec.L(result.G());

					operationContext.Bt();
				} 

				i++;
			} 
		} 

        /// <summary>
        /// Returns an empty description.
        /// </summary>
        public string BuildDescription()
        {
            string text1 = "";
            return text1;
        }
 
		/// <summary>
		/// Collects records from both runs in Execute, each run starting from a cleared list.
		/// </summary>
		public void Accept(IDataNode2 d)
		{
			DataRecord result = ((IResponseWrapper)d).P();

			this.batchResults.Add(result);			
		}
	}
}
