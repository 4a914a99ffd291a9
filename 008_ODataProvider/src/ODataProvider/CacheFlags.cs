/*
 * Holds eight independent public boolean flags, all false after construction, with no logic of its
 * own.
 */
namespace ODataProvider
{
	internal class CacheFlags
	{
		public bool IsLoaded;
		public bool IsReadOnly;
		public bool IsValid;
		public bool IsDirty;
		public bool IsLocked;
		public bool IsEnabled;
		public bool IsHidden;
		public bool IsPending;

		public CacheFlags()
		{
		}
	}
}
