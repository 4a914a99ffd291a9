using FacebookConnector;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;

namespace System.Data.CData.Facebook
{
	/// <summary>
	/// Represents the collection of parameters for each command to a Facebook data store.
	/// </summary>
	public class FacebookParameterCollection : ParameterCollectionBase
	{
		/// <summary>
		/// Keyed by ParameterName, so adding a second parameter with the same name throws. A null
		/// name cannot act as a key.
		/// </summary>
		private KeyedCollection<string, FacebookParameter> _parameters = new MyCollection();

		private sealed class MyCollection : KeyedCollection<string, FacebookParameter>
		{
			protected override string GetKeyForItem(FacebookParameter item)
			{
				return item.ParameterName;
			}
		}

		/// <summary>
		/// Gets the number of parameters in the collection.
		/// </summary>
		public override int Count
		{
			get { return _parameters.Count; }
		}

		/// <summary>
		/// Gets a value indicating whether the collection has a fixed size.
		/// </summary>
		public override bool IsFixedSize
		{
			get { return false; }
		}

		/// <summary>
		/// Gets a value indicating whether the collection is read-only.
		/// </summary>
		public override bool IsReadOnly
		{
			get { return false; }
		}

		/// <summary>
		/// Gets a value indicating whether access to the collection is synchronized (thread-safe).
		/// </summary>
		public override bool IsSynchronized
		{
			get { return false; }
		}

		/// <summary>
		/// Gets an object that can be used to synchronize access to the collection.
		/// </summary>
		public override object SyncRoot
		{
			get { return null; }
		}

		/// <summary>
		/// Gets or sets the Facebook parameter with the specified name.
		/// </summary>
		public FacebookParameter this[string name]
		{
			get { return (FacebookParameter)GetParameter(name); }
			set { SetParameter(name, (DbParameter)value); }
		}

		/// <summary>
		/// Gets or sets the Facebook parameter at the specified index.
		/// </summary>
		public FacebookParameter this[int index]
		{
			get { return (FacebookParameter)GetParameter(index); }
			set { SetParameter(index, (DbParameter)value); }
		}

		// Add Region

		/// <summary>
		/// Adds the specified FacebookParameter object to the FacebookParameterCollection.
		/// </summary>
		public override int Add(object facebookParameter)
		{
			FacebookParameter facebookParameter_casted = (FacebookParameter)facebookParameter;
			_parameters.Add(facebookParameter_casted);
			// Assumes the new item was appended at the end, so the returned index equals Count
			// minus one.
			return Count - 1;
		}

