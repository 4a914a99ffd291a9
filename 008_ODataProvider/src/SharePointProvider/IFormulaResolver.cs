/*
 * Looks up an IFormula by string and parses a string into a SqlValue; both types come from
 * EvdeFen.Sql.
 */
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface IFormulaResolver

    {

        IFormula GetFormula(string p0);


        SqlValue ParseValue(string p0);


    }
}
