using System;
using EvdeFen.Sql;

namespace ceo190K{
/// <summary>
/// The get object tries to find a 'folder' or an 'item' based upon the values present.
/// it is hard to determine this upfront, so we need to do is as well.
/// </summary>
internal class ExchangeSelectProcedure:ExchangeProcedureBase, IOperation,IItemSink{
  /// <summary>
  /// The recurrence arrays v, recurringValues, recurringTypeElements and recurringMasterValues are
  /// read by a shared index, so they must stay the same length and in matching order.
  /// </summary>
  static ExchangeSelectProcedure(){
    calendarTables="calendar";
    v=new string[]{"IsRecurring"};
    recurringValues=new string[]{"true"};
    // This list is split on commas to fan one {rec_type} column out into one field per type, and
    // is also searched with IndexOf to turn a lowercased element name back into its original
    // casing.
    recurrenceTypes="RelativeYearlyRecurrence,AbsoluteYearlyRecurrence,RelativeMonthlyRecurrence,AbsoluteMonthlyRecurrence,WeeklyRecurrence,DailyRecurrence,DailyRegeneration,WeeklyRegeneration,MonthlyRegeneration,YearlyRegeneration";
    recurrenceDurations="NoEndRecurrence,EndDateRecurrence,NumberedRecurrence";
    recurringTypeElements=new string[]{"CalendarItemType"};
    recurringMasterValues=new string[]{"RecurringMaster"};
    getItemOperation="ewsGetItem";
    getFolderOperation="ewsGetFolder";
    findItemOperation="ewsFindItem";
    findFolderOperation="ewsFindFolder";
    // maxPageSize is the page step used in content mode: page n starts at offset 250*(n-1), so
    // page 3 starts at 500.
    maxPageSize=250;
  }

