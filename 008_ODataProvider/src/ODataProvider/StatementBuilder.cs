/*
 * Builds, on demand, the SQL statement for the translated strategy in
 * PushdownAnalyzer.ExecuteQuery. Create picks a concrete builder from the analyzer's pushdown
 * level. GetStatement calls that subclass's BuildStatement with the analyzer and caches the
 * result.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal abstract class StatementBuilder
	{
		public StatementBuilder(PushdownAnalyzer processor)
		{
			this.analyzer = processor;
		}

		/// <summary>
		/// The first call builds and later calls return the same instance; a null result from
		/// BuildStatement is not cached, so the next call builds again.
		/// </summary>
		public SqlQueryStatement GetStatement()
		{
			if (this.statement == null)
			{
				this.statement = this.CreateStatement();
			}
			return this.statement;
		}

		private SqlQueryStatement CreateStatement()
		{
			SqlQueryStatement sqlQueryStatement = this.BuildStatement(this.analyzer);
			return sqlQueryStatement;
		}

		public static StatementBuilder Create(PushdownAnalyzer processor)
		{
			StatementBuilder builder;
			// Each listed rank has its own builder; a rank with no case here, such as None, falls
			// to DefaultBuilder.
			switch (processor.GetPushdownLevel())
			{
			case OperationRank.Where:
				builder = new WhereBuilder(processor);
				break;
			case OperationRank.Join:
				builder = new JoinBuilder(processor);
				break;
			case OperationRank.Grouping:
				builder = new GroupingBuilder(processor);
				break;
			case OperationRank.Having:
				builder = new HavingBuilder(processor);
				break;
			case OperationRank.OrderBy:
				builder = new OrderByBuilder(processor);
				break;
			case OperationRank.Offset:
				builder = new OffsetBuilder(processor);
				break;
			case OperationRank.Limit:
				builder = new LimitBuilder(processor);
				break;
			case OperationRank.SubSelect:
				builder = new SubSelectBuilder(processor);
				break;
			case OperationRank.Union:
				builder = new UnionBuilder(processor);
				break;
			case OperationRank.SelectListItem:
				builder = new SelectListBuilder(processor);
				break;
			case OperationRank.Full:
				builder = new FullBuilder(processor);
				break;
			default:
				builder = new DefaultBuilder(processor);
				break;
			}
			return builder;
		}

		public static string CreateAlias(string name)
		{
			// Post-increment on a static counter shared by all builders: the first call with "t"
			// gives "t1000", the next "t1001".
			return name + StatementBuilder.aliasCounter++;
		}

		protected abstract SqlQueryStatement BuildStatement(PushdownAnalyzer p0);

		private static int aliasCounter = 1000;

		private PushdownAnalyzer analyzer;

		private SqlQueryStatement statement;
	}
}
