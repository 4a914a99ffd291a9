/*
 * Reuses CurrentTimestampFunction for everything except the descriptor, which GetInfo replaces
 * with one titled SYSDATETIME() that describes the database system's current datetime stamp.
 */
namespace GoogleSheets
{
    internal class SysDateTimeFunction : CurrentTimestampFunction, IFunction
    {
        public override string GetInfo()
        {
            string result = "<mirorel:info title='SYSDATETIME()' desc='Returns the current time stamp as a datetime value of the database system. It is equal to GETDATE and CURRENT_TIMESTAMP.'><ns prefix=SqlDate         name=http://www.vendor.example/formatters/string /><output desc='Returns the current time stamp of the database system.' xs:type='datetime'/></mirorel:info>";
            return result;
        }
    }
}
