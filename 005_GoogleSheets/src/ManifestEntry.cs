/*
 * Declares ManifestEntry, an ArchiveEntry with nothing added, used as the element type by
 * ManifestArchiveWriter.
 */
namespace GoogleSheets
{
	internal sealed class ManifestEntry : ArchiveEntry
	{
		public ManifestEntry()
		{
		}
	}
}
