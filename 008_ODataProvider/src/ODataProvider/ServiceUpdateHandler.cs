/*
 * Runs the inherited update against the service's _api endpoint, addressing entities by key and
 * setting up an SSO cookie.
 */
using System.Data.Common;
using EvdeFen.Sql;
using EvdeFen;

namespace ODataProvider {
  class ServiceUpdateHandler: ODataUpdateHandler, ConnectionCommandBase {
    public void Process(CommandArguments args) {
      Initialize(args);
      UseIdUrl = false;
      SsoAuthenticator.ConfigureSsoCookie(Connection, args, RequestData);

      RequestData.PutValue("url", ServiceUrl + "_api");
      this.ExecuteUpdate(args);
    }
  }
}
