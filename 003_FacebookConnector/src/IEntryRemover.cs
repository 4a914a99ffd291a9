/*
 * Single Remove call that acts against an ExecutionContext.
 */
namespace FacebookConnector
{
    internal interface IEntryRemover
    {
        void Remove(ExecutionContext context);
    }
}
