/*
 * Prepares root-level requests: after Initialize it sets a fixed date-time format and the SSO
 * cookie. When a statement is present it switches to an ExpandAllQueryPolicy for the queried
 * table. It then targets ServiceUrl plus _api, caps the select length at 1500 and runs the shared
 * BuildQuery.
 */
using ODataProvider;
using EvdeFen.Sql;

namespace ODataProvider {
  internal class ODataRootHandler : ODataQueryHandler, ConnectionCommandBase {
    new public void HandleRequest( CommandArguments args ) {
      Initialize( args );

      this.SetDateTimeFormat( "yyyy-MM-dd'T'HH:mm:ss.fffzzz" );

      SsoAuthenticator.ConfigureSsoCookie( Connection, args, RequestData );

      EvdeFen.Sql.SqlParser parser = ( EvdeFen.Sql.SqlParser )args.GetContextProperty( "query" );
      if ( parser != null && parser.GetStatement() != null ) {
        Options = new ExpandAllQueryPolicy();
        ( ( ExpandAllQueryPolicy )Options ).SetTableInfo( ColumnProvider.t( Connection, null, null, parser.GetStatement().GetTableName(), true, false ) );
      }

      RequestData.PutValue( "url", ServiceUrl + "_api" );
      RequestData.PutValue( "maxselectlength", "1500" );

      BuildQuery( args );
    }
  }
}
