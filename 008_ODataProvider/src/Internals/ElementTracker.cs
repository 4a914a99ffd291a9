namespace ODataProvider
{
	/// <summary>
	/// The base of the element filters a reader hands each element path and value to (ContentFilter:
	/// TryStart, Process); the filters hold their own state, so it adds nothing.
	/// </summary>
	internal class ElementTracker
	{
	}
}
