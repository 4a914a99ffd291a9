/*
 * Tests that parse SQL with SqlParser and then evaluate a constant WHERE, rebuild a statement for
 * MySQL with SqlBuilder while swapping its criteria and limit, and rewrite the criteria with a
 * SqlModifier subclass.
 */
using EvdeFen.Sql;
using Xunit;

namespace EvdeFen.Sql.Tests
{
    /// <summary>What the providers do with a parsed statement: evaluate constants, rebuild it for another database, rewrite parts of it.</summary>
    public class BuilderTests
    {
        [Theory]
        [InlineData("0=1", false)]
        [InlineData("1 + 2 * 3 = 7", true)]
        [InlineData("'Abc' LIKE 'a_c'", true)]
        [InlineData("'x' IN ('a', 'X')", true)]
        [InlineData("NULL IS NULL AND NOT 2 < 1", true)]
        public void ConstantCriteriaEvaluate(string where, bool expected)
        {
            SqlConditionNode criteria = SqlParser.Parse("SELECT * FROM t WHERE " + where).GetSelect().GetCriteria();
            Assert.True(criteria.IsEvaluatable());
            Assert.Equal(expected, criteria.Evaluate().GetValueAsBool());
        }

        [Theory]
        [InlineData("TableName = 'Work'", false)]
        [InlineData("TableName = 'Work' AND 1 = 0", true)]
        [InlineData("TableName = 'Work' OR 1 = 1", false)]
        [InlineData("NULL = 1", true)]
        [InlineData("NOT (TableName LIKE 'W%')", false)]
        public void MetadataListingIsSkippedOnlyForACriteriaThatCanNeverMatch(string where, bool skipped)
        {
            // The metadata accesses list nothing when the WHERE evaluates to null or false.
            object value = SqlParser.Parse("SELECT * FROM sys_tablecolumns WHERE " + where).GetSelect().GetCriteria().Evaluate();
            // A column such as TableName gives neither null nor false by itself, so only a
            // constant part can skip the listing: AND 1 = 0 makes the whole false and NULL = 1
            // gives null, while OR 1 = 1 does not.
            Assert.Equal(skipped, value == null || value.Equals(false));
        }

        [Fact]
        public void BuilderReplacesCriteriaAndLimitWithoutTouchingTheStatement()
        {
            SqlParser parser = SqlParser.Parse("SELECT a FROM t WHERE a = @a");
            SqlBuilder builder = SqlBuilder.CreateBuilder("MySQL");
            RebuildOptions options = RebuildOptions.MySQL.Clone();
            options.SetParaNamePattern("?");
            builder.SetBuildOptions(options);
            builder.SetStatement(parser.GetStatement());
            // The MySQL options quote names with backticks, and the pattern ? replaces the
            // parameter name @a.
            Assert.Equal("SELECT `a` FROM `t` WHERE `a` = ?", builder.Build());
            builder.SetCriteria(new SqlCriteria(new SqlValueExpression(SqlValueType.NUMBER, "0"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.NUMBER, "1")));
            builder.SetLimitOrTop(new SqlValueExpression(SqlValueType.NUMBER, "1"), null);
            // SetCriteria swaps the whole WHERE and a null second value to SetLimitOrTop gives
            // LIMIT 1; the parsed statement still prints unchanged.
            Assert.Equal("SELECT `a` FROM `t` WHERE 0 = 1 LIMIT 1", builder.Build());
            Assert.Equal("SELECT [a] FROM [t] WHERE [a] = @a", parser.GetStatement().ToString());
        }

        private sealed class Parameterizer : SqlModifier
        {
            protected override SqlExpression Visit(SqlExpression expr)
            {
                SqlValueExpression value = expr as SqlValueExpression;
                if (_clause == CLAUSE_TYPE.CRITERIA && value != null && !value.IsParameter())
                {
                    SqlValueExpression parameter = new SqlValueExpression("@" + (_statement.GetParameterList().Size() + 1), value.Evaluate());
                    _statement.GetParameterList().Add(parameter);
                    return parameter;
                }
                return base.Visit(expr);
            }
        }

        [Fact]
        public void ModifierReplacesNodesInEveryCondition()
        {
            SqlParser parser = SqlParser.Parse("SELECT 'keep' AS k FROM t WHERE a = 'x' AND (b IN (1, 2) OR NOT c = 3)");
            Assert.True(new Parameterizer().Modify(parser));
            // In reading order 'x' becomes @1, 1 and 2 become @2 and @3, and 3 becomes @4.
            Assert.Equal("SELECT 'keep' AS [k] FROM [t] WHERE [a] = @1 AND ([b] IN (@2, @3) OR NOT ([c] = @4))", parser.GetStatement().ToString());
            // Get is zero-based, so index 3 is @4, whose value is 3.
            Assert.Equal("3", parser.GetParameterList().Get(3).GetParameterValueAsString());
            // Modify reports false when nothing changed, here because there is no WHERE to visit.
            Assert.False(new Parameterizer().Modify(SqlParser.Parse("SELECT * FROM t")));
        }
    }
}
