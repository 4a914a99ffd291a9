/*
 * Holds static provider setup. The static constructor configures a default option set and maps
 * upper-case operation names to their handler types. CreateDataAccess builds a chain of
 * data-access layers, where each new layer wraps the one before it. BaseDataAccess sits innermost
 * with a null inner layer, and ResultDataAccess is outermost. The EnhancedQuery option inserts an
 * ExpressionDataAccess layer between the filter and result layers.
 */
using System;
using System.Data.Common;
using System.Transactions;

using Twitter.Connector;
using EvdeFen.Sql;

namespace Twitter.Connector 
{
	class TwitterProviderSetup 
	{
		
		public static IndexTable<string, System.Type> OperationTypes = new IndexTable<string, System.Type>();
		/// <summary>
		/// Starts null and is not assigned anywhere in this file.
		/// </summary>
		public static IndexTable<string, System.Type> FallbackOperationTypes = null;
		
		public static EvdeFen.Sql.DbOptionBuilder DefaultOptionBuilder = new EvdeFen.Sql.DbOptionBuilder();
		/// <summary>
		/// Runs once, before the first use of any static member, so DefaultOptionBuilder and
		/// OperationTypes are filled before they are read.
		/// </summary>
		static TwitterProviderSetup(){
			DefaultOptionBuilder.Config(DbOptions.UseOAuth,"*");
			DefaultOptionBuilder.Config(DbOptions.HasEmbeddedOAuthToken, true);
			DefaultOptionBuilder.Config(DbOptions.NormalizationOptions, NormalizationOption.AddToDefaultNormalizations(""));DefaultOptionBuilder.Config(DbOptions.DateTimeNormalizations, new string[] { "ddd MMM dd HH:mm:ss zzzz yyyy", "UNIXMILIS" });DefaultOptionBuilder.Config(DbOptions.SupportsAccessMultipleIdSelect, true);DefaultOptionBuilder.Config(DbOptions.IteratorOptimizations, new string[] { "AccountId", "User" });DefaultOptionBuilder.Config(DbOptions.UseNewResultSetPolicy, true);DefaultOptionBuilder.Config(DbOptions.ResultSetPolicyDesired, new string[] { "ITERATOR_SHALLOW_CLONE_RESULTS" });
			OperationTypes.Add("MELMETRO.TWITTERADOOPS.OPERATION", typeof(TwitterOperationExecutor));
			OperationTypes.Add("MELMETRO.TWITTERADOOPS.GETACCESSTOKEN", typeof(OAuthTokenQuery));
			OperationTypes.Add("MELMETRO.TWITTERADOOPS.TESTCONNECTION", typeof(TwitterConnectionTester));
		}
		public static IDataAccess CreateDataAccess(IDataConnection connection, DataAccessOptions dataAccessOptions) {
			// Every option other than EnhancedQuery gets the four-layer chain in the else branch.
			if (dataAccessOptions == DataAccessOptions.EnhancedQuery) {
				IDataAccess baseAccess = new BaseDataAccess(connection, null);
				IDataAccess parameterAccess = new ParameterizedDataAccess(connection, baseAccess);
				IDataAccess filterAccess = new FilterDataAccess(connection, parameterAccess);
				IDataAccess expressionAccess = new ExpressionDataAccess(connection, filterAccess);
				IDataAccess resultAccess = new ResultDataAccess(connection, expressionAccess);
				// Returns the outermost layer, through which calls pass inward.
				return resultAccess;
			} else {
				IDataAccess baseAccess = new BaseDataAccess(connection, null);
				IDataAccess parameterAccess = new ParameterizedDataAccess(connection, baseAccess);
				IDataAccess filterAccess = new FilterDataAccess(connection, parameterAccess);
				IDataAccess resultAccess = new ResultDataAccess(connection, filterAccess);
				return resultAccess;
			}

		}
	}
}