		/// <summary>
		/// Adds a FacebookParameter to the FacebookParameterCollection given the parameter name.
		/// </summary>
		public FacebookParameter Add(string name)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, (object)null);
			this.Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds a FacebookParameter to the FacebookParameterCollection given the parameter name and the source column name.
		/// </summary>
		public FacebookParameter Add(string name, string sourceColumn)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, DbType.Object, sourceColumn);
			Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds a FacebookParameter to the FacebookParameterCollection given the parameter name and the value.
		/// </summary>
		public FacebookParameter Add(string name, object value)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, value);
			Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds a FacebookParameter with value to the FacebookParameterCollection given the parameter name.
		/// </summary>
		public FacebookParameter AddWithValue(string name, object value)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, value);
			Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds a FacebookParameter to the FacebookParameterCollection given the parameter name and the data type.
		/// </summary>
		public FacebookParameter Add(string name, DbType dbType)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, dbType);
			Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds a FacebookParameter to the FacebookParameterCollection given the parameter name, the data type, and the column length.
		/// </summary>
		public FacebookParameter Add(string name, DbType dbType, int size)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, dbType, size);
			Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds a FacebookParameter to the FacebookParameterCollection given the parameter name, the data type, the column length, and the source column name.
		/// </summary>
		public FacebookParameter Add(string name, DbType dbType, int size, string sourceColumn)
		{
			FacebookParameter facebookParameter = new FacebookParameter(name, dbType, size, sourceColumn);
			Add((object)facebookParameter);
			return facebookParameter;
		}

		/// <summary>
		/// Adds an array of values to the end of the FacebookParameterCollection.
		/// </summary>
		public override void AddRange(Array values)
		{
			// Every element must be a FacebookParameter, or the cast in the foreach throws.
			foreach (FacebookParameter value in values)
			{
				_parameters.Add(value);
			}
		}

		/// <summary>
		/// Removes all FacebookParameter values from the FacebookParameterCollection.
		/// </summary>
		public override void Clear()
		{
			_parameters.Clear();
		}
		// End Add Region

		// Searching Region

		/// <summary>
		/// Gets a value indicating whether a FacebookParameter with the specified name exists in the FacebookParameterCollection.
		/// </summary>
		public override bool Contains(string value)
		{
			return _parameters.Contains(value);
		}

		/// <summary>
		/// Gets a value indicating whether the FacebookParameter is in the FacebookParameterCollection.
		/// </summary>
		public override bool Contains(object value)
		{
			// Compares by reference. A different instance with the same name is not treated as
			// contained.
			foreach (FacebookParameter parameter in _parameters)
			{
				// Plain object equality, so any override of Equals on the parameter is ignored.
				if (value == (object)parameter)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Copies all of the items in the FacebookParameterCollection to the specified array.
		/// </summary>
		public override void CopyTo(Array array, int index)
		{
			for (int i = 0; i < Count && i < index + array.Length; i++)
			{
				array.SetValue(this[i], i + index);
			}
		}

		/// <summary>
		/// Returns an enumerator that iterates through the FacebookParameterCollection.
		/// </summary>
		public override IEnumerator GetEnumerator()
		{
			return _parameters.GetEnumerator();
		}

		/// <summary>
		/// Gets the FacebookParameter with a specific parameter name.
		/// </summary>
		protected override DbParameter GetParameter(string parameterName)
		{
			return _parameters[parameterName];
		}

		/// <summary>
		/// Gets the FacebookParameter at a specific index.
		/// </summary>
		protected override DbParameter GetParameter(int index)
		{
			return _parameters[index];
		}

		/// <summary>
		/// Gets the location of a FacebookParameter in the FacebookParameterCollection with a specific parameter name.
		/// </summary>
		/// <returns>The zero-based index of the FacebookParameter, or -1 if it is not found in the collection.</returns>
		public override int IndexOf(string parameterName)
		{
			// A linear scan with case-sensitive string equality. It returns the first match.
			for (int i = 0; i < Count; i++)
			{
				if (_parameters[i].ParameterName == parameterName)
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Gets the location of a FacebookParameter in the FacebookParameterCollection.
		/// </summary>
		public override int IndexOf(object value)
		{
			// Throws InvalidCastException for a value that is not a FacebookParameter.
			return _parameters.IndexOf((FacebookParameter)value);
		}

		/// <summary>
		/// Inserts a FacebookParameter into the FacebookParameterCollection at the specified index.
		/// </summary>
		public override void Insert(int index, object value)
		{
			_parameters.Insert(index, (FacebookParameter)value);
		}
		// End Searching Region

		// Remove/Replace Region

		/// <summary>
		/// Removes the specified FacebookParameter from the FacebookParameterCollection.
		/// </summary>
		public override void Remove(object value)
		{
			_parameters.Remove((FacebookParameter)value);
		}

		/// <summary>
		/// Removes the FacebookParameter with the specified parameter name from the FacebookParameterCollection.
		/// </summary>
		public override void RemoveAt(string parameterName)
		{
			// An unknown name gives -1 here, so RemoveAt throws.
			_parameters.RemoveAt(IndexOf(parameterName));
		}

		/// <summary>
		/// Removes the FacebookParameter from the FacebookParameterCollection at the specified index.
		/// </summary>
		public override void RemoveAt(int index)
		{
			_parameters.RemoveAt(index);
		}

		/// <summary>
		/// Replaces a FacebookParameter in the FacebookParameterCollection with a different FacebookParameter.
		/// </summary>
		protected override void SetParameter(string parameterName, DbParameter value)
		{
			// Replacing by name removes the old entry, then inserts the new one at the same
			// position.
			int index = IndexOf(parameterName);
			if (index >= 0)
			{
				_parameters.RemoveAt(index);
			}
			Insert(index, value);
		}

		/// <summary>
		/// Replaces a FacebookParameter in the FacebookParameterCollection with a different FacebookParameter.
		/// </summary>
		protected override void SetParameter(int index, DbParameter value)
		{
			// Replacing by index goes through the keyed collection, which updates the name lookup.
			_parameters[index] = (FacebookParameter)value;
		}
		// End Remove/Replace Region
	}
}
