/*
 * Declares a single parameterless Run method with no return value.
 */
namespace RssDataProvider
{
	internal interface IActionHandler {
		void Run();
	}
}
