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
		referenceSchema.SetAttribute("query:table", base.c); 
		referenceSchema.SetAttribute("connectionobject",y.GetConnectionProperty("connectionobject"));
		
    r.SetAttribute("url",context.GetInput("server"));
    r.SetAttribute("foldername", base.c.ToLower());
    r.SetAttribute("itemid",context.GetInput("ItemId"));
    
    string changeKey=U.j();//chanageKey
    if(AL.IsNullOrEmpty(changeKey)){
      // If no change key is supplied, one is looked up by ItemId, because the update request needs
      // it.
      changeKey=this.GetItemChangeKey(base.c,context.GetInput("ItemId"));
    }
    r.SetAttribute("itemchangekey",changeKey);
    
    string updates=U.m();
    if(AL.IsNullOrEmpty(updates)){
      throw new OperationException("ExchangeError","You must specify column(s) to update");
    }
    
    string[] names=U.V().ToArray(typeof(string));
		string[] values=U.H().ToArray(typeof(string));
    
    foreach(ColumnInfo column in djh.A()){//enumerate all column definitions
      string columnName=column.GetColumnName();//the column name
      int index=IndexOfName(names,columnName);//the index of the column to be returned
      // Read-only columns listed in P are never sent, so an update does not overwrite
      // server-managed fields.
      if(index>-1&&IndexOfName(P,columnName)==-1){//search for the column ONLY ONCE - as schema code is universal except for updates, where we need to ignore clobbering out readonly fields
	      string xpath=column.GetExtraInfo("other:XPath");
	      if(!AL.IsNullOrEmpty(xpath)&&xpath.IndexOf('#')>-1){
	 	      // The '#' markers are removed from the xpath, since an update writes one value and
	 	      // not an indexed series.
	 	      xpath=xpath.Replace("#","");
	      }
	      xpath=AL.IsNullOrEmpty(xpath)?ExchangeProcedureBase.ItemsPath(base.c)+"/"+names[index]:xpath;
		    r.SetAttribute("fieldotherxpath#",xpath);
		    r.SetAttribute("fieldotherindex#",AL.DefaultIfEmpty(column.GetExtraInfo("other:FieldIndex"),""));
		    r.SetAttribute("fieldotheruri#",column.GetExtraInfo("other:FieldURI"));
        r.SetAttribute("fieldname#",names[index]);
        r.SetAttribute("fieldvalue#",values[index]);
      }
    }
    
    e.Clear();
    context.Run(new UpdateItemOperation(),r,this);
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
      // A successful call always reports one affected row, whatever the response codes say.
      context.SetOutput(("@affectedrows"), ("1"));
    context.Publish();
  }
}
}
