/*
 * Wraps a List<T> and implements both the generic and the non-generic list interfaces by
 * forwarding to it. It adds ItemAt, SetItemAt and GetCount accessors and an ItemEnumerator for
 * iteration. Conversions to and from List<T> share the inner list rather than copying it.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace GoogleSheets
{
	public class ExpressionList<T> : IList<T>, ICollection<T>, IEnumerable<T>, IList, ICollection, IEnumerable
	{
		private List<T> items;

		IEnumerator IEnumerable.GetEnumerator()
		{
			IEnumerator result = this.CreateEnumerator();
			return result;
		}

		IEnumerator<T> IEnumerable<T>.GetEnumerator()
		{
			IEnumerator<T> result = this.CreateEnumerator();
			return result;
		}

		public ExpressionList()
		{
			this.items = new List<T>();
		}

		public ExpressionList(int capacity)
		{
			this.items = new List<T>(capacity);
		}

		/// <summary>
		/// Wraps the given list without copying, so changes made through either are visible in
		/// both; null converts to null.
		/// </summary>
		public static implicit operator ExpressionList<T>(List<T> li)
		{
			ExpressionList<T> result;
			if (li == null)
			{
				result = null;
			}
			else
			{
				ExpressionList<T> list = new ExpressionList<T>();
				list.UseList(li);
				result = list;
			}
			return result;
		}

		/// <summary>
		/// Returns the inner list itself, not a copy.
		/// </summary>
		public static implicit operator List<T>(ExpressionList<T> li)
		{
			List<T> result = li.ToList();
			return result;
		}

		public void Add(T item)
		{
			this.items.Add(item);
		}

		public void InsertAt(int index, T item)
		{
			this.items.Insert(index, item);
		}

		public void AddRange(ICollection<T> collection)
		{
			this.items.AddRange(collection);
		}

		public T ItemAt(int index)
		{
			T result = this[index];
			return result;
		}

		public void SetItemAt(int index, T item)
		{
			this[index] = item;
		}

		public ItemEnumerator<T> CreateEnumerator()
		{
			ItemEnumerator<T> result = new ItemEnumerator<T>(this);
			return result;
		}

		/// <summary>
		/// Replaces the backing list; items held before are no longer reachable through this
		/// wrapper.
		/// </summary>
		public void UseList(List<T> list)
		{
			this.items = list;
		}

		public List<T> ToList()
		{
			List<T> result = this.items;
			return result;
		}

		public T this[int index]
		{
			get
			{
				return this.items[index];
			}
			set
			{
				this.items[index] = value;
			}
		}

		public int GetCount()
		{
			int result = this.items.Count;
			return result;
		}

		public T[] ToArray()
		{
			T[] result = this.ToTypedArray(typeof(T));
			return result;
		}

		/// <summary>
		/// Copies the items, in order, into a new array sized to the current count.
		/// </summary>
		public T[] ToTypedArray(Type type)
		{
			T[] array = new T[this.GetCount()];
			for (int num = 0; num < this.GetCount(); num++)
			{
				array[num] = this.ItemAt(num);
			}
			return array;
		}

		public bool Contains(T item)
		{
			bool result = this.items.Contains(item);
			return result;
		}

		public virtual void Clear()
		{
			this.items.Clear();
		}

		public int IndexOf(T item)
		{
			int result = this.items.IndexOf(item);
			return result;
		}

		public int Count
		{
			get
			{
				int result = this.GetCount();
				return result;
			}
		}

		public void RemoveAt(int index)
		{
			this.items.RemoveAt(index);
		}

		public void CopyTo(T[] array, int arrayIndex)
		{
			this.items.CopyTo(array, arrayIndex);
		}

		bool IList.IsReadOnly
		{
			get
			{
				bool isReadOnly = ((IList)this.items).IsReadOnly;
				return isReadOnly;
			}
		}

		bool IList.IsFixedSize
		{
			get
			{
				bool isFixedSize = ((IList)this.items).IsFixedSize;
				return isFixedSize;
			}
		}

		/// <summary>
		/// The non-generic members forward through the inner list's IList view, which checks
		/// element types at run time.
		/// </summary>
		object IList.this[int index]
		{
			get
			{
				object result = ((IList)this.items)[index];
				return result;
			}
			set
			{
				((IList)this.items)[index] = value;
			}
		}

		void IList.Remove(object value)
		{
			((IList)this.items).Remove(value);
		}

		void IList.Insert(int index, object value)
		{
			((IList)this.items).Insert(index, value);
		}

		int IList.IndexOf(object value)
		{
			int result = ((IList)this.items).IndexOf(value);
			return result;
		}

		bool IList.Contains(object value)
		{
			bool result = ((IList)this.items).Contains(value);
			return result;
		}

		int IList.Add(object value)
		{
			int result = ((IList)this.items).Add(value);
			return result;
		}

		void ICollection.CopyTo(Array array, int index)
		{
			((ICollection)this.items).CopyTo(array, index);
		}

		bool ICollection.IsSynchronized
		{
			get
			{
				bool isSynchronized = ((ICollection)this.items).IsSynchronized;
				return isSynchronized;
			}
		}

		object ICollection.SyncRoot
		{
			get
			{
				object syncRoot = ((ICollection)this.items).SyncRoot;
				return syncRoot;
			}
		}

		bool ICollection<T>.IsReadOnly
		{
			get
			{
				bool isReadOnly = ((ICollection<T>)this.items).IsReadOnly;
				return isReadOnly;
			}
		}

		public void Insert(int index, T item)
		{
			this.items.Insert(index, item);
		}

		public bool Remove(T item)
		{
			bool result = this.items.Remove(item);
			return result;
		}

		public void Sort(Comparison<T> comparison)
		{
			this.items.Sort(comparison);
		}
	}
}
