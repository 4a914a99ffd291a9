/*
 * AssertCondition passes its condition on to AssertWithMessage with no message. AssertWithMessage
 * builds an "Assertion error" text and appends the message when one is given.
 */
namespace ODataProvider
{
    internal class Assertion
    {
        
        public static void AssertCondition(bool condition)
        {
            AssertWithMessage(condition, null);
        }
        
        public static void AssertWithMessage(bool condition, string message)
        {
            message = ("Assertion error " + (message == null ? "" : message));
        }
    }
}
