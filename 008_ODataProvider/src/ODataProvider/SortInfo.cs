/*
 * Holds plain data records for the provider. SortInfo also acts as an IComparer that orders
 * SortInfo objects by SortKey, using an ordinal comparison that ignores case.
 */
using System;
using System.Collections;

namespace ODataProvider
{
	internal class SortInfo : IComparer
	{
		public string SortKey = "";
		public string Name = "";
		public TableDefinition Target = null;
		public bool Ascending = true;
		/// <summary>
		/// Ascending and IsDescending are separate flags with their own defaults, and nothing here
		/// keeps them in step.
		/// </summary>
		public bool IsDescending = false;
		public bool IsHidden = false;
		public bool IsKey = false;
		/// <summary>
		/// Limit and Offset start at -1. Aliases starts as an empty dictionary, while Children and
		/// Filter start as null.
		/// </summary>
		public int Limit = -1;
		public int Offset = -1;
		public string Prefix = "";
		public ItemCollection<OptionGroup> Children = null;
		public StringDictionary<string, string> Aliases = new StringDictionary<string, string>();
		public SortableEntry Filter = null;

		public int Compare(object x, object y)
		{
			// Both arguments are cast to SortInfo, so any other type throws InvalidCastException
			// and a null argument throws NullReferenceException when SortKey is read. Keys that
			// differ only in case compare as 0.
			return string.Compare(((SortInfo)x).SortKey, ((SortInfo)y).SortKey, System.StringComparison.OrdinalIgnoreCase);
		}
	}

	internal class QueryPart
	{
		public string Namespace = "";
		public string Prefix = "";
		public string Type = "";
		public string Text = "";
		public ResponseEnvelope Request = null;
		public string Name = "";
		public string Path = "";

		public QueryPart()
		{
		}

		public QueryPart(ResponseEnvelope request)
		{
			Request = request;
		}
	}

	internal class NameValuePair
	{
		public string Key = "";
		public string Value = "";
		public string Alias = "";
	}

	internal class ReaderOptions
	{
		public string Label = null;
		public bool Nullable = false;
		public bool Required = false;
		public bool Exists = false;
		public bool Enabled = false;
		public bool Verbose = false;
	}
}
