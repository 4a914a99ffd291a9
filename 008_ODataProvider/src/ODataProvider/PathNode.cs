/*
 * A tree node for ColumnFlattener that holds the path name it was entered with, a row of cell
 * values indexed by column, its parent and its children in entry order. A non-root node is sealed
 * the first time it gets a child whose name differs from the previous child's, and CollectRows
 * then groups its children by name. Detach cuts its links after flattening.
 */
using System;

namespace ODataProvider
{
	internal sealed class PathNode
	{
		private string name = "";
		private EventQueue cells = new EventQueue();
		private PathNode parent = null;
		private ItemCollection<PathNode> children = new ItemCollection<PathNode>();
		private bool isSealed = false;

		public string GetName()
		{
			return name;
		}

		public void SetName(string value)
		{
			name = value;
		}

		public PathNode GetParent()
		{
			return this.parent;
		}

		public void SetParent(PathNode value)
		{
			this.parent = value;
		}

		public ItemCollection<PathNode> GetChildren()
		{
			return children;
		}

		public void AddChild(PathNode child)
		{
			if (this.parent != null && !isSealed)
			{
				int count = GetChildren().r();
				if (count > 0 && !(GetChildren().K(count - 1).GetName().Equals(child.GetName())))
				{
					SetSealed(true);
				}
			}
			children.Add(child);
		}

		public EventQueue GetCells()
		{
			return cells;
		}

		public void SetSealed(bool value)
		{
			isSealed = value;
		}

		public bool IsSealed()
		{
			return isSealed;
		}

		public void Detach()
		{
			parent = null;
			children.Clear();
		}
	}
}