  /// <summary>
  /// This maps a lowercased column name to its schema casing, so response element names can be
  /// looked up without regard to case.
  /// </summary>
  private OrderedNameMap columnNames=new OrderedNameMap();  
  /// <summary>
  /// This maps a lowercased xpath, with {key} replaced by "/index", to a lowercased column name;
  /// L() uses it to match flattened response names to columns.
  /// </summary>
  private TypedHashtable<string,string> xpathIndex=new TypedHashtable<string,string>();
	
	
  /// <summary>
  /// This picks one of four operations (get or find, item or folder), builds the field list and the
  /// paging values on r, and then runs the operation or returns early when nothing is left to
  /// fetch.
  /// </summary>
  public void Run(OperationContext connection){
	  context=connection;
    Initialize(connection,true);
    
    //we need the body type
    string bodytype=null;
    if(AL.EqualsIgnoreCase(Connection.GetConnectionProperty("BodyType"),"html")){bodytype="HTML";}
    else if(AL.EqualsIgnoreCase(Connection.GetConnectionProperty("BodyType"),"text")){bodytype="Text";}
    else if(AL.EqualsIgnoreCase(Connection.GetConnectionProperty("BodyType"),"best")){bodytype="Best";}
    
    Input.SetAttribute("bodytype",bodytype); 
        
		string filter=base.Restriction.GetRestriction(Input);
    string sortorder=base.Restriction.GetSortOrder();
    string select=this.ExpandSelection(base.Restriction.GetColumnNameList(),base.Table);
    string itemid="";
    string folderid="";
    limit=((SqlSelectStatement)base.Query.GetStatement()).GetLimit();
    string operation="";
    string parentfolderid="";
    
    //cache the content setting
    includeContent=AL.ParseBool(Connection.GetConnectionProperty("IncludeContent"),false) && !StringHelpers.EqualsIgnoreCase(base.Table,"Folders") && !StringHelpers.EqualsIgnoreCase(base.Table,"Calendar_OptionalAttendees") && !StringHelpers.EqualsIgnoreCase(base.Table,"Calendar_RequiredAttendees");
    
    //people seem to think that you cannot retrieve a folder or contact if you use get object - so we have to work this out.
    useCalendarView=AL.ParseBool(Input.GetAttribute("UseCalendarView"),false);

    // The calendar view fixes its own range, so any WHERE-derived filter is dropped here.
    if(useCalendarView){
      filter="";
    }

    // Without content, a single get-item is always used, and its id comes from ItemId or is
    // derived from the filter further down.
    if(!includeContent){
      operation=getItemOperation;
    }else{
      //get operation
      //if this is a folder search and no filter was specified, we could do a getfolder, however this only handles one folder
      if(!AL.IsNullOrEmpty(context.GetInput("operationname"))){
        operation=context.GetInput("operationName");
      }else{
        
        // These are plain substring tests on the filter XML. Only a filter with no And or Or, a
        // first row with a limit of one, or a comma-separated id list can be served by a direct
        // get.
        bool filter_folder=filter.Contains("folder:FolderId");
        bool filter_item=filter.Contains("item:ItemId");
        bool multiple_and=filter.Contains("<t:And>");
        bool multiple_or=filter.Contains("<t:Or>");
        
        if(filter_item){//item search
          operation=(!multiple_and && !multiple_or) || (rowIndex==0 && limit==1) || (!AL.IsNullOrEmpty(context.GetInput("ItemId")) && context.GetInput("ItemId").Contains(","))?getItemOperation:findItemOperation;
        }else if(filter_folder){//folder search
          operation=(!multiple_and && !multiple_or) || (rowIndex==0 && limit==1) || (!AL.IsNullOrEmpty(context.GetInput("FolderId")) && context.GetInput("FolderId").Contains(","))?getFolderOperation:findFolderOperation;
        }
      }
    }
    
    // Find-folder keeps parentfoldername so that all folders are searched. Every other operation
    // clears it.
    if(!operation.Equals(findFolderOperation)){//no need for this if we are doing a find folders, get them all
      Input.SetAttribute("parentfoldername","");//we cannot do a multiple select and specify the parentfoldername, meaning that the default (inbox) folder may be returned
    }
    
    //if the operation is still empty, doing a getItem is pointless as you do not communicate the folder
    if(operation.Length==0){
      operation=AL.EqualsIgnoreCase(base.Table,"Folders")?findFolderOperation:findItemOperation;
    }

    //cache the parent folder id to ensure that folders match filters
    parentfolderid=base.Restriction.GetParentFolderIds();
    Input.SetAttribute("parentfolderid", parentfolderid);
		
    //limits
		int nextpage=0;
		pageSize=0;
		bool NextPageAlreadySpecified=false;
    
		OperationItem referenceschema=context.NewItem();
		referenceschema.SetAttribute("query:table", base.Table); 
		referenceschema.SetAttribute("connectionobject",Connection.GetConnectionProperty("connectionobject"));
		
    //build the cell names and values that are required
    foreach(ColumnInfo column in Columns.A()){
      string val_column=column.GetColumnName();
      string val_xpath=AL.DefaultIfEmpty(column.GetExtraInfo("other:xPath"),"");
      string val_uri=AL.DefaultIfEmpty(column.GetExtraInfo("other:fielduri"),"");
      string val_index=AL.DefaultIfEmpty(column.GetExtraInfo("other:fieldindex"),"");
      string val_operation=AL.DefaultIfEmpty(column.GetExtraInfo("other:operation"),"");
      string val_folders=AL.DefaultIfEmpty(column.GetExtraInfo("other:fieldfolders"),"");
      
      // A column with no xPath defaults to "<table element>/<column name>".
      val_xpath=AL.IsNullOrEmpty(val_xpath)?ExchangeProcedureBase.ItemsPath(base.Table)+"/"+val_column:val_xpath;
      
      //build the partial response depending upon the xpath
			if(!select.Equals("*")&&ExchangeProcedureBase.IndexOfName(AL.Split(select.ToLower(),true,','),val_column.ToLower())<=-1){
				continue;
			}
			
      //the specific field is not valid if this operation is fingitem/folder and the xpath is not implicitly defined
      if(operation.Equals(getItemOperation)
        || operation.Equals(getFolderOperation)
        || ((operation.Equals(findItemOperation) & val_operation.Equals(findItemOperation))
          ||
            (
              ((operation.Equals(findFolderOperation)) && (AL.IsNullOrEmpty(val_folders) || (!AL.IsNullOrEmpty(folderid) && val_folders.IndexOf(folderid)>-1))) 
            )
          )
        ){
                
        if(!columnNames.ContainsKey(val_column)){
          columnNames.Put(val_column.ToLower(),val_column);
        }
        
			//there is certain columns that are 'special', such as recurrence related data and use a qualifier e.g. recType 
			if(val_xpath.IndexOf("{rec_type}")>-1){//special case that returns multiple columns for one recType has been passed
			  // One schema column becomes one field per recurrence type. Only Recurrence_Interval
			  // gets a type prefix in its name, for example
			  // "WeeklyRecurrence_Recurrence_Interval"; other columns keep their name on every
			  // copy.
			  string[] rec_types=AL.Split(recurrenceTypes,",");//we do this seperately because the rec type is determined from a set of column names, and can grow and shrink
			  foreach(string recType in rec_types){
		      if(AL.EqualsIgnoreCase(val_column,"Recurrence_Interval")){
            Input.SetAttribute("fieldname#",recType+"_"+val_column);
					}else{
            Input.SetAttribute("fieldname#",val_column);
					}
            Input.SetAttribute("fieldotherxpath#",val_xpath.Replace("{rec_type}",recType));
            Input.SetAttribute("fielduri#",val_uri);
            Input.SetAttribute("fieldindex#",val_index);
            // The xpath index key keeps the literal {rec_type} placeholder, so all the type copies
            // collapse into a single index entry.
            xpathIndex.Put(val_xpath.Replace("{key}","/"+val_index).ToLower(),val_column.ToLower());
              
				}
			}else if(val_xpath.IndexOf("{rec_dur}")>-1){//special case that returns multiple columns for one recType has been passed
			  string[] rec_durs=AL.Split(recurrenceDurations,",");//we do this seperately because the rec type is determined from a set of column names, and can grow and shrink
			  foreach(string recDur in rec_durs){
		      if(AL.EqualsIgnoreCase(val_column,"Recurrence_StartDate")){
            Input.SetAttribute("fieldname#",recDur+"_"+val_column);
					}else{
            Input.SetAttribute("fieldname#",val_column);
					}
            Input.SetAttribute("fieldotherxpath#",val_xpath.Replace("{rec_dur}",recDur));
            Input.SetAttribute("fielduri#",val_uri);
            Input.SetAttribute("fieldindex#",val_index);
            xpathIndex.Put(val_xpath.Replace("{key}","/"+val_index).ToLower(),val_column.ToLower());
			  }
			
			}else{
        Input.SetAttribute("fieldname#",val_column);
        Input.SetAttribute("fieldotherxpath#",val_xpath);
        Input.SetAttribute("fielduri#",val_uri);
        Input.SetAttribute("fieldindex#",val_index);
        xpathIndex.Put(val_xpath.Replace("{key}","/"+val_index).ToLower(),val_column.ToLower());
			}
			}
    }
    
    if(!AL.IsNullOrEmpty(filter)){
      Input.SetAttribute("filter",filter);
    }
    if(!AL.IsNullOrEmpty(sortorder)){
      Input.SetAttribute("sortorder",sortorder);
    }
    if(limit>0){
      Input.SetAttribute("limit",limit+"");
    }
    if(!AL.IsNullOrEmpty(select)){
      Input.SetAttribute("select",select);
    }
    Input.SetAttribute("url",context.GetInput("server"));
    Input.SetAttribute("foldername", base.Table.ToLower());
    
    
    //if a item id is already specified (i.e. select * FROM Appointments WHERE ItemID = 'xxx' execute only that operation and return the result
    //this occurs before applying the next page variable, because this only applies to item searches
    //another gotcha here is that we cannot specify page size and calendar view when doing a request, so we have to apply limits manually
    if(!AL.IsNullOrEmpty(context.GetInput("ItemId")) && includeContent){ //do not apply for findfolders
      includeContent=false;
    }
    if(operation.Equals(getItemOperation) && !includeContent){
      itemid=AL.IsNullOrEmpty(context.GetInput("ItemId"))?this.FindItemIds(base.Table,filter):context.GetInput("ItemId");
      if(AL.IsNullOrEmpty(itemid)){//the find gave no item: a GetItem takes at least one id, so there is nothing to read
        return;
      }
		}
		
    //give preference to the next page, which gets assigned to itemid@id and operattion for the next execute
    if(!AL.IsNullOrEmpty(context.GetInput("rows@next"))){
      // rows@next has the form "total|rowIndex|includesLast[|page]". It is produced by u() or L()
      // on the previous pass and drives the resume here.
      string[] next=AL.Split(context.GetInput("rows@next"),false,'|');
      nextpage=AL.ParseInt(next[0], -1);
      
      //do not allow the next page to exceed the limit specified
      if(nextpage>0 && nextpage<limit){
        limit=nextpage;
      }
      
      rowIndex=AL.ParseInt(next[1], -1);
      NextPageAlreadySpecified=AL.ParseBool(next[2],operation.Equals(getItemOperation));
      Input.SetAttribute("nextpage", rowIndex+"");
      
      if(includeContent && next.Length>3){//we only have this information where we lie on the services to do it so a findfolders op
        this.page=AL.ToInt(next[3]);
        // In content mode the offset sent is derived from the page number: page 2 gives 250.
        Input.SetAttribute("nextpage", (maxPageSize*(this.page-1))+"");
      }else{
       //this is set by the caller, and is really used by the execute loop to exit the loop - however this needs to be persisted to the next request - even though this value should be what we are going to retrieve anyway 
        Input.SetAttribute("nextpage", rowIndex+"");
      }
    }
    
    //there are two different mechanisms for applying page size, and we need to get the page size limit from somewhere
    //if we are doing finditem with paging, we need to use calendarview
    if(includeContent){
      // The last page is trimmed to the limit. With limit 300 on page 2, pageSize is 300-250=50.
      if(limit>0 && limit<(maxPageSize*this.page)){
          pageSize=limit-(maxPageSize*(this.page-1));
        }else{
          pageSize=maxPageSize;
      }
      Input.SetAttribute("pagesize",pageSize+"");
    }else if(!AL.IsNullOrEmpty(Connection.GetConnectionProperty("pagesize"))){
      pageSize=AL.ToInt(Connection.GetConnectionProperty("pagesize"));
      // With limit 100, pagesize 40 and rowIndex 80, pageSize becomes 20, so the request stops
      // exactly at the limit.
      if(limit>0 && (pageSize+rowIndex)>limit){
        pageSize=(limit-rowIndex);
      }else if(nextpage>0 && (rowIndex+pageSize)>nextpage){
        pageSize=(nextpage-rowIndex);
      }
      Input.SetAttribute("pagesize",pageSize+"");
    }
		
    // Nothing is requested when the previous pass finished, the limit is reached, or the computed
    // page size is zero.
    if(NextPageAlreadySpecified || (limit>0 && rowIndex>=limit) || (pageSize==0 && (includeContent || !AL.IsNullOrEmpty(Connection.GetConnectionProperty("pagesize"))))){
      return;
    }
    
    //we can optimise the request - by using an ItemId ref if the operation and the searched id match - rather than two requests
    //however we can only do this if findfolders was not used
    if(includeContent){
      // In content mode a find-item first collects the ids. An empty result ends the query without
      // a second request.
      itemid=this.FindItemIds();
		  if(AL.IsNullOrEmpty(itemid)){
				return;
		  }//otherwise use the provided itemid
		}
		
    // Old rows are cleared here, because Receive appends every response to e during the call below.
    Responses.Clear();
		bool calendarview_support=false;
    //a specific item is specified - do the operation directly here
    if(operation.Equals(getItemOperation)){
			Input.SetAttribute("ItemId",itemid);
      context.Run(new GetItemOperation(),Input,this);
		}else if(operation.Equals(findItemOperation)){

			context.Run(new FindItemOperation(),Input,this);
			calendarview_support=true;
		
		}else if(operation.Equals(getFolderOperation)){
         context.Run(new GetFolderOperation(),Input,this);
		
    }else if(operation.Equals(findFolderOperation)){
         context.Run(new FindFolderOperation(),Input,this);
		
		
		//unknown operation mapping for the assigned value
		}else{
         throw new OperationException("ExchangeException","The operation ["+operation+"] has not been mapped.");
		}
		
		// Only find-item results are flattened through xpathIndex by L(); the other operations
		// publish through u().
		if(calendarview_support){
			L();	
		}else{
			u();
		}
	}
	
