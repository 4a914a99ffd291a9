/*
 * Retrieves Insights records and emits each one as an output row. Execute calls Start, checks app
 * credentials, stores Request.Fd() in Filter and classifies the query as type 0, 1 or 2. That
 * integer then drives ApplyQueryParameters, SelectSource and EmitRows, so these steps must run in
 * this order. InitializeFromRequest receives Source, QueryParams and this object as row sink;
 * AddRow appends each ResultRow it is handed to Records, which EmitRows later walks.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using FacebookConnector;
namespace FacebookConnector{internal class RetrieveInsightsOperation: RecordPager, IOperation, IRowSink{
 public string GetInfo(){
 StringAppender y=new StringAppender();
 y.Fg("<mirorel:info                     desc='Performs a FacebookOps operation.'>");
 y.Fg("<input name='*'               desc='Inputs may vary for various operations.' />");
 y.Fg("<input name='ID'        desc='An Id representing insight to retrieve.' />");
 y.Fg("<input name='Target'          desc='An Id representing the target you would like to retrieve insights for. This must be the Id of a Domain, an Application, or a Post made by a Page.' />");
 y.Fg("<input name='Period'    desc='Length of the period during which the insights were collected.'/> ");
 y.Fg("<input name='Fromdatetime'    desc='The earliest time for insight data to have been collected.' />");
 y.Fg("<input name='ToDateTime'      desc='The latest time for insight data to have been collected.' />");
 y.Fg("<output name='ID'            desc='The unique identifier of the insight.' other:appwizard='true' /> ");
 y.Fg("<output name='Target'              desc='An Id representing the target you would like to retrieve insights for. This must be the Id of a Domain, an Application, or a Post made by a Page.' />");
 y.Fg("<output name='Name'          desc='The name of the metric.'/> ");
 y.Fg("<output name='Period'        desc='Length of the period during which the insights were collected.'/> ");
 y.Fg("<output name='Description'   desc='Full description of the metric.'/> ");
 y.Fg("<output name='Values'         desc='Individual data points for the insight returned in an XML aggregate. Only returned when not specifying an Id.'    columnsize='5000'/> ");
 y.Fg("<output name='EndTime'        desc='The end time associated with the specific value for the insight. Only returned when specifying an Id.'/>");
 y.Fg("<output name='RowNumber'      desc='The row number of the result.'/>");
 y.Fg("<output name='Value'          desc='The value valid for the given time.'/>");
 y.Fg("<output name='Time'           desc='The most recent date this insight data is relevant for.'/>");
 y.Fg("<output name='*'              desc='Entities may be returned with many values.' />");y.Fg("</mirorel:info>");
 string h=y.ToString();return h;}public void Execute(ActionContext engine){Start(engine);
 // Credentials are checked before any query parameter is built. A PseudoColumns input containing
 // '*' additionally makes RecordPager.CopyRequestParameters work on Filter and Request.
 ValidateAppCredentials(Request,Connection);Filter=Request.Fd();if(!StringHelper.Df(engine.Bm("PseudoColumns")
 ) && engine.Bm("PseudoColumns").IndexOf('*')!=-1)RecordPager.CopyRequestParameters(Filter,Request);
 // DetermineQueryType throws for an Insights table when neither ID nor target is given, so no
 // search is started in that case.
 int type=DetermineQueryType(this.Query,Request);ApplyQueryParameters(type,Connection,QueryParams);SelectSource(type);try{InitializeFromRequest(this.Source,QueryParams,this);}
 catch(HttpClientException ex){throw new HttpClientException(ex);}EmitRows(type);}
 /// <summary>
 /// Throws only when IsApp passes both checks (StringHelper.Df false, StringHelper.Dh with false as
 /// second argument true) and StringHelper.Df flags OAuthClientId or OAuthClientSecret. The Table
 /// comparison ignores case, so "insights" also yields type 1 or 2, and any other table gives 0.
 /// </summary>
 private void ValidateAppCredentials(ActionContext engine,ColumnInfo resource){if(!StringHelper.Df(engine.Bm("IsApp")) && 
 StringHelper.Dh(engine.Bm("IsApp"),false) && (StringHelper.Df(resource.FP("OAuthClientId"))
 || StringHelper.Df(resource.FP("OAuthClientSecret"))))
 {throw ErrorMessages.CreateError("RetrieveInsightsException",
 "You must be using your own Facebook App to create and retrieve App Insights. Specify the OAuthClientId and OAuthClientSecret connection properties.");}
 }private int DetermineQueryType(ColumnInfo resource,ActionContext engine){string table=resource.FP
 ("Table");int val=0;if(StringOps.EqualsIgnoreCase(table,"Insights")){if(!StringHelper.Df(engine.Bm("ID"))){
 // The ID is tested first, so a request carrying both an ID and a target becomes type 2.
 val=2;}else{if(!StringHelper.Df(TargetValue))val=1;else{
 throw ErrorMessages.CreateError("RetrieveInsightsException",
 "Either an Id or a target must be specified to retrieve Insights.");}}}
 // Types 1 and 2 both set Target and IsApp "false", while type 0 leaves QueryParams untouched.
 // Only type 1 adds the insights relation and aggregate settings. The format defaults to "xml" and
 // is otherwise lowercased from the AggregateFormat connection property, so "JSON" becomes "json".
 return val;}private void ApplyQueryParameters(int type,ColumnInfo engine,ColumnInfo resource){
 if(type==2 || type==1){resource.Fc("Target",
 TargetValue);resource.Fc("IsApp","false");if(type==1){
 String format="xml";if(!StringHelper.Df(engine.FP("AggregateFormat")))format=
 engine.FP("AggregateFormat").ToLower();resource.Fc("RelationType",
 "insights");resource.Fc("AggregateFormat",format);
 // These keys pair lowercase values with the name Values, the output column GetInfo declares and
 // EmitRows fills for type 1.
 resource.Fc("RelativeAggregateXPaths#","values");
 resource.Fc("RelativeAggregateXPathName#","Values");}}}
 private void SelectSource(int val){
 // Types 2 and 0 use InsightSearch, and type 1 uses RelationSearch.
 if(val==2 || val==0)Source=new InsightSearch();else if(val==1)
 Source=new RelationSearch();else if(Source==null)Source=new InsightSearch();}
 /// <summary>
 /// For each record, Filter parameters, Target and end_time are handed to Request.Ba first, then
 /// the type-specific fields, then RowNumber, and Request.Fl is called once per record. Since count
 /// is incremented before use, the first row is numbered "1". The loop stops once count reaches
 /// RowLimit when RowLimit is positive.
 /// </summary>
 private void EmitRows(int val){int count=0;ConnectionDictionary<string,string>
 columns=new ConnectionDictionary<string,string>();int cols2=0;int jsonTables2=0;
 while(jsonTables2<base.Records.y()){ResultRow row=(ResultRow)base.Records.X
 (jsonTables2);string[]names2=Filter.FQ();for(int i2=0;
 i2<names2.Length;i2++)Request.Ba(names2[i2],
 Filter.FP(names2[i2]));if(!StringHelper.Df(TargetValue))
 Request.Ba("Target",TargetValue);if(!StringHelper.Df(row.N("end_time"))
 )Request.Ba("EndTime",row.N("end_time"));string val10="";
 // For types 2 and 0, each key returned by row.SK for the value_* pattern becomes a column. When
 // jsons.y() is 0, type 2 instead outputs the value field as DataPoint1. Type 0 also adds Time and
 // Value whenever row.G reports 1 for them.
 if(val==2 || val==0){ElementList jsons=row.SK("value_*");
 if(jsons.y()>0)for(int j=0;j<jsons.y();j++){val10="";
 // Type 2 names keys DataPoint1, DataPoint2 and so on in first-seen order, and columns keeps the
 // mapping across rows. If row one has value_a then value_b, they become DataPoint1 and
 // DataPoint2, and value_a on row two is DataPoint1 again.
 if(val==2){if(columns.ContainsKey((string)jsons.V(j))){
 val10=columns.t((string)jsons.V(j));}else{cols2++;
 val10="DataPoint"+cols2;columns.o((string)jsons.V(j),val10);}}else{
 // Substring(6) drops the six-character prefix, so for type 0 a key value_likes becomes the column
 // likes.
 val10=((string)jsons.V(j)).Substring(6);}Request.Ba(val10,row.N((string)jsons.V(j)));}
 else if(val==2 && row.G("value")==1)Request.Ba("DataPoint1",
 row.N("value"));if(val==0){if(row.G("time")==1)Request.Ba("Time",
 row.N("time"));if(row.G("value")==1)Request.Ba("Value",
 row.N("value"));}}else if(val==1){
 if(row.G("values")==1)Request.Ba("Values",
 row.N("values"));}if(val==1 || val==2){
 // Types 1 and 2 also copy ID, Name, Period and Description when row.G reports 1 for each.
 if(row.G("id")==1)Request.Ba("ID",row.N("ID"));
 if(row.G("Name")==1)Request.Ba("Name",row.N("Name"));
 if(row.G("Period")==1)Request.Ba("Period",
 row.N("Period"));if(row.G("Description")==1)Request.Ba("Description",
 row.N("Description"));}count++;Request.Ba("RowNumber",
 count+"");Request.Fl();if(count>=RowLimit && RowLimit>0)break;jsonTables2++
 ;}}public void AddRow(ColumnInfo a){ResultRow x=((RecordWrapper)a).t();Records.Add(x);}}}
