using EvdeFen.Sql;

namespace ceo190K{
/// <summary>
/// Exchange doesn't natively look at the structure of the data, it needs a view - so we peform a get object for a view definition, and stream that
/// into the get views provider to format the results for uswith the schema
/// </summary>
internal class ExchangeTestConnectionProcedure:ExchangeProcedureBase, IOperation,IItemSink{
  public void Run(OperationContext connection){
    Context=connection;
    Initialize(connection,false);
    
    // The schema is read from a single inbox item fetched with select *, which serves as a sample
    // of the view structure.
    string folder = "inbox";//we use the schema 'view' query to build the cache
  	int limit=1;
    string select="*";//get everything from the respose
  	Input.SetAttribute("url", connection.GetInput("server"));
  	Input.SetAttribute("limit", limit+"");
    Input.SetAttribute("foldername",folder); 
    Input.SetAttribute("select",select); 
    
    Responses.Clear();
    connection.Run(new FindItemOperation(),Input,this);
  }
  
  public string Describe(){
    string info="";

    return info;
  }

  public void Receive(OperationItem result){
  }
  
}
}
