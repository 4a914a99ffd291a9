/*
 * Registers the provider's database options under "rest", covering the metadata collections it
 * exposes, the query evaluator type and the OAuth settings, and derives the schema name from the
 * connection.
 */
namespace ODataProvider {
  internal class RestProviderOptions : ProviderOptionsExtension {
    public override void Initialize() {
      EvdeFen.Sql.DbOptionBuilder options = new EvdeFen.Sql.DbOptionBuilder();
      ConfigAccess.q(options);
      options.Config(EvdeFen.Sql.DbOptions.MetadataCollections, new string[] { "Tables", "Views", "Columns", "Procedures", "SPParameters" });
      options.Config(EvdeFen.Sql.DbOptions.QueryEvaluation, typeof(CountFormulaAwareEvaluator));
      options.Config(EvdeFen.Sql.DbOptions.UseOAuth, "*");
      options.Config(EvdeFen.Sql.DbOptions.HasEmbeddedOAuthToken, true);
      // All options are set on the builder before it is handed to Y with the key "rest".
      Y("rest", options);
    }

    protected internal override string GetSchemaName() {
      // The schema comes from the "schema" connection property as passed through StringHelper.ToLowerCase.
      return StringHelper.ToLowerCase(GetDataConnection().GetConnectionProperty("schema"));
    }
  }
}
