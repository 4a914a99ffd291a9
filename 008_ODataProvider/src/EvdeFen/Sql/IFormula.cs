/*
 * Pairs a formula's function with evaluating that formula against a data object.
 */
namespace EvdeFen.Sql
{
    public interface IFormula
    {
        IFunction GetFunction();
        object Evaluate(object data);
    }
}
