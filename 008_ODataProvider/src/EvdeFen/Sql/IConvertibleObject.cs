/*
 * Lets a value convert itself to a given data type and scale.
 */
namespace EvdeFen.Sql
{
    public interface IConvertibleObject
    {
        object ConvertTo(int dataType, int scale);
    }
}
