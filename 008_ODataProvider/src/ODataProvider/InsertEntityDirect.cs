/*
 * After Initialize, turns off id URLs, ETags and the trailing slash, sets up the SSO cookie,
 * points the URL at the service URL plus "_api", then runs InsertEntity's insert.
 */
namespace ODataProvider {
    using EvdeFen.Sql;
    internal class InsertEntityDirect : InsertEntity, ConnectionCommandBase {
        public void Execute(CommandArguments args) {
            this.Initialize(args);
            this.UseIdUrl = false;
            this.UseETags = false;
            this.AppendSlash = false;
            SsoAuthenticator.ConfigureSsoCookie(this.Connection, args, this.RequestData);
            this.RequestData.PutValue("url", this.ServiceUrl + "_api");
            this.RunInsert(args);
        }
    }
}
