/*
 * Updates one existing item: Run puts the target folder, item id and change key on Input, adds
 * field entries for each updatable column named in the statement, and runs UpdateItemOperation
 * with this object as the sink. Receive then copies whichever response code, message, item id and
 * change key came back into the output and publishes one row.
 */
using System;
using EvdeFen.Sql;

namespace ceo190K{
/// <summary>
/// Updates an existing entity.
/// </summary>
internal class ExchangeUpdateProcedure:ExchangeProcedureBase, IOperation,IItemSink{
  private OperationContext context;

  public void Run(OperationContext connection){
    context=connection;
    Initialize(context,true);
		OperationItem referenceSchema=context.NewItem();
		referenceSchema.SetAttribute("query:table", base.Table); 
		referenceSchema.SetAttribute("connectionobject",Connection.GetConnectionProperty("connectionobject"));
		
    Input.SetAttribute("url",context.GetInput("server"));
    Input.SetAttribute("foldername", base.Table.ToLower());
    Input.SetAttribute("itemid",context.GetInput("ItemId"));
    
    // A change key from the statement is used as given; only when it is empty is it looked up from
    // the table and ItemId.
    string changeKey=Restriction.GetItemChangeKey();//chanageKey
    if(AL.IsNullOrEmpty(changeKey)){
      changeKey=this.GetItemChangeKey(base.Table,context.GetInput("ItemId"));
    }
    Input.SetAttribute("itemchangekey",changeKey);
    
    // With no update values the call fails here, before any request is built.
    string updates=Restriction.GetUpdateValues();
    if(AL.IsNullOrEmpty(updates)){
      throw new OperationException("ExchangeError","You must specify column(s) to update");
    }
    
    // Names and values are parallel, so the index found in names also selects the value.
    string[] names=Restriction.GetFieldNames().ToArray(typeof(string));
		string[] values=Restriction.GetFieldValues().ToArray(typeof(string));
    
    // Fields are added in schema column order, not in the order the statement lists them.
    foreach(ColumnInfo column in Columns.A()){//enumerate all column definitions
      string columnName=column.GetColumnName();//the column name
      int index=IndexOfName(names,columnName);//the index of the column to be returned
      // A column is sent only when the statement names it and it is not in ReadOnlyColumns.
      if(index>-1&&IndexOfName(ReadOnlyColumns,columnName)==-1){//search for the column ONLY ONCE - as schema code is universal except for updates, where we need to ignore clobbering out readonly fields
	      string xpath=column.GetExtraInfo("other:XPath");
	      // Every '#' is removed, so "a#/b" becomes "a/b".
	      if(!AL.IsNullOrEmpty(xpath)&&xpath.IndexOf('#')>-1){
	 	      xpath=xpath.Replace("#","");
	      }
	      // With no XPath in the schema, the path falls back to the table's items path plus the
	      // column name, e.g. "<items path>/Subject".
	      xpath=AL.IsNullOrEmpty(xpath)?ExchangeProcedureBase.ItemsPath(base.Table)+"/"+names[index]:xpath;
		    Input.SetAttribute("fieldotherxpath#",xpath);
		    Input.SetAttribute("fieldotherindex#",AL.DefaultIfEmpty(column.GetExtraInfo("other:FieldIndex"),""));
		    Input.SetAttribute("fieldotheruri#",column.GetExtraInfo("other:FieldURI"));
        Input.SetAttribute("fieldname#",names[index]);
        Input.SetAttribute("fieldvalue#",values[index]);
      }
    }
    
    Responses.Clear();
    context.Run(new UpdateItemOperation(),Input,this);
  }
  
  public string Describe(){
    TextBuilder info=new TextBuilder();
    info.Append("<mirorel:info                     desc='Updates an entity in Exchange.'>");
    info.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
    info.Append("<output name='*'              desc='Entities may be returned with many values.' />");
    info.Append("</mirorel:info>");

    string description=info.ToString();

    return description;
  }

  public void Receive(OperationItem result){
    if (!AL.IsNullOrEmpty(result.GetAttribute("ResponseCode"))) context.SetOutput(("ResponseCode"), result.GetAttribute("ResponseCode"));
    if (!AL.IsNullOrEmpty(result.GetAttribute("MessageText"))) context.SetOutput(("MessageText"), result.GetAttribute("MessageText"));
    if (!AL.IsNullOrEmpty(result.GetAttribute("ItemId"))) context.SetOutput(("ItemId"), result.GetAttribute("ItemId"));
    if (!AL.IsNullOrEmpty(result.GetAttribute("ChangeKey"))) context.SetOutput(("ChangeKey"), result.GetAttribute("ChangeKey"));
      // One affected row is reported for each received result, whatever its ResponseCode.
      context.SetOutput(("@affectedrows"), ("1"));
    context.Publish();
  }
}
}
