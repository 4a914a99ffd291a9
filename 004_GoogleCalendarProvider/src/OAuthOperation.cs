/*
 * Sends the context's operation value to one of two OAuth executors, GetOAuthAccessTokenOperation
 * or GetOAuthAuthorizationUrlOperation. Before the executor runs, Execute copies the user-facing
 * settings onto the lowercase parameter names. It runs the executor with this class as the result
 * handler and turns a 401 failure into a clearer error. HandleRecord renames the returned fields
 * to their output column names.
 */
using EvdeFen.Sql;
using System;
namespace GoogleCalendarProvider {
	internal class OAuthOperation : OperationBase, Document, IResultHandler {
		/// <summary>
		/// Each non-empty field is copied under its output name, and a matching ggl: selector is
		/// set; empty fields are skipped.
		/// </summary>
		public void HandleRecord(HttpHeaderSet record)
        {
			bool flag = !ConnectionStringUtil.IsNullOrEmpty(record.getValue("authtoken"));
			if (flag) {
				record.setValue("OAuthAccessToken", record.getValue("authtoken"));
				record.setSelector("ggl:authtoken");
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(record.getValue("refresh_token"));
			if (flag) {
				record.setValue("OAuthRefreshToken", record.getValue("refresh_token"));
				record.setSelector("ggl:refresh_token");
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(record.getValue("expires_in"));
			if (flag) {
				record.setValue("ExpiresIn", record.getValue("expires_in"));
				record.setSelector("ggl:expires_in");
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(record.getValue("url"));
			if (flag) {
				record.setValue("URL", record.getValue("url"));
				record.setSelector("ggl:url");
			}
			this.b.next();
		}
		public string GetRootElement()
        {
			return "";
		}
		public void Execute(HttpClientHelper context)
        {
			this.g(context);
			string text = context.getValue("operation");
			Document executor = null;
			// The operation value must be present, because Equals is called on it. Any name other
			// than the two listed raises OAuthException.
			bool flag = !text.Equals("googleauthGetOAuthAccessToken");
			if (!flag) {
				executor = new GetOAuthAccessTokenOperation();
			}
			else {
				bool flag2 = !text.Equals("googleauthGetOAuthAuthorizationURL");
				if (!flag2) {
					executor = new GetOAuthAuthorizationUrlOperation();
				}
				else {
					throw ProviderErrors.CreateException("OAuthException", "Unknown operation: {0}", new object[]{
						text
					});
				}
			}
			// The settings are translated first so that the executor sees the lowercase keys.
			this.ApplyAuthSettings(this.dqz);
			try {
				context.executeDocument(executor, this.dqz, this);
			}
			catch (KeywordException ex)
            {
				// Only failures whose message contains 401 Unauthorized are replaced; all other
				// failures are rethrown.
				bool flag3 = ex.w().Contains("401 Unauthorized");
				if (flag3) {
					throw ProviderErrors.CreateException("401", "Authorization process failed. Please check for missing or invalid OAuth credentials.", new object[0]);
				}
				throw ex;
			}
		}
		/// <summary>
		/// Copies each non-empty setting to the name read by the OAuth executors, uppercasing
		/// AuthMode, ApprovalPrompt, ResponseType and AccessType. Empty settings are skipped and
		/// leave any existing value alone.
		/// </summary>
		private void ApplyAuthSettings(HttpHeaderSet settings)
        {
			bool flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("AuthMode"));
			if (flag) {
				settings.setValue("authmode", settings.getValue("AuthMode").ToUpper());
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("Scope"));
			if (flag) {
				settings.setValue("scope", settings.getValue("Scope"));
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("CallbackURL"));
			if (flag) {
				settings.setValue("redirect_uri", settings.getValue("CallbackURL"));
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("ApprovalPrompt"));
			if (flag) {
				settings.setValue("approval_prompt", settings.getValue("ApprovalPrompt").ToUpper());
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("ResponseType"));
			if (flag) {
				settings.setValue("response_type", settings.getValue("ResponseType").ToUpper());
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("AccessType"));
			if (flag) {
				settings.setValue("access_type", settings.getValue("AccessType").ToUpper());
			}
			// This check runs after AccessType has been copied, so in APP mode access_type ends as
			// OFFLINE even if AccessType was given.
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("authmode"));
			if (flag) {
				string text = settings.getValue("authmode");
				bool flag2 = StringHelper2.EqualsIgnoreCase(text, "APP");
				if (flag2) {
					settings.setValue("access_type", "OFFLINE");
				}
			}
			// The refresh token and the Verifier, which is sent as code, are passed through
			// unchanged.
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("OAuthRefreshToken"));
			if (flag) {
				settings.setValue("refreshToken", settings.getValue("OAuthRefreshToken"));
			}
			flag = !ConnectionStringUtil.IsNullOrEmpty(settings.getValue("Verifier"));
			if (flag) {
				settings.setValue("code", settings.getValue("Verifier"));
			}
		}
	}
}
