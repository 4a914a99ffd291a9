/*
 * Row handler extended with Begin, Fail carrying a DateException, and End, all taking an
 * ExecutionContext.
 */
namespace FacebookConnector
{
    internal interface IEntryWriter : IRowHandler
    {
        void Begin(ExecutionContext context);
        void Fail(ExecutionContext context, DateException error);
        void End(ExecutionContext context);
    }
}
