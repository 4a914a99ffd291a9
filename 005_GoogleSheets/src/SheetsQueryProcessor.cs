/*
 * Connects SQL evaluation to a SheetsQueryBuilder: ExecuteSelect loads the connection's column set
 * for the table, lets PrepareSchema adjust it and hands schema, kind, table name and statement to
 * QueryBuilder, while CanTranslateExpression asks the builder whether a WHERE expression
 * translates. A setup failure is kept in PendingError instead of thrown, so the base ExecuteSelect
 * still runs and CanExecute rethrows any error stored during its own call.
 */
using System;
using EvdeFen.Sql;

namespace GoogleSheets
{
  internal abstract class SheetsQueryProcessor : PC
  {
    #region Members

    protected internal ColumnSet Schema;
    protected internal SheetsQueryBuilder QueryBuilder;
    protected internal Exception PendingError;

    #endregion //Members

    #region Methods

    public override IQueryEvaluationResult CanExecute(SQLQuery query)
    {
      // The lock keeps concurrent CanExecute calls on one instance from clearing or reading each
      // other's PendingError.
      lock (this)
      {
        PendingError = null;

        IQueryEvaluationResult result = base.CanExecute(query);

        if (PendingError != null)
        {
          throw PendingError;
        }

        return result;
      }
    }

    protected internal override IQueryEvaluationResult ExecuteSelect(SqlQueryStatement statement)
    {
      try
      {
        this.Schema = SqlApiHelpers.GetColumnSetForConnection(u, statement.GetTableName());

        this.PrepareSchema();
        this.QueryBuilder.SetSchema(this.Schema);
        this.QueryBuilder.SetKind(EvdeFen.Sql.StatementType.SELECT);
        this.QueryBuilder.SetTableName(statement.GetTableName());
        this.QueryBuilder.SetStatement(statement); //Statement object.
      }
      catch (System.Exception ex)
      {
        this.PendingError = ex;
      }

      IQueryEvaluationResult queryEvaluationResult = base.ExecuteSelect(statement);

      return queryEvaluationResult;
    }

    protected internal override bool CanTranslateExpression(EvdeFen.Sql.SqlExpression expression)
    {
      if (this.QueryBuilder == null)
      {
        return false;
      }

      try
      {
        // A null filter list is passed; translation still records into the builder's Conditions
        // and UnsupportedConditions.
        return this.QueryBuilder.TranslateCondition(expression, null, false);
      }
      catch (Exception)
      {
        return false;
      }
    }

    public abstract void PrepareSchema();
    #endregion //Methods
  }
}
