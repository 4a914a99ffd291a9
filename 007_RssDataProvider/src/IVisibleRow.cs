/*
 * Extends IListItem, IItemMarker and IItem with two parameterless bool checks.
 */
namespace RssDataProvider
{
	internal interface IVisibleRow : IListItem, IItemMarker, IItem {
		bool IsVisible();
		bool IsEditable();
	}
}
