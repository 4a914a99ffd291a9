/*
 * Records a call as a token, offset and continuation on a call stack, switching to overflow
 * handling once depth reaches 100.
 */
namespace FacebookConnector
{
	internal partial class StackTracker
	{
		private static void Push(StackTracker.CallStack stack, int token, int offset, StackTracker.Continuation continuation)
		{
			StackTracker.StackEntry entry = new StackTracker.StackEntry();
			stack.Depth++;
			// Depth rises before the check, so any push reaching depth 100 stores nothing.
			bool flag = stack.Depth < 100;
			if (!flag)
			{
				HandleOverflow(stack, continuation);
			}
			else
			{
				stack.Entries[stack.Depth] = entry;
				entry.Token = token;
				entry.Offset = offset;
				entry.Continuation = continuation;
			}
		}
	}
}