  /// <summary>
  /// For calendar tables, selecting IsRecurring also pulls in CalendarItemType, because the
  /// recurring value is resolved from it.
  /// </summary>
  private string ExpandSelection(string selection,string table){//select and selection required for operation, used to define whether to return recurrence derivied data items
    string result;
    bool isCalendar=calendarTables.IndexOf(table.ToLower())>=0;
    if(!isCalendar){
      result=selection;
    }else{
      //calendar searches - special case - as recurrence derived items are contributing to applicable column sets, we have to
      //search the rec-XXX values that are returned, in case the information is present
      
      //copy the selection and append
      string expanded=selection;
      for(int index=0;index<v.Length;index++){
        if(expanded.IndexOf(v[index])>-1
          && expanded.IndexOf(recurringTypeElements[index])<0
          ){
          expanded=expanded+","+recurringTypeElements[index];
        }
      }
      result=expanded;
    }
    
    return result;
  }
  
	/// <summary>
	/// If the type element is RecurringMaster, the value is replaced with the fixed recurring
	/// value "true"; otherwise the value passed in is kept.
	/// </summary>
	private string ResolveRecurringValue(int index,ItemView response,string prefix,string value){
		//now make the call to scan the returned elements - there is always a structure existing before now 
		string result=value;
		string typeValue=response.GetAttribute(prefix+":"+recurringTypeElements[index]);//find the counterpart xml element 
	 	if(!AL.IsNullOrEmpty(typeValue) && StringHelpers.EqualsIgnoreCase(typeValue,recurringMasterValues[index])){
		 	result=recurringValues[index];
		}
		return result;
	}
  /// <summary>
  /// This publishes one row per response from the get and folder operations, and stops once
  /// rowIndex reaches a positive limit.
  /// </summary>
  public void u(){
    bool done=false;
    string pagingOffset="";
    string totalInView="";
    string includesLast="";
    for(int index=0;index<Responses.Size() && !done;index++){
      ItemView response=(ItemView)Responses.Get(index);
      // A response that carries TotalItemsInView is paging metadata, not a row.
      if(!AL.IsNullOrEmpty(response.GetAttribute("TotalItemsInView"))){
      
        pagingOffset=response.GetAttribute("IndexedPagingOffset");
        totalInView=response.GetAttribute("TotalItemsInView");
        includesLast=response.GetAttribute("IncludesLastItemInRange");
        
      }else{

       //check the schema to ensure it matches the response structure
        ObjectList elements=response.Values("ews:*");
        for(int position=0;position<elements.Size();position++){
          string name=(string)elements.Get(position);//the xml items are 4 prefixed 
          name=StringHelpers.Substring(name,4);//remove leading ews:
          if(columnNames.ContainsKey(name)){
						string column=(string)columnNames.Get(name);
						string value="";
            // A repeated element is published as several "column#" values instead of a single
            // value.
            if(response.Count(name)>1){
              ObjectList values=response.Values(name);
              foreach(var item in values){             
                  context.SetOutput(AL.ColumnOutputName(column+"#"),item.ToString());
              }
            }else{
	            //as we use a select * - return any with an ex_ prefix also (has been seen coming back where you get the category values back as well as the categories collection
	            int recurringIndex=ExchangeProcedureBase.IndexOfName(v,column);
	            if (recurringIndex > -1) { value = ResolveRecurringValue(recurringIndex, response, "ews", value); } else { value = response.GetAttribute("ews:" + name); }            	
							context.SetOutput(AL.ColumnOutputName(column),value);
						}
          }
        }

        rowIndex++;
        
        if(includeContent){
          // The page number is incremented here, so the next Run() call starts at the following
          // 250-row block.
          context.SetOutput("rows@next",totalItemsInView+"|"+rowIndex+"|"+includesLastItemInRange+"|"+(page+1));//ensure the operation is present, and the next item is to search another folder
        }

        if(AL.EqualsIgnoreCase(base.Table,"Calendar_ModifiedOccurrences")){
          context.SetOutput("itemid",context.GetInput("ItemId"));//ensure the itemId is persisted
        }
        context.Publish();//publish current result
				    
				done=(limit>0 ? (rowIndex==limit) : false);
      }
      
    }

  }
  	/// <summary>
  	/// This flattens find-item responses, whose element names have the form "prefix:parent_child",
  	/// into columns through xpathIndex.
  	/// </summary>
  	public void L(){
	    bool done=false;
	    string pagingOffset="";
	    string totalInView="";
	    string includesLast="";
		for(int index=0;index<Responses.Size() && !done;index++){
	      ItemView response=((ItemView)Responses.Get(index));
	      if(!AL.IsNullOrEmpty(response.GetAttribute("TotalItemsInView"))){
	      
	        pagingOffset=response.GetAttribute("IndexedPagingOffset");
	        totalInView=response.GetAttribute("TotalItemsInView");
	        includesLast=response.GetAttribute("IncludesLastItemInRange");
	        
	      }else{
			//get the names from the response
			ObjectList names=response.Values("*");
			for(int position=0;position<names.Size();position++){
				string name=(string)names.Get(position);
				// Only names with both a prefix and a path separator can map to an indexed xpath.
				if (name.Contains("_") && name.Contains(":"))
				{
					string prefix=StringHelpers.Substring(name,0,name.IndexOf(":"));
					string key=BuildIndexKey(name,response,names).Replace("_","/").Replace(":","/");
					if(xpathIndex.ContainsKey(key)){
						//deal with the odd item within a collection being indexed by id, whilst we normally use name
						string value=GetIndexedValue(name,response);
						string column=ResolveColumnName(name,key,response);
						int recurringIndex=ExchangeProcedureBase.IndexOfName(v,column);
						if (recurringIndex > -1) { value = ResolveRecurringValue(recurringIndex, response, prefix, value); }
						context.SetOutput(
							AL.ColumnOutputName(column),
							value);
					}
				}
				
			}
			// The calendar view always restarts at offset 0 and reports its range as complete,
			// while indexed paging carries the server offset forward.
			if (useCalendarView) { context.SetOutput(("rows@next"), totalInView + "|0|true"); } else if (!done) { context.SetOutput(("rows@next"), totalInView + "|" + pagingOffset + "|" + includesLast); }
	      	context.Publish();
	      	this.rowIndex++;
            done=(limit>0 ? (rowIndex==limit) : false);
	      }
	    }
	  }
  /// <summary>
  /// this method is used in conjunation with xpathIndex
  /// 
  /// collections are reported with an @key suffix; these are resolved to an indexed path (name[n]), and children of a previously
  /// discovered collection get the key of that collection appended, so that the value can be matched to its column.
  /// a collection that is supposed to infer a new table returns an empty key so it is not parsed again.
  /// </summary>
 
