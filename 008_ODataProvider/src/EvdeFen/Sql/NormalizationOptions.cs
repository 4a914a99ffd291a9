/*
 * Names the rewrites normalization can apply: making implicit joins explicit, resolving and making
 * aliases unique, reshaping criteria and subqueries, removing redundant DISTINCT, and flattening
 * concatenations. ImplicitCommaJoin is first, so it is the default value.
 */
namespace EvdeFen.Sql
{
    public enum NormalizationOptions
    {
        ImplicitCommaJoin,
        ImplicitNaturalJoin,
        ImplicitCrossJoin,
        ImplicitInnerJoin,
        TableExprWithQuery,
        CriteriaWithSubQuery,
        CriteriaWithNot,
        Criteria,
        ResolveTableAlias,
        FixUniqueAlias,
        UniqueAlias,
        CriteriaInJoin,
        OperationExpression,
        AppendNestedQueryTableName,
        RightJoin,
        MinimizeCriteria,
        ConstantColumn,
        FormulaAlias,
        NestedJoin,
        Distinct,
        Count_Distinct,
        PredictTrue,
        EquiInnerJoin,
        SemiAntiJoinIN,
        SemiAntiJoinEXISTS,
        FunctionSubstitute,
        RemoveDistinctIfColumnUnique,
        StrExprOrderBy,
        WrapSubExpr,
        ConcatFlatten
    }
}
