/*
 * Defines the operations that test a connection, update entities and upload photos or videos, plus
 * the configuration that maps operation names to handler types, builds the layered data access
 * chain and sets connector options. Each operation first prepares its base state with Begin or
 * Configure. It then fills RequestParams and passes them, with a worker object, to b.eD or
 * RunRequest. ConnectorConfiguration's static constructor runs once, filling optionBuilder and
 * OperationTypes, whose keys are upper-case names such as MELMETRO.FACEBOOKADOOPS.UPLOADPHOTO.
 */
using System;
using System.IO.Compression;
using System.Management;
using System.Net.Sockets;
using System.Net.Security;
using System.Windows;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Linq;
using EvdeFen.Sql;
using System.Data.CData.Facebook;

namespace FacebookConnector {
  class TestConnectionOperation  : ReportRequestBase , IRequestHandler {
    public void Execute(IRequestContext b) {
			Begin(b);
			
			TestConnection(b, this.RequestParams);
		
    }
    
    /// <summary>
    /// A set AccessToken leads to a one-row relation search on "me". Target, RelationType and Limit
    /// are written into c itself, so the caller's parameters are changed. Any exception from that
    /// search, including the cast when b is not a CommandRunner, becomes a TestConnectionException
    /// with its text as {0}. A missing token fails at once with the help message and no request.
    /// </summary>
    public void TestConnection (IRequestContext b,IParameterBag c){
			bool i = Strings.IsNullOrEmpty(c.GetValue("AccessToken"));
			if ( !i ){
				
				try {
					c.Set("Target", "me");
					c.Set("RelationType", "");
					c.Set("Limit", "1");
					((CommandRunner)b).eD(new RelationSearch(),c);
				} catch (Exception h) {
					throw MessageLocalizer.CreateException("TestConnectionException", "Could not authenticate to Facebook: {0}.", Strings.LT(h));
				}
				
			} else { 
				throw MessageLocalizer.CreateException("TestConnectionException", "Could not authenticate to Facebook. Refer to the help documentation for instructions on authenticating to Facebook.");
			}
		}

    /// <summary>
    /// Returns an empty description, while the upload operations return null.
    /// </summary>
    public string GetDescription() {
    		string ret = "";return ret;
    }
  }

  
  class UpdateOperation : ReportRequestBase , IRequestHandler, IResponseSink {
    public void Execute(IRequestContext b) {
			
		Begin(b);
		
		// AccessTokenHelper.x runs only when AccessTokenHelper.y(Connection) returns true, since g
		// is its negation and the branch tests !g.
		bool g = !AccessTokenHelper.y(Connection);
		if ( !g ){
			AccessTokenHelper.x(Context, Connection, RequestParams);
		}
		// Columns are loaded and fields prepared before the request runs. This object is passed as
		// the sink whose CollectResult receives the results, and Run(true) comes last.
		LoadColumns();
		
		TryPrepareFields();
		try {
			RunRequest(new FacebookObjectUpdater(), RequestParams, this);
		} catch (ConnectorException ex) {
			throw new ConnectorException(ex);
		};
		Run(true);
		
    }

	

    public string GetDescription() {
       var sb = new TextBuilder();
        sb.Append(@"<mirorel:info                     desc='Performs a FacebookOps operation.'>");
          sb.Append(@"<input name='*'               desc='There may be many inputs specified for many different column names.' />");
    	  sb.Append(@"<output name='id'             desc='Id of the returned entity.' />");
    	  sb.Append(@"<output name='*'              desc='Entities may be returned with many values.' />");
        sb.Append(@"</mirorel:info>");
    		string ret = sb.ToString();return ret;
    }
    
    
		/// <summary>
		/// b must also implement IResultRowSource, or the cast throws InvalidCastException; the row
		/// it yields is added to Rows.
		/// </summary>
		public void CollectResult(IParameterBag b) {
			IResultRow v = ((IResultRowSource)b).F();
			Rows.Add(v);
    }
  }

  
  class UploadPhotoOperation : ReportRequestBase , IRequestHandler {
    public void Execute(IRequestContext b) {
			
			// URL wins when both URL and FileSource are set, and OverrideContentType is cleared
			// only for a file source. The Publish input is passed on under the name "published".
			Configure(b,true);
			var fileSource = b.GetInput("FileSource");
			var url = b.GetInput("URL");
	
			if ( Strings.IsNullOrEmpty(url) && Strings.IsNullOrEmpty(fileSource) ){
				// This message has no entry in MessageLocalizer's table; "photos" fills {0}.
				throw MessageLocalizer.CreateException("","Either the URL or the Filesource needs to be specified to upload {0}.","photos");
			}
			
			if(Strings.IsNullOrEmpty(url)){
				RequestParams.Set("Source",fileSource);
				RequestParams.Set("OverrideContentType","");
			}else{
				RequestParams.Set("Source",url);
			}
			
			RequestParams.Set("Target",b.GetInput("Target"));
			RequestParams.Set("MediaType","photos");
			RequestParams.Set("caption",b.GetInput("caption"));
			RequestParams.Set("published",b.GetInput("Publish"));
			
			b.eD(new FacebookMediaUploader(), RequestParams);
			
    }

