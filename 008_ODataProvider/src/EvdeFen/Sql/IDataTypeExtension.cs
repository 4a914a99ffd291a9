/*
 * Adds custom data types: lists their codes, names them, and checks and performs conversions.
 */
namespace EvdeFen.Sql
{
    public interface IDataTypeExtension
    {
        int[] GetSupportedDataTypes();
        string GetDataTypeName(ColumnInfo info);
        bool CanConvertTo(ColumnInfo info, int type);
        object ConvertTo(object orgValue, ColumnInfo info, int dataType);
    }

}