 	private string BuildIndexKey(string name,ItemView response,ObjectList names){
    string key;
    // This branch handles a collection marker whose value names a known column. A trailing digit
    // in the value becomes a zero-based index, so "...3" gives "[2]".
    if(name.Contains("@key") && xpathIndex.ContainsValue(response.GetAttribute(name).ToLower())){
      //this is a collection
		  string keyValue=response.GetAttribute(name);
      name=name.Replace("@key","");
      if(AL.IsDigits(StringHelpers.Substring(name,name.LastIndexOf('_')).Replace("_",""))){
		    name=StringHelpers.Substring(name,0,name.LastIndexOf("_"));
      }
      //cut off the tags suffix and save the remaining string - convert to a base index
      int rows = 0;
      if(AL.IsDigits(StringHelpers.Substring(keyValue,keyValue.Length - 1))){
        rows=AL.ParseInt(StringHelpers.Substring(keyValue,keyValue.Length-1),0) - 1;
      }
      
      key=name+"["+rows+"]";
      
    }else if(names.Contains(StringHelpers.Substring(name,0, name.LastIndexOf('_'))+"@key")){
      //this is a previously discovered collection, so append the key found
      string parentKey=response.GetAttribute(StringHelpers.Substring(name,0, name.LastIndexOf('_'))+"@key").ToLower();
      //get the base index
      string baseName=StringHelpers.Substring(name,0, name.LastIndexOf("_"));
      if(AL.IsDigits(StringHelpers.Substring(baseName,baseName.LastIndexOf('_')).Replace("_",""))){
        baseName=StringHelpers.Substring(baseName,0,baseName.LastIndexOf('_'));
      } 
     
      // A child of a known collection is keyed as "base/parentKey" followed by the child's own
      // "_suffix".
      key=baseName+"/"+parentKey+StringHelpers.Substring(name, name.LastIndexOf('_'));
    }else if(names.Contains(name+"@key")){
      //this is also a collection but is supposed to infer a new table 
      //return the special value so it is not parsed again
      key="";
    }else{
      //return the normal value
      key=name;
    }
    
    return key;
  }
  
