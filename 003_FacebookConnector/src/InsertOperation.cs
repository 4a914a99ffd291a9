/*
 * Performs an insert through RecordPager. Execute calls Start and may apply a page token before
 * FetchRows. It then validates the inputs and fills QueryParams with the target and the writable
 * columns. Finally it passes a WallPostInserter, with this object as row sink, to
 * InitializeFromRequest and calls BuildPage. AddRow appends each ResultRow handed to it to
 * Records.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using FacebookConnector;
namespace FacebookConnector{
	internal class InsertOperation: RecordPager, IOperation, IRowSink{
 		public string GetInfo(){
			StringAppender t=new StringAppender();
			t.Fg("<mirorel:info                     desc='Performas a FacebookOps operation.'>");
			t.Fg("<input name='*'               desc='There may be many inputs specified for many different column names.' />");
			t.Fg("<output name='id'             desc='Id of the returned entity.' />");
			t.Fg("<output name='*'              desc='Entities may be returned with many values.' />");
			t.Fg("</mirorel:info>");
			string z=t.ToString();
			return z;
		}
		public void Execute(ActionContext engine){
			Start(engine);
			// The page token is applied to Request and QueryParams only when
			// RequestDefaults.ShouldAuthenticateAsPage holds for the connection, and always before
			// FetchRows.
			if(RequestDefaults.ShouldAuthenticateAsPage(Connection))RequestDefaults.ApplyPageToken(Request,Connection,QueryParams);
			FetchRows();
			// Validation runs before QueryParams receives its target, so any of its errors is
			// raised before InitializeFromRequest is reached.
			ValidateInputs(Request,Connection);
			QueryParams.Fc("Target",TargetValue);
			// Only for the adreportschedules relation is the account id also stored, under a
			// lowercase target key beside the Target value set just above.
			if("adreportschedules".Equals(engine.Bm("relationtype")))
				QueryParams.Fc("target",engine.Bm("accountid"));
			CopyWritableColumns();
			try{InitializeFromRequest(new WallPostInserter(),QueryParams,this);}
			catch(HttpClientException ex){throw new HttpClientException(ex);}
			BuildPage();
		}
		/// <summary>
		/// The target comes from RequestDefaults.GetTarget, with defaulttarget as a fallback.
		/// Checks run in order (access token, required target, account id for adreportschedules)
		/// and the first failing one throws.
		/// </summary>
		private void ValidateInputs(ActionContext x,ColumnInfo y){
			bool o=false;
			if(!StringHelper.Df(x.Bm("targetrequired"))){
				o=StringHelper.Dh(x.Bm("targetrequired"),false);
			}
			string n=RequestDefaults.GetTarget(x,y);
			if(StringHelper.Df(n) && !StringHelper.Df(x.Bm("defaulttarget"))){
				n=x.Bm("defaulttarget");
			}
			if(StringHelper.Df(RequestDefaults.GetAccessToken(y))){
				throw ErrorMessages.CreateError("InsertOperationException",
				 "The OAuth Access Token must be specified to perform this operation.");
			}
			if(o && StringHelper.Df(n)){
				throw ErrorMessages.CreateError("InsertOperationException",
				 "A target must be specified to perform this operation.");
			}
			if("adreportschedules".Equals(x.Bm("relationtype")))
				if(StringHelper.Df(x.Bm("accountid")))
					throw ErrorMessages.CreateError("InsertOperationException", "You must specify an AdAccountId to schedule a report.");
		}
		/// <summary>
		/// An argument that is not a RecordWrapper makes this cast throw InvalidCastException.
		/// </summary>
		public void AddRow(ColumnInfo a){
			ResultRow x=((RecordWrapper)a).t();
			Records.Add(x);
		}
	}
}
