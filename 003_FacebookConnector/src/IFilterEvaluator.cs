/*
 * Tests whether a CompoundNode can be evaluated and formats one to a string.
 */
namespace FacebookConnector
{
    internal interface IFilterEvaluator
    {
        string Format(CompoundNode node);
        bool CanEvaluate(CompoundNode node);
    }
}
