/*
 * Holds static, process-wide connector settings. The static constructor registers an
 * InsightsProviderFactory with ProviderRegistry and adds two settings to DefaultConnection. It
 * also maps ten upper-case operation names to their implementing types in OperationTypes. As a
 * type initializer it runs once, after the field initializers, before any static member is first
 * used.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using FacebookConnector;
namespace FacebookConnector{internal class OperationRegistry{
 public static bool IsInitialized=false;
 public static bool ShouldValidate=true;
 public static string[]CachedSchemas=null;
 public static string[]SchemaFileNames=new string[]{"CreateInsightSchema.MIROREL",
 "CreateAppInsightSchema.MIROREL"};
 public static ConnectionDictionary<string,Type>OperationTypes=new ConnectionDictionary<string,Type>();
 /// <summary>
 /// Starts null, unlike OperationTypes, so any code reading it has to handle null.
 /// </summary>
 public static ConnectionDictionary<string,Type>OperationTypeOverrides=null;
 public static SettingStore DefaultConnection=new SettingStore();
 static OperationRegistry(){ProviderRegistry.e(new InsightsProviderFactory());DefaultConnection.Register("UseOAuth=*");
 DefaultConnection.Register("HasEmbeddedOAuthToken=True");
 // UPDATEOPERATION maps to FacebookDynamicOperation and CREATEINSIGHTSCHEMA to
 // InsightSchemaCreator, so the key rather than the type name identifies each operation.
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.SELECTOPERATION",typeof(FacebookOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.RETRIEVEINSIGHTS",typeof(RetrieveInsightsOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.INSERTOPERATION",typeof(InsertOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.CREATEAPPINSIGHTSCHEMA",typeof(CreateAppInsightSchemaOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.CREATEINSIGHTSCHEMA",typeof(InsightSchemaCreator));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.GETACCESSTOKEN",typeof(OAuthTokenOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.GETUSERAUTHORIZATIONURL",typeof(AuthUrlOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.UPDATEOPERATION",typeof(FacebookDynamicOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.DELETEOPERATION",typeof(DeleteOperation));
 OperationTypes.o("MELMETRO.FACEBOOKADOOPS.TESTCONNECTION",typeof(FacebookConnectionTester));}}}
