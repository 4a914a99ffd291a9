/*
 * Runs DeleteEntity's delete after SSO cookie setup, with the request URL set to the service URL
 * plus "_api".
 */
namespace ODataProvider {
    using EvdeFen.Sql;
    using System.Web;
    internal class DeleteEntityWithApiUrl : DeleteEntity, ConnectionCommandBase {
        public void Execute(CommandArguments args) {
            this.Initialize(args);
            SsoAuthenticator.ConfigureSsoCookie(this.Connection, args, this.RequestData);
            this.RequestData.PutValue("url", this.ServiceUrl + "_api");
            this.RunDelete(args);
        }
    }
}
