/*
 * Compares one SQL element with another of the same element type.
 */
namespace EvdeFen.Sql
{
    public interface ISqlElementComparable<T> where T : ISqlElement
    {
        int CompareTo(T o);
    }
}
