/*
 * Three commands each fetch one Twitter endpoint and hand the JSON to the shared row-reading code
 * in the base class. Each Execute stores the operation context in Connection, runs its loader, and
 * rewraps any failure as an ApiException carrying the original message. Each loader configures
 * authentication first, because that builds the Requester the request travels through, and then
 * issues a GET with no parameters or body. The audiences command also resolves an ads account id
 * and registers itself as the resumable for paged reading.
 */
using System;

namespace Twitter.Connector
{
	internal class AccountSettingsConnector : TwitterConnectorBase, ICommand {		
		public void Execute(IOperationContext context) {
			// Must be set before LoadSettings, since ConfigureAuthentication and ExecuteRequest
			// both read from Connection.
			Connection = context;
			try {
				this.LoadSettings(Connection.GetExecutionContext());
			} catch(Exception ex) {
				throw new ApiException(StringHelper.GetMessage(ex));
			}
		}
		
		private void LoadSettings(ExecutionContext2 executionContext) {
			ConfigureAuthentication();

			string url = "https://api.twitter.com/1.1/account/settings.json";
			
			RequestInfo info = new RequestInfo(executionContext);
			RequestBuilder builder = new RequestBuilder(info);
			
			string response = this.ExecuteRequest(builder, info, executionContext, "GET", url, new ItemBag(), null);

			// Settings come back as a single JSON object, so rows are read at the /json root.
			RunJsonQuery(response, "/json", builder.GetUrl());
		}
		
		public string GetMirorelInfo() {
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info desc='Shows general information about the currently authenticated user.'>");
			builder.Append(AuthInputs);	
			builder.Append(CommonInputs);
			builder.Append(AccountSettingsSchema(""));
			builder.Append("</mirorel:info>");
			string info = builder.ToString();
			return info;
		}
	}			
			
	internal class AdsAccountsConnector : TwitterConnectorBase, ICommand {
		internal static char[] Delimiters;

		public void Execute(IOperationContext context) {
			Connection = context;
			try {
				LoadAccounts(Connection.GetExecutionContext());
			} catch(Exception ex) {
				throw new ApiException(StringHelper.GetMessage(ex));
			}
		}
		private void LoadAccounts(ExecutionContext2 executionContext) {
			ConfigureAuthentication();
			string url = "https://ads-api.twitter.com/6/accounts/";
			
			RequestInfo info = new RequestInfo(executionContext);
			RequestBuilder builder = new RequestBuilder(info);
			
			string response = this.ExecuteRequest(builder, info, executionContext, "GET", url, new ItemBag(), null);

			// Accounts sit under a data array; GetAccountId in the base class runs this command
			// and takes the id from the first row.
			RunJsonQuery(response, "/json/data", builder.GetUrl());
		}

		public string GetMirorelInfo() {
			string info = "";
			return info;
		}
	}
	
	internal class AvailableAudiencesConnector : TwitterConnectorBase, ICommand, IResumable {
		private string accountId;
		public void Execute(IOperationContext context) {
			Connection = context;
			try {
				this.LoadAudiences(Connection.GetExecutionContext());
			} catch(Exception ex) {
				throw new ApiException(StringHelper.GetMessage(ex));
			}
		}

		private void LoadAudiences(ExecutionContext2 executionContext) {
			ConfigureAuthentication();
			accountId = GetAccountId(Connection);
			string url = "https://ads-api.twitter.com/6/insights/accounts/" + accountId + "/available_audiences"; 
			
			RequestInfo info = new RequestInfo(executionContext);
			RequestBuilder builder = new RequestBuilder(info);
			
			string response = this.ExecuteRequest(builder, info, executionContext, "GET", url, new ItemBag(), null);

			// Unlike the other two loaders, this passes itself as the IResumable, which
			// RunMappedQuery registers with the reader.
			RunPagedQuery(response, "/json/data", builder.GetUrl(), this);
		}
		
		public void SetNextPage(IOperationContext context) {
			// Writes the accountId field set in LoadAudiences, so it only carries a value after
			// that loader has run.
			context.SetOutput("accountId", accountId);
	        context.Next();
	    }
	    public void OnResponse(IResultSink<ExecutionContext2> sink) {
	    }
		
		public string GetMirorelInfo() {
			string info = "";
			return info;
		}
	}
}