  private string GetIndexedValue(string name,ItemView response){
    if(name.Contains("@key") && xpathIndex.ContainsValue(response.GetAttribute(name).ToLower())){
      name=name.Replace("@key","");    
      int index=0;
      if(AL.IsDigits(StringHelpers.Substring(name,name.LastIndexOf('_')).Replace("_",""))){
        index=AL.ParseInt(StringHelpers.Substring(name,name.LastIndexOf('_')).Replace("_",""),0);
		    name=StringHelpers.Substring(name,0,name.LastIndexOf("_"));
      }
      // Indexed values are stored one-based: a suffix of _0 reads "name#1".
      return response.GetAttribute(name+"#"+(++index));
    }else{
      return response.GetAttribute(name);
    }  
  
	}
  
  private string ResolveColumnName(string name,string key,ItemView response){
    if(name.Contains("@key") && xpathIndex.ContainsValue(response.GetAttribute(name).ToLower())){
      return response.GetAttribute(name);
    }else{
      // The column is found through xpathIndex and then columnNames, so the key must match one
      // that was registered in Run().
      return (string)columnNames.Get(xpathIndex.Get(key));
    }
  
  }
  
  private int rowIndex=0;
  private int limit=0;
  private int page=1;
  
  /// <summary>
  /// creates an operation to get all matching itemids and concatenates them to build a complex searchitemsidentifier
  /// </summary>
  private string FindItemIds(){
    OperationItem request=context.NewItem();
    AL.CopyAttributes(Input, request,false);//we must specify a selection list
    request.SetAttribute("select", "itemid");
		OperationItem[] results=context.RunAndCollect(new FindItemOperation(),request);
    
    totalItemsInView=AL.ToInt(results[0].GetAttribute("totalitemsinview"));
    includesLastItemInRange=AL.ParseBool(results[0].GetAttribute("includeslastiteminrange"),true);
    
    TextBuilder ids=new TextBuilder();
    string idColumn="itemid@id";
    string itemids="";
    // At most `limit` ids are kept when a limit is set. Rows with an empty id do not use up the
    // count.
    bool limited=limit>0;
    int remaining=limited?limit:-1;
    
    // With only the metadata row, there are no ids, and the range is treated as complete.
    if (results.Length > 1) { //more than one result
      string[] schema=results[1].Names();
      foreach(string name in schema){
        if(name.EndsWith(":itemid@id")){
          idColumn=name;
          break;
         }
      }
      foreach(OperationItem result in results){
        if(AL.IsNullOrEmpty(result.GetAttribute(idColumn)) || (limited && remaining--<=0)){
          continue;
        }
        ids.Append(result.GetAttribute(idColumn)).Append(",");
      }
      // The trailing comma is removed from the joined id list, for example "a,b,".
      if(ids.Length()>0 && ids.CharAt(ids.Length()-1)==','){
        itemids=StringHelpers.Substring(ids,0,ids.Length()-1);
      }
    
    }else{
      includesLastItemInRange=true;
    }
    
    return itemids;
  }
  
