// Lineage B's own names for the types its interface files and clients declare, written from their
// callers (only the members they use). Where lineage A holds the same thing under another name,
// the type stands on A's class.
using System;
using System.Collections.Generic;

namespace SharePointProvider
{
	/// <summary>A list that converts to a typed array (n).</summary>
	internal class ItemList<T> : List<T>
	{
		public ItemList() { }

		public ItemList(IEnumerable<T> items) : base(items) { }

		/// <summary>The items as an array of the given element type.</summary>
		public Array n(Type type)
		{
			Array array = Array.CreateInstance(type, Count);
			((System.Collections.ICollection)this).CopyTo(array, 0);
			return array;
		}
	}

	/// <summary>The error a client component raises: a code and a message (lineage A's BatchException).</summary>
	internal class ClientException : ODataProvider.BatchException
	{
		public ClientException(int code, string message) : base(code, message, null) { }

		/// <summary>The error code.</summary>
		public int j() { return G(); }

		/// <summary>The message.</summary>
		public string n() { return Message; }
	}

	/// <summary>What a client hands a downloaded part or a text answer to.</summary>
	internal interface IDownloadEvents
	{
		void E(byte[] data, string name, string contentType, string encoding, bool[] flags);

		void E(string text);
	}

	/// <summary>The fields, items or versions a client collects while it reads an answer.</summary>
	internal class ListFieldCollection : List<object>
	{
		public int GetCount() { return Count; }

		public object GetItem(int index) { return this[index]; }
	}

	// Types the interface files only name in their signatures; no first-commit file calls a member
	// of them, so they hold none.
	internal interface IBinding { }
	internal interface IDataSourceRef { }
	internal interface IRegistration { }
	internal interface IValueReference { }
	internal interface IRowKeyed { }
	internal interface IRecordReader { }
	internal interface IQueryResult { }
	internal interface IRowHandle { }
	internal interface IDisposableScope { }
	internal interface IProviderBase { }
	internal interface IQueryBuilder { }
}
