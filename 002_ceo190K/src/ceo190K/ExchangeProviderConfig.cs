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
                if (AL.tS(connection.GetConnectionProperty("schema"), "msgraph"))
                {
                    svc = new GraphDependencyFilterDataAccess(connection, ignsa);
                }
                return new ParameterBindingDataAccess(connection, svc);
            }

            Sql.IDataAccess qpE = new ProcedureDataAccess(connection, null);
            Sql.IDataAccess sqE = new OP(connection, qpE);
            Sql.IDataAccess faE = sqE;
            if (AL.tS(connection.GetConnectionProperty("schema"), "msgraph"))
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

            I.tk("MELMETRO.EXCHANGEADOOPS.SELECT", typeof(ExchangeSelectProcedure));
            I.tk("MELMETRO.EXCHANGEADOOPS.ADD", typeof(ExchangeInsertProcedure));
            I.tk("MELMETRO.EXCHANGEADOOPS.UPDATE", typeof(ExchangeUpdateProcedure));
            I.tk("MELMETRO.EXCHANGEADOOPS.DELETE", typeof(ExchangeDeleteProcedure));

            I.tk("MELMETRO.EXCHANGEADOOPS.INSERTUPDATEATTENDEES", typeof(OperationEWSAddAttendee));
            I.tk("MELMETRO.EXCHANGEADOOPS.EXECUTEOPERATION", typeof(ExchangeBaseOperation));
            I.tk("MELMETRO.EXCHANGEADOOPS.TESTCONNECTION", typeof(ExchangeTestConnectionProcedure));

            I.tk("MELMETRO.OUTLOOKADOOPS.EXECUTESEARCH", typeof(GraphSearchProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.EXECUTEINSERT", typeof(GraphInsertProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.EXECUTEUPDATE", typeof(GraphUpdateProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.EXECUTEDELETE", typeof(GraphDeleteProcedure));

            I.tk("MELMETRO.OUTLOOKADOOPS.LISTTABLES", typeof(GraphListTablesProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.LISTCOLUMNS", typeof(GraphListColumnsProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.LISTVIEWS", typeof(GraphListViewsProcedure));

            I.tk("MELMETRO.OUTLOOKADOOPS.GETOAUTHACCESSTOKEN", typeof(GraphGetOAuthAccessTokenProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.GETOAUTHAUTHORIZATIONURL", typeof(GraphGetOAuthAuthorizationUrlProcedure));
            I.tk("MELMETRO.OUTLOOLADOOPS.GETADMINOAUTHAUTHORIZATIONURL", typeof(GraphGetAdminOAuthAuthorizationUrlProcedure));

#if CREATESCHEMA // Xg, which writes a table's schema file, is not in the first commit
            I.tk("MELMETRO.COREOPS.CREATESCHEMA", typeof(Xg));
#endif
            I.tk("MELMETRO.OUTLOOKADOOPS.ADDATTACHMENTS", typeof(GraphAddAttachmentsProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.DISMISSEVENTREMINDER", typeof(GraphDismissEventReminderProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.DOWNLOADATTACHMENTS", typeof(GraphDownloadAttachmentsProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.FORWARDMAIL", typeof(GraphForwardMailProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.MOVEMAIL", typeof(GraphMoveMailProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.REPLYTOMESSAGE", typeof(GraphReplyToMessageProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.RESPONDTOEVENT", typeof(GraphRespondToEventProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.SENDMAIL", typeof(GraphSendMailProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.SNOOZEEVENTREMINDER", typeof(GraphSnoozeEventReminderProcedure));
            I.tk("MELMETRO.OUTLOOKADOOPS.TESTCONNECTION", typeof(GraphTestConnectionProcedure));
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
