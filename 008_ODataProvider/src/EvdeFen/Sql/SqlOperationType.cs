/*
 * Expression operators: string concatenation and the five arithmetic operations.
 */
namespace EvdeFen.Sql
{
    public enum SqlOperationType
    {
        CONCAT,
        PLUS,
        MINUS,
        MULTIPLY,
        DIVIDE,
        MODULUS
    }
}
