/*
 * Builds two provider option sets and passes each to j, keyed "ews" and "msgraph"; yq lowercases
 * the connection's schema property after AL.DefaultIfEmpty with "ews" as the fallback. Both sets
 * start from the options ExchangeProviderConfig.u writes: the first copies
 * ExchangeProviderConfig.G, which that class's static constructor fills through u, and the second
 * calls u on a fresh builder. Each set then adds its own date formats, normalization, required and
 * sensitive properties, and query slicer.
 */
namespace ceo190K
{
    using System;
    using EvdeFen;
    using Sql = EvdeFen.Sql;
    using System.Data.Common;
    using System.Windows.Forms;


    internal class ExchangeSchemaOptions : ProviderOptionsExtension
    {
        public override void Initialize()
        {
            Sql.DbOptionBuilder optionsbldr = new Sql.DbOptionBuilder();
            // Copy comes first, so the Config calls below are applied after the shared base
            // options.
            optionsbldr.Copy(ExchangeProviderConfig.G);
            /// You can override any options here you want. 
            optionsbldr.Config(Sql.DbOptions.NormalizationOptions, Sql.NormalizationOption.AddToDefaultNormalizations("-CriteriaWithSubQuery"));
            optionsbldr.Config(Sql.DbOptions.DateTimeFormats, new String[] { "yyyy-MM-dd'T'HH:mm:sszzz", "dd/MM/yyyy hh:mmaa", "yyyy-MM-ddZZZZ" });
            /// authentication properties for X* type authentication
            optionsbldr.Config(Sql.DbOptions.XAuthProperties, "User,Password");
            optionsbldr.Config(Sql.DbOptions.RequiredProperties, new String[] { "ImpersonationUser", "ImpersonationType", "SendMeetingInvitations", "ParentFolderName" });
            optionsbldr.Config(Sql.DbOptions.QuerySlicer, new EwsQuerySlicer());
            optionsbldr.Config(Sql.DbOptions.SensitiveProperties, new String[] { "User", "Server" });
            this.j("ews", optionsbldr);
            Sql.DbOptionBuilder optionsbldr1 = new Sql.DbOptionBuilder();
            ExchangeProviderConfig.u(optionsbldr1);
            // The Graph set uses one date format, with milliseconds, in place of the three EWS
            // formats.
            optionsbldr1.Config(Sql.DbOptions.DateTimeFormats, new String[] { "yyyy-MM-dd'T'HH:mm:ss.fffzzz" });
            optionsbldr1.Config(Sql.DbOptions.NormalizationOptions, Sql.NormalizationOption.DEFAULT_NORMALIZATIONS);

            optionsbldr1.Config(Sql.DbOptions.SQLCapabilityCriteria, QueryEvaluatorBase.Q);
            optionsbldr1.Config(Sql.DbOptions.QueryEvaluation, typeof(GraphCapabilityEvaluator));
            optionsbldr1.Config(Sql.DbOptions.SensitiveProperties, new String[] { "Tenant" });
            optionsbldr1.Config(Sql.DbOptions.QuerySlicer, new GraphQuerySlicer());
            optionsbldr1.Config(Sql.DbOptions.RequiredProperties, new String[] { "UserId", "GroupId", "Filter", "QueryOptions", "InlineColumns", "InlineData", "DirectUrl" });
            this.j("msgraph", optionsbldr1);
        }

        protected internal override String yq()
        {
            // Lowercasing turns a schema of "MSGraph" into "msgraph", the same text as the key
            // used above.
            return AL.DefaultIfEmpty(GetConnection().GetConnectionProperty("schema"), "ews").ToLower();
        }
    }
}
