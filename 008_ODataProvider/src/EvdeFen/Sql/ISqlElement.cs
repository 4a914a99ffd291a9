/*
 * Lets each SQL element accept a visitor; this is the entry point of traversal.
 */
namespace EvdeFen.Sql
{
    public interface ISqlElement
    {
        void Accept(ISqlQueryVisitor visitor);
    }
}
