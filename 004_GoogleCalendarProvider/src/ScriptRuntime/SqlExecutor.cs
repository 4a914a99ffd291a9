// Stands in for the SQL executor runtime that isn't in the first commit.
namespace GoogleCalendarProvider
{
	internal class SqlExecutor
	{
	}
}
