/*
 * Binds IActionHandler instances to string names, with lookup, removal and clearing.
 */
namespace RssDataProvider
{
	internal interface IHandlerRegistry {
		void Bind(string name, IActionHandler handler);
		IActionHandler Find(string name);
		void Unbind(string name);
		void ClearAll();
	}
}
