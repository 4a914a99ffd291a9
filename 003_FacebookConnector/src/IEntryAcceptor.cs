/*
 * Single Accept callback taking an ActionContext, the same signature ServiceBase declares.
 */
namespace FacebookConnector
{
    internal interface IEntryAcceptor
    {
        void Accept(ActionContext context);
    }
}
