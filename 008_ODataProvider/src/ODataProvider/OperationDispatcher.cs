/*
 * Routes a named operation to a separate command object by comparing the operationName variable,
 * ignoring case, against five names. GetOAuthAccessToken and RefreshOAuthAccessToken both go to
 * UrlOAuthRequestOperation, and GetOAuthAuthorizationURL goes to UrlOAuthSessionOperation.
 * DownloadDocument goes to LibraryDocumentDownloadOperation, and DownloadAttachment goes to
 * SiteFileDownloadOperation. Each is called with the shared RequestData after Initialize and SSO
 * cookie setup. Any other name falls through without a call or an error, and GetServiceInfo
 * returns null.
 */
namespace ODataProvider {
    using EvdeFen.Sql;
    internal class OperationDispatcher : ODataRequestBuilder, ConnectionCommandBase {
        public string GetServiceInfo() {
            string info = null;
            return info;
        }
        public void Execute(CommandArguments args) {
            this.Initialize(args);
            SsoAuthenticator.ConfigureSsoCookie(this.Connection, args, this.RequestData);
            string operationName = args.GetVariable("operationName");
            // Each flag is true when the name does not match. The call therefore sits in the !flag
            // branch, and the next name is tried in the else branch.
            bool flag = !StringHelper.EqualsIgnoreCase(operationName, "GetOAuthAccessToken");
            if (!flag) {
                args.CallWithInput((ConnectionCommandBase)new UrlOAuthRequestOperation(), this.RequestData);
            } else {
                flag = !StringHelper.EqualsIgnoreCase(operationName, "GetOAuthAuthorizationURL");
                if (!flag) {
                    args.CallWithInput((ConnectionCommandBase)new UrlOAuthSessionOperation(), this.RequestData);
                } else {
                    flag = !StringHelper.EqualsIgnoreCase(operationName, "RefreshOAuthAccessToken");
                    if (!flag) {
                        args.CallWithInput((ConnectionCommandBase)new UrlOAuthRequestOperation(), this.RequestData);
                    } else {
                        flag = !StringHelper.EqualsIgnoreCase(operationName, "DownloadDocument");
                        if (!flag) {
                            args.CallWithInput((ConnectionCommandBase)new LibraryDocumentDownloadOperation(), this.RequestData);
                        } else {
                            flag = !StringHelper.EqualsIgnoreCase(operationName, "DownloadAttachment");
                            if (!flag) {
                                args.CallWithInput((ConnectionCommandBase)new SiteFileDownloadOperation(), this.RequestData);
                            }
                        }
                    }
                }
            }
        }
    }
}