    public string GetDescription() {
    		// Returns null rather than an XML description.
    		string ret = null;return ret;
    }
  
  }

  
  class UploadVideoOperation : ReportRequestBase , IRequestHandler {
    public void Execute(IRequestContext b) {
			
			// Same preparation as UploadPhotoOperation, with the title input in place of
			// published.
			Configure(b,true);
			var fileSource = b.GetInput("FileSource");
			var url = b.GetInput("URL");
	
			if ( Strings.IsNullOrEmpty(url) && Strings.IsNullOrEmpty(fileSource) ){
				throw MessageLocalizer.CreateException("","Either the URL or the Filesource needs to be specified to upload {0}.","videos");
			}
			
			if(Strings.IsNullOrEmpty(url)){
				RequestParams.Set("Source",fileSource);
				RequestParams.Set("OverrideContentType","");
			}else{
				RequestParams.Set("Source",url);
			}
			
			RequestParams.Set("Target",b.GetInput("Target"));
			RequestParams.Set("MediaType","videos");
			RequestParams.Set("caption",b.GetInput("caption"));
			RequestParams.Set("title",b.GetInput("title"));
			
			try {
				b.eD(new FacebookMediaUploader(), RequestParams);
			} catch (FilterException e) {
				// A FilterException whose text contains "unknown error occurred" is replaced by
				// one with key "500" and a retry message. Any other FilterException is rethrown,
				// and other exception types pass through untouched.
				if ( Strings.vH(Strings.LT(e)).Contains("unknown error occurred")){
				throw MessageLocalizer.CreateException("500","Facebook could not upload the media. Please try again later.","");
				}else{
					throw e;
				}
			}
			
    }

		public string GetDescription() {
	  		string ret = null;return ret;
  		}
  }

  class ConnectorConfiguration  {
    /// <summary>
    /// A dictionary relating method names to handler classes.
    /// </summary>
    public static SqlParserCache<string, Type> OperationTypes = new SqlParserCache<string, Type>();

    public static SqlParserCache<string, Type> FallbackType = null;


  /// <summary>
  /// Wraps the connection in layers, each built on the one before: MetadataConnection,
  /// ParameterBindingAccess, OAuthConnection, then EnhancedSqlMarker only for EnhancedQuery, and
  /// OutermostDataAccess outermost. Both branches pass the same b to every layer.
  /// </summary>
  public static IDataAccess CreateDataAccess(IDataConnection b, DataAccessOptions c) {
    		  if ( DataAccessOptions.EnhancedQuery == c ){
              var metadata = new MetadataConnection(b, null); var inner = new ParameterBindingAccess(b,metadata); var oauth = new OAuthConnection(b,inner); var enhanced = new EnhancedSqlMarker(b,oauth); 
              return new OutermostDataAccess(b,enhanced);                    
          } else {
                var metadata = new MetadataConnection(b, null); 
                var inner = new ParameterBindingAccess(b,metadata); 
                var oauth = new OAuthConnection(b,inner); 
                return new OutermostDataAccess(b,oauth);
          }	 
  }

    public static DbOptionBuilder optionBuilder = new DbOptionBuilder();
    /// <summary>
    /// Static field initializers run before this static constructor body, so OperationTypes and
    /// optionBuilder already exist when it fills them. The custom procedure names
    /// CreateInsightSchema and CreateAppInsightSchema correspond to the CREATEINSIGHTSCHEMA and
    /// CREATEAPPINSIGHTSCHEMA entries registered below.
    /// </summary>
    static ConnectorConfiguration(){
      optionBuilder.Config(DbOptions.UseOAuth, "*" );
      optionBuilder.Config(DbOptions.HasEmbeddedOAuthToken, true);
      optionBuilder.Config(DbOptions.NormalizationOptions, NormalizationOption.AddToDefaultNormalizations(""));
      optionBuilder.Config(DbOptions.AddCustomFunctionsAndProcedures, new String[] { "CreateInsightSchema.MIROREL", "CreateAppInsightSchema.MIROREL"});
    	optionBuilder.Config(DbOptions.SupportsAccessMultipleIdSelect, true);
      optionBuilder.Config(DbOptions.QueryEvaluation, typeof(FriendCountColumnEvaluator));
      optionBuilder.Config(DbOptions.QuerySlicer, new PageQueryRewriter());
      optionBuilder.Config(DbOptions.TableIdentifierParts,
         new String[] { "AdEffectiveStatus" });
      optionBuilder.Config(DbOptions.TableRequiresParameters,
      		new String[] { "AuthenticateAsPage",
      		"Target" });
      optionBuilder.Config(DbOptions.UseNewHttpApi, true);
      optionBuilder.Config(DbOptions.UseNewResultSetPolicy, true);

    	// Keys are upper-case, dot-separated operation names; TESTCONNECTION, UPDATEOPERATION,
    	// UPLOADPHOTO and UPLOADVIDEO map to the classes defined in this file.
    	OperationTypes.k("MELMETRO.FACEBOOKADOOPS.CREATEADPREVIEW",typeof(AdPreviewRequest)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.SELECTOPERATION",typeof(FacebookOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.RETRIEVEINSIGHTS",typeof(FacebookInsights)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.INSERTOPERATION",typeof(InsertEntityOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.CREATEAPPINSIGHTSCHEMA",typeof(InsightSchemaGenerator)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.CREATEINSIGHTSCHEMA",typeof(InsightSchemaCreator)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.GETACCESSTOKEN",typeof(GetOAuthTokenOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.REFRESHOAUTHACCESSTOKEN",typeof(OAuthRefreshTokenHandler)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.GETUSERAUTHORIZATIONURL",typeof(FacebookAuthStart)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.UPDATEOPERATION",typeof(UpdateOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.DELETEOPERATION",typeof(DeleteEntityOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.TESTCONNECTION",typeof(TestConnectionOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.UPLOADPHOTO",typeof(UploadPhotoOperation)
);
OperationTypes.k("MELMETRO.FACEBOOKADOOPS.UPLOADVIDEO",typeof(UploadVideoOperation)
);
    	
    }
  } 
} 
