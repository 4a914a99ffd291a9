/*
 * Extends IVisibleRow with merging an IFieldList at an index, two bool checks and a field-list
 * getter.
 */
namespace RssDataProvider
{
	internal interface IMergeableRow : IVisibleRow, IListItem, IItemMarker, IItem {
		void Merge(IFieldList fields, int index, bool flag);
		bool IsReadOnly();
		bool IsDirty();
		IFieldList GetFieldList();
	}
}