  public string Describe(){
    TextBuilder info=new TextBuilder();
    info.Append("<mirorel:info                     desc='Searches for an entity in Exchange given an entity name.'>");
    info.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
    info.Append("<output name='id'             desc='Id of the returned entity.' />");
    info.Append("<output name='*'              desc='Entities may be returned with many values.' />");
    info.Append("</mirorel:info>");

    string description=info.ToString();

    return description;
  }

  public void Receive(OperationItem result){
    ItemView response=((PublishedItem)result).View();//we need to serialise to a reponses object
    // A Folders query with no ews elements is not added as a row. Every other response is always
    // kept.
    if(!base.Table.ToLower().Equals("folders")||response.Values("ews:*").Size()>0){//ensure we preserve folder values if we have have got a result - that way we can see that nothing is in them!
    //search the responses for collections that we wish to simplify for the actual complex datatype collection
    //for recurrence style items, the recurrence object ends up looking like this
    //we have to find the complex structures that become arrays (they do when when there is more than one)
    //<rstat:RecurrenceList>
    //    <rstat:RelativeYearlyRecurrence>
    //        <rstat:DaysOfWeek>Monday</rstat:DaysOfWeek>
    //        <rstat:RecurrencePeriod>0</rstat:RecurrencePeriod>
    //        <rstat:StartDate>2014-02-28T05:59:15Z</rstat:StartDate>
    //    </rstat:RelativeYearlyRecurrence>
    //    <rstat:NoEndRecurrence>
    //        <rstat:StartDate>2014-02-28T05:59:15Z</rstat:StartDate>
    //    </rstat:NoEndRecurrence>
    //</rstat:RecurrenceList>
    //------------------------
    
    //if we get two, or find the recurrence type and duration we can start munging
    ObjectList recurrences=response.Values("recurrence_*recurrence"); 

    // Exactly two recurrence child elements mean one type plus one duration, in either order. The
    // two checks below cover both orders.
    if(recurrences.Size()==2){//this is a complex element with two subsets - i.e. not the array - so would give erroneous data if we shortcut by JUST using indexers 
      //just look for the ones we want
      string first=recurrences.Get(0).ToString().Replace("recurrence_","");
      string second=recurrences.Get(1).ToString().Replace("recurrence_","");
		  
			if(recurrenceTypes.ToLower().IndexOf(first)>-1 && recurrenceDurations.ToLower().IndexOf(second)>-1){
				int typeIndex=recurrenceTypes.ToLower().IndexOf(first);
				int durationIndex=recurrenceDurations.ToLower().IndexOf(second);
				
				response.ReplaceAttribute("ews:Recurrence_Type",StringHelpers.Substring(recurrenceTypes,typeIndex,typeIndex+first.Length));
				response.ReplaceAttribute("ews:Recurrence_Duration",StringHelpers.Substring(recurrenceDurations,durationIndex,durationIndex+second.Length));
			}else if(recurrenceTypes.ToLower().IndexOf(second)>-1 && recurrenceDurations.ToLower().IndexOf(first)>-1){
				int typeIndex=recurrenceTypes.ToLower().IndexOf(second);
				int durationIndex=recurrenceDurations.ToLower().IndexOf(first);
				
				response.ReplaceAttribute("ews:Recurrence_Type",StringHelpers.Substring(recurrenceTypes,typeIndex,typeIndex+second.Length));
				response.ReplaceAttribute("ews:Recurrence_Duration",StringHelpers.Substring(recurrenceDurations,durationIndex,durationIndex+first.Length));
			}
    }
		
		if(result.NamesMatching("*:*_recurrence_interval").Length>0){
			string name=result.NamesMatching("*:*_interval")[0];
			if(!AL.IsNullOrEmpty(name)){
				result.SetAttribute("ews:Recurrence_Interval",result.GetAttribute(name));
				// The type name is the element name with the 4-character prefix and the
				// 20-character "_recurrence_interval" suffix removed.
				result.SetAttribute("ews:Recurrence_Type",StringHelpers.Substring(name, 4, name.Length-20));
			}
		}
		
		if(result.NamesMatching("*:*_recurrence_startdate").Length>0){
			string name=result.NamesMatching("*:*_recurrence_startdate")[0];
			if(!AL.IsNullOrEmpty(name)){
				result.SetAttribute("ews:Recurrence_StartDate",result.GetAttribute(name));
				// This uses the same trimming as the interval above, with the 21-character
				// "_recurrence_startdate" suffix.
				result.SetAttribute("ews:Recurrence_Duration",StringHelpers.Substring(name, 4, name.Length-21));
			}
		}

		//last parentfoldername
		string parentFolderName=response.GetAttribute("parentfoldername");
		if(!AL.IsNullOrEmpty(parentFolderName)){
			response.ReplaceAttribute("ews:ParentFolderName",parentFolderName);
		}
		
    //add the processed row
    Responses.Add(response);
    }
  }
  
  private bool useCalendarView=false;
  private bool includeContent;//include content
  private bool includesLastItemInRange;
  private int totalItemsInView;
  private int pageSize;
  
  private OperationContext context;
  private static string calendarTables;
  public static string[] v;//recurrence property types
  private static string[] recurringValues;//recurrence property types values (when exchange tells us that a row is recurring, these are the actual types it can be
  private static string[] recurringTypeElements;//complex type that we get type info from
  private static string[] recurringMasterValues;//array of recurring master value (not required - stating the if the string matches anything in the list of an element assign another value)
  
  private static string recurrenceTypes;//recurrence type
  private static string recurrenceDurations;//recurrence duration
  private static string getItemOperation;//ewsgetitem
  private static string getFolderOperation;//ewsgetfolder
  private static string findItemOperation;//ewsfind
  private static string findFolderOperation;//ewsfindfolder
  
  private static int maxPageSize;//page size
  
}
}
