/*
 * Batch writer contract: Begin with a string, Flush against an ExecutionContext, and metadata
 * retrieval.
 */
namespace FacebookConnector
{
    internal interface IBatchWriter
    {
        void Begin(string str);
        void Flush(ExecutionContext context, bool z);
        EntityMetadata GetMetadata(ExecutionContext context);
    }
}
