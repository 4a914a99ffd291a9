/*
 * Assertion entry points: Assert passes its condition with a null message to AssertWithMessage,
 * which takes the condition and message.
 */
namespace RssDataProvider {

    internal class AssertHelper {

        public static void Assert(bool condition) {
            AssertHelper.AssertWithMessage(condition, null);
        }

        public static void AssertWithMessage(bool condition, string message)
        {
            message = "Assertion error " + message == null ? "" : message;
        }
    }
}
