namespace ceo190K
{
    using System;
    using EvdeFen;
    using Sql = EvdeFen.Sql;
    using System.Data.Common;
    using System.Windows.Forms;

    internal class ExchangeProviderConfig
    {
        /// <summary>
        /// Returns the DataAccess wrapper for the connection.
        /// </summary>
        public static Sql.IDataAccess m(Sql.IDataConnection connection, Sql.DataAccessOptions opts)
        {
            if (opts.Equals(Sql.DataAccessOptions.EnhancedQuery))
            {
                Sql.IDataAccess qp = new ProcedureDataAccess(connection, null);
                Sql.IDataAccess sq = new OP(connection, qp);
                Sql.IDataAccess dt = new HA(connection, sq);
                Sql.IDataAccess ignsa = new EnhancedDataAccess(connection, dt);
                Sql.IDataAccess svc = ignsa;
                if (AL.EqualsIgnoreCase(connection.GetConnectionProperty("schema"), "msgraph"))
                {
                    svc = new GraphDependencyFilterDataAccess(connection, ignsa);
                }
                return new ParameterBindingDataAccess(connection, svc);
            }

            Sql.IDataAccess qpE = new ProcedureDataAccess(connection, null);
            Sql.IDataAccess sqE = new OP(connection, qpE);
            Sql.IDataAccess faE = sqE;
            if (AL.EqualsIgnoreCase(connection.GetConnectionProperty("schema"), "msgraph"))
            {
                Sql.IDataAccess dt = new HA(connection, sqE);
                faE = dt;
            }
            Sql.IDataAccess scsaE = new ParameterBindingDataAccess(connection, faE);

            return scsaE;
        }

        /* Stored Procedures */
        public static TypedHashtable<string, Type> I = new TypedHashtable<string, Type>();
        public static TypedHashtable<string, Type> C = null;
        public static Sql.DbOptionBuilder G = new Sql.DbOptionBuilder();
        static ExchangeProviderConfig()
        {
            /// Setup the DB options
            u(G);

            I.Put("MELMETRO.EXCHANGEADOOPS.SELECT", typeof(ExchangeSelectProcedure));
            I.Put("MELMETRO.EXCHANGEADOOPS.ADD", typeof(ExchangeInsertProcedure));
            I.Put("MELMETRO.EXCHANGEADOOPS.UPDATE", typeof(ExchangeUpdateProcedure));
            I.Put("MELMETRO.EXCHANGEADOOPS.DELETE", typeof(ExchangeDeleteProcedure));

            I.Put("MELMETRO.EXCHANGEADOOPS.INSERTUPDATEATTENDEES", typeof(OperationEWSAddAttendee));
            I.Put("MELMETRO.EXCHANGEADOOPS.EXECUTEOPERATION", typeof(ExchangeBaseOperation));
            I.Put("MELMETRO.EXCHANGEADOOPS.TESTCONNECTION", typeof(ExchangeTestConnectionProcedure));

            I.Put("MELMETRO.OUTLOOKADOOPS.EXECUTESEARCH", typeof(GraphSearchProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.EXECUTEINSERT", typeof(GraphInsertProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.EXECUTEUPDATE", typeof(GraphUpdateProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.EXECUTEDELETE", typeof(GraphDeleteProcedure));

            I.Put("MELMETRO.OUTLOOKADOOPS.LISTTABLES", typeof(GraphListTablesProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.LISTCOLUMNS", typeof(GraphListColumnsProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.LISTVIEWS", typeof(GraphListViewsProcedure));

            I.Put("MELMETRO.OUTLOOKADOOPS.GETOAUTHACCESSTOKEN", typeof(GraphGetOAuthAccessTokenProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.GETOAUTHAUTHORIZATIONURL", typeof(GraphGetOAuthAuthorizationUrlProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.GETADMINOAUTHAUTHORIZATIONURL", typeof(GraphGetAdminOAuthAuthorizationUrlProcedure));

#if CREATESCHEMA // Xg, which writes a table's schema file, is not in the first commit
            I.Put("MELMETRO.COREOPS.CREATESCHEMA", typeof(Xg));
#endif
            I.Put("MELMETRO.OUTLOOKADOOPS.ADDATTACHMENTS", typeof(GraphAddAttachmentsProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.DISMISSEVENTREMINDER", typeof(GraphDismissEventReminderProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.DOWNLOADATTACHMENTS", typeof(GraphDownloadAttachmentsProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.FORWARDMAIL", typeof(GraphForwardMailProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.MOVEMAIL", typeof(GraphMoveMailProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.REPLYTOMESSAGE", typeof(GraphReplyToMessageProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.RESPONDTOEVENT", typeof(GraphRespondToEventProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.SENDMAIL", typeof(GraphSendMailProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.SNOOZEEVENTREMINDER", typeof(GraphSnoozeEventReminderProcedure));
            I.Put("MELMETRO.OUTLOOKADOOPS.TESTCONNECTION", typeof(GraphTestConnectionProcedure));
        }

        /// <summary>
        /// Sets up the options for rows and tables for the package. 
        /// </summary>
        public static void u(Sql.DbOptionBuilder optionsbldr)
        {
            optionsbldr.Config(Sql.DbOptions.UseNewResultSetPolicy, true);
            optionsbldr.Config(Sql.DbOptions.CatalogViewsToShow, new String[] { "Tables", "Views", "Columns" });
            optionsbldr.Config(Sql.DbOptions.AllowMultipleSchemas, true);
            optionsbldr.Config(Sql.DbOptions.HasEmbeddedOAuthToken, true);
            optionsbldr.Config(Sql.DbOptions.UseOAuth, "*");

            optionsbldr.Config(Sql.DbOptions.ProviderOptionsExtensionClass, typeof(ExchangeSchemaOptions));
        }
    }
}
