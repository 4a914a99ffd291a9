/*
 * Runs a query statement through the command pipeline. PrepareStatement applies StatementModifier
 * and then ColumnListRewriter, giving it column metadata read for the statement's table.
 * RewriteStatement may replace i (through G) after ColumnHelper passes, constant-criteria
 * evaluation, normalization and asterisk expansion, and returns true when it did. CreateResultSet
 * sends i to the data access, and CacheResult may wrap the result in a cache before registering it
 * with a TableCache kept on P.
 */
using System;
using EvdeFen.Sql;
using SharePointProvider;

namespace SharePointProvider
{
	internal class QueryCommand : CacheAwareCommand
	{
		protected internal override void PrepareStatement()
		{
			base.PrepareStatement();
			// The rewrite steps run only when i has at least one of the select, insert, update,
			// delete, upsert or get-deleted parts; otherwise only the base preparation runs.
			if (!(i.GetSelect() == null && i.GetInsert() == null && i.GetUpdate() == null && i.GetDelete() == null && i.GetUpsert() == null && i.GetGetDeleted() == null))
			{
				new StatementModifier(P).Modify(i);
				object obj = P.GetDataAccess();
				ColumnInfo[] array = null;
				// Walks the data access chain through GetNext until it reaches a
				// SchemaMetadataAccess; only the first one found is used, and a null link ends the
				// walk.
				while (obj != null)
				{
					if (obj is SchemaMetadataAccess)
					{
						// Metadata failures are swallowed, so array stays null and
						// ColumnListRewriter still runs, with null.
						try
						{
							SchemaMetadataAccess metadataAccess = new SchemaMetadataAccess(null);
							metadataAccess.SetConnection(P);
							SqlTable table = i.GetStatement().GetTable();
							if (table != null)
							{
								array = metadataAccess.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
							}
						}
						catch (System.Exception)
						{
						}
						break;
					}
					obj = ((IDataAccess)obj).GetNext();
				}
				new ColumnListRewriter(array).Modify(i);
			}
		}

		protected internal override void ValidateStatement()
		{
			base.ValidateStatement();
			// A SELECT with one or more joins goes to ErrorFactory.X(402) unless the IsJoinSupport
			// option is on.
			if (i.GetSelect() != null && i.GetSelect().GetJoins().Size() > 0 && !AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.IsJoinSupport))
			{
				ErrorFactory.X(402);
			}
		}

		protected internal override void Initialize()
		{
			base.Initialize();
		}

		protected internal override IResultSet CacheResult(IResultSet iResultSet)
		{
			iResultSet = base.CacheResult(iResultSet);
			CacheManager2 cacheManager = P.GetMetadataCache();
			if (P.GetBooleanProperty("autocache", false) && cacheEnabled)
			{
				// A non-SELECT statement is always wrapped, while a SELECT is wrapped only when
				// CacheEligibility.O returns false for it.
				if (!(i.GetStatement() is SqlSelectStatement) || !CacheEligibility.O(i.GetSelect()))
				{
					iResultSet = WrapWithCache(cacheManager.cacheConnection, iResultSet);
				}
			}
			TableCache context = P.GetTransactionContext();
			// The TableCache is created only when P has none yet, and is then reused by later
			// results; its table name is null when b is null.
			if (context == null)
			{
				string tableName = b == null ? null : b.GetName();
				context = new TableCache(P, tableName, i);
				P.SetTransactionContext(context);
			}
			context.M(iResultSet);
			return iResultSet;
		}

		protected internal override IResultSet CreateResultSet()
		{
			return P.GetDataAccess().ExecuteQuery(new SQLQuery(i, GetCommandType()), N, GetBehavior());
		}

		public override bool RewriteStatement()
		{
			base.RewriteStatement();
			bool result = false;
			if (i.GetSelect() != null)
			{
				ColumnHelper.k(i.GetSelect());
			}
			if (i.GetSelect() != null)
			{
				ColumnHelper.F(i.GetSelect().GetColumns());
			}
			// When the criteria can be evaluated up front: for example "1 = 0" evaluates to
			// boolean false and sets l to 2, while "1 = 1" equals true, so the WHERE clause is
			// dropped, the SELECT is rebuilt and reparsed, and the method reports a rewrite.
			if (AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.AllowEvaluateCriteria, true) && i.GetSelect() != null && i.GetSelect().GetCriteria() != null && i.GetSelect().GetCriteria().IsEvaluatable())
			{
				SqlValue value = i.GetSelect().GetCriteria().Evaluate();
				if (value.GetValueType() == SqlValueType.BOOLEAN && !value.GetValueAsBool(true))
				{
					l = 2;
				}
				else if (value.Equals(true))
				{
					SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
					sqlBuilder.SetStatement(i.GetSelect());
					sqlBuilder.SetCriteria(null);
					G(SqlParser.Parse(sqlBuilder.Build()));
					result = true;
				}
			}
			NormalizationOption option = Command.D();
			if (option != null)
			{
				SqlStatement statement = i.GetStatement();
				// The statement is captured before normalization so that a change can be detected
				// afterwards; a failed normalization is only logged at level 2 and leaves i as it
				// was.
				try
				{
					i.Normalize(option);
				}
				catch (System.Exception ex)
				{
					P.WriteLog(MessageFormatter.L("Warning: {0}", new object[] { StringUtil.GetExceptionMessage(ex) }), 2);
				}
				// The old and current statements are compared with !=, so only normalization that
				// leaves a different statement object on i counts as a rewrite.
				if (statement != i.GetStatement())
				{
					result = true;
				}
			}
			if (AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.ExpandAsteriskColumn, false) && b != null && !StringUtil.kn(b.GetName()))
			{
				// Asterisk expansion runs only when the option is on and b has a name for which
				// StringUtil.kn is false; the result is applied only when it differs from i.
				SqlParser rewritten = QueryRewriter.T(i, this);
				if (!rewritten.Equals(i))
				{
					result = true;
					G(rewritten);
				}
			}
			return result;
		}
	}
}
