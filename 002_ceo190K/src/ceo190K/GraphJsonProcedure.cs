using EvdeFen.Sql;


namespace ceo190K{
/// <summary>
/// Base class for commands sent as JSON requests to the service
/// </summary>
internal class GraphJsonProcedure:ODataRequestBuilder,IOperation{
  protected internal string g;
	protected internal string M;
	protected internal string f;
  protected internal string Q;
	protected internal string O;
  public void Run(OperationContext context){
		// The steps run in this order: set up and resolve the route, let the subclass build g and
		// M, send the request, then publish the results.
		o(context);
    gs();
    E();
		gJ();
  }
  
  public virtual void o(OperationContext context){
    Initialize(context);
    GraphHelpers.SetAccessToken(Input);
    ResolveRoute((ExchangeDataConnection)context.GetObject("connection"));

    //all commands here are the same operation
    f="POST";
  }

  public virtual void gs(){
    // Subclasses must override this to set the request target g and, optionally, the body M.
    throw new OperationException("500","Method must be overriden!");
  }
  
  public virtual void E(){
    OperationItem input=Input;
  	AL.SetErrorPaths(input, ODataErrorPaths.r, ODataErrorPaths.g);

    HttpRequestSettings request = new HttpRequestSettings(input);

    request.SetUrl(g);
    request.SetAccept("application/json");
    request.SetContentType("application/json");

    //pass the bearer token here
    request.SetAuthorization("Bearer " + input.GetAttribute("oauthaccesstoken"));

    HttpExchange client=new HttpExchange(request);

    if(!AL.IsNullOrEmpty(M)){
	    client.SetBody(M);
    }

    try{
      Q=new HttpRequestRunner().H(client,f);
    }finally{
			client.Release();
    }
  }
  
  public virtual void gJ(){
    Context.SetOutput("Success","true");
    Context.Publish();
  }

	/// <summary>
	/// routes the request to users/{UserId}/ if UserId is in the connection, to groups/{GroupId}/ if GroupId is, otherwise to me/
	/// </summary>
 
  private void ResolveRoute(ExchangeDataConnection connection){
    // If GraphSignIn.r holds for this connection, UserId is required, and the query fails when it is
    // empty.
    if(GraphSignIn.IsApplication(connection) && AL.IsNullOrEmpty(connection.GetConnectionProperty("UserId"))){
      throw GraphResources.K("500","Required Input or Connection Property: [{0}] is missing, or not supported by this query.",new object[]{"UserId"});
    }

		// UserId and GroupId cannot both be set, because the route prefix can name only one
		// mailbox owner.
		if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("UserId")) && !AL.IsNullOrEmpty(connection.GetConnectionProperty("GroupId"))) {
			throw GraphResources.K("500", "Only one of the properties UserId or GroupId should be specified in the connection string.", new object[] {});
		}
    
		if(!AL.IsNullOrEmpty(connection.GetConnectionProperty("UserId"))){
			O="users/"+connection.GetConnectionProperty("UserId")+"/";
		}else if(!AL.IsNullOrEmpty(connection.GetConnectionProperty("GroupId"))){
			O="groups/"+connection.GetConnectionProperty("GroupId")+"/";
		}else{
			O="me/";
		}
	
  }
  
  public string Describe(){
    string info=null;
		return info;
  }
}
}
