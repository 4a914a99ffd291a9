/*
 * Plain data classes with default field values and no parsing logic, describing a service's
 * metadata and an OAuth token pair. MetadataCache gathers the parsed pieces, ReaderState holds the
 * element, sort entry and text in hand, and TableEntry describes one listed set with its URL and
 * attributes. ColumnInfo3 and TableInfo2 double as IComparer, so lists of them can be sorted by
 * name with case ignored. Collection fields start as new empty instances, except OptionGroup.Names
 * and TableSchema.Groups, which stay null until assigned.
 */
namespace ODataProvider {
using System;

// The metadata model of the REST path (tables, columns, option groups, response envelopes) and
// the OAuth parameter pair (TokenPair).

internal class OptionGroup {
	/// <summary>
	/// Option values are keyed by string; Names stays null until a caller sets it, so readers must
	/// check it before iterating.
	/// </summary>
	internal StringDictionary<string,string> Options=new StringDictionary<string,string>();
	internal ItemCollection<string> Names=null;
}
internal class ResponseEnvelope {
	internal string Name="";
	internal ItemCollection<NameValueEntry> Entries=new ItemCollection<NameValueEntry>(2);
	internal QueryPart Context=null;
	internal ResponseEnvelope()
	{
		// The context is made here because a field initializer cannot pass this; each envelope
		// gets its own QueryPart bound to it.
		Context=new QueryPart(this);
	}
}
internal class NameValueEntry {
	internal string Name="";
	internal string Value="";
	internal string Source="";
}
internal class TableDefinition {
	internal string Name="";
	internal string Schema="";
	internal string Alias="";
	internal ItemCollection<SortInfo> Columns=new ItemCollection<SortInfo>();
}
internal class TableSchema {
	internal bool IsReadOnly=false;
	internal string Name="";
	internal string Description="";
	internal string Path="";
	/// <summary>
	/// Unlike the other collections in this class, Groups is null until assigned.
	/// </summary>
	internal ItemCollection<OptionGroup> Groups=null;
	internal ItemCollection<string> Keys=new ItemCollection<string>();
	internal ItemCollection<SortInfo> Columns=new ItemCollection<SortInfo>();
	internal StringDictionary<string,SortInfo> ColumnMap=new StringDictionary<string,SortInfo>();
	internal StringDictionary<string,string> Properties=new StringDictionary<string,string>();
	internal ItemCollection<SortableEntry> Relations=new ItemCollection<SortableEntry>();
}
internal class ColumnInfo3:System.Collections.IComparer {
	/// <summary>
	/// Both arguments are cast to ColumnInfo3, so sorting a list holding other types throws
	/// InvalidCastException; names compare ordinally with case ignored, so "id" and "ID" give 0 and
	/// "a" sorts before "B".
	/// </summary>
	public int Compare(object x, object y)
	{
		int result=string.Compare(((ColumnInfo3)x).Name,((ColumnInfo3)y).Name,System.StringComparison.OrdinalIgnoreCase);
		return result;
	}
	internal string Caption="";
	internal TableSchema Parent=null;
	internal string Name="";
	internal bool IsHidden=false;
	internal StringDictionary<string,string> Attributes=new StringDictionary<string,string>();
}
/// <summary>
/// Reuses the TableDefinition fields and adds a type name that defaults to Edm.Int32, non-nullable
/// unless set otherwise.
/// </summary>
internal class Int32ColumnDefinition:TableDefinition {
	internal string TypeName="Edm.Int32";
	internal bool IsNullable=false;
}
internal class TableInfo2:System.Collections.IComparer {
	/// <summary>
	/// Same rule as ColumnInfo3.Compare, applied to TableInfo2 names: cast both, compare ordinally
	/// ignoring case.
	/// </summary>
	public int Compare(object x, object y)
	{
		int result=string.Compare(((TableInfo2)x).Name,((TableInfo2)y).Name,System.StringComparison.OrdinalIgnoreCase);
		return result;
	}
	internal string Name="";
	internal string Schema="";
	internal string Catalog="";
	internal string Description="";
	internal string Path="";
	internal bool IsView=false;
	internal bool IsReadOnly=false;
	internal bool IsHidden=false;
	internal bool IsSystem=false;
	internal bool IsTemporary=false;
	internal ItemCollection<ColumnMetadata2> Columns=new ItemCollection<ColumnMetadata2>();
}
internal class ColumnMetadata2 {
	internal string Name="";
	internal string Text="";
	internal string Kind="";
	internal bool IsKey=false;
	/// <summary>
	/// Precision, Scale, MaxLength and Position start at -1 rather than 0, so an unset value
	/// differs from an explicit zero.
	/// </summary>
	internal int Precision=-1;
	internal int Scale=-1;
	internal int MaxLength=-1;
	internal int Position=-1;
}
internal class TokenPair {
	/// <summary>
	/// The token can only be set through a constructor, while SetSecret can replace the secret
	/// later.
	/// </summary>
	private string token;
	private string secret;
	private bool enabled;
	/// <summary>
	/// The shorter constructors chain to the three-argument one with enabled true, so a pair is
	/// enabled unless stated otherwise.
	/// </summary>
	internal TokenPair():this("","",true)
	{
	}
	internal TokenPair(string token,string secret):this(token,secret,true)
	{
	}
	internal TokenPair(string token,string secret,bool enabled)
	{
		this.token=token;
		this.secret=secret;
		this.enabled=enabled;
	}
	internal string GetToken()
	{
		string result=token;
		return result;
	}
	internal string GetSecret()
	{
		string result=secret;
		return result;
	}
	internal bool IsEnabled()
	{
		bool result=enabled;
		return result;
	}
	internal void SetSecret(string value)
	{
		secret=value;
	}
}

// The metadata cache and the reader entries of the REST metadata readers, moved out of
// TablesFeedReader.cs.
   internal class MetadataCache
   {
      /// <summary>
      /// Entities, Associations, ComplexTypes and Actions are looked up by name; Functions and
      /// AssociationSets are kept as lists.
      /// </summary>
      public StringDictionary<string, TableSchema> Entities = new StringDictionary<string, TableSchema>();
      public StringDictionary<string, ColumnInfo3> Associations = new StringDictionary<string, ColumnInfo3>();
      public StringDictionary<string, TableDefinition> ComplexTypes = new StringDictionary<string, TableDefinition>();
      public ItemCollection<TableInfo2> Functions = new ItemCollection<TableInfo2>();
      public StringDictionary<string, ResponseEnvelope> Actions = new StringDictionary<string, ResponseEnvelope>();
      public ItemCollection<ColumnInfo3> AssociationSets = new ItemCollection<ColumnInfo3>();
      public string Namespace = "";
      public string ServiceVersion = "";
   }

   internal sealed class ReaderState
   {
      public TableSchema Element = null;
      public SortInfo Sort = null;
      /// <summary>The property (the metadata parser's name of Sort).</summary>
      public SortInfo dot { get { return Sort; } set { Sort = value; } }
      public string Text = "";
   }

   internal sealed class TableEntry
   {
      /// <summary>
      /// An entry whose Kind is never set counts as an EntitySet.
      /// </summary>
      public string Kind = "EntitySet";
      public string Url = "";
      public string Name = "";
      public string Title = "";
      public NameValueStore Attributes = new NameValueStore();
   }
}
