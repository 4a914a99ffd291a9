using System;

namespace ceo190K {
	/// <summary>
	/// The column of the OData layer under the one-letter names its callers use: each stands for the
	/// named field of the same meaning; the scale, precision, source table, navigation property,
	/// and reflected-value flag have no named field; the value to write is the label and are kept here.
	/// </summary>
	internal partial class ODataColumn {
		public string A { get { return Name; } set { Name = value; } }
		public string I { get { return TableName; } set { TableName = value; } }
		public string f { get { return InternalColumnName; } set { InternalColumnName = value; } }
		public string h { get { return InternalDataType; } set { InternalDataType = value; } }
		public int dgd { get { return DataType; } set { DataType = value; } }
		public string dge { get { return Description; } set { Description = value; } }
		public string E { get { return Size; } set { Size = value; } }
		public string v { get { return EntityName; } set { EntityName = value; } }
		public string j { get { return SchemaNamespace; } set { SchemaNamespace = value; } }
		public string dgg { get { return Reference; } set { Reference = value; } }
		public string P { get { return NavigationEntitySet; } set { NavigationEntitySet = value; } }
		public string X { get { return NavigationRefTable; } set { NavigationRefTable = value; } }
		public string M { get { return NavigationIsCollection; } set { NavigationIsCollection = value; } }
		public string G { get { return ParentEntitySet; } set { ParentEntitySet = value; } }
		public bool dgi { get { return IsKey; } set { IsKey = value; } }
		public bool i { get { return IsInternalKey; } set { IsInternalKey = value; } }
		public bool W { get { return IsNullable; } set { IsNullable = value; } }
		public bool dgj { get { return IsCollection; } set { IsCollection = value; } }
		public bool b { get { return IsNavigation; } set { IsNavigation = value; } }
		public bool H { get { return IsRequired; } set { IsRequired = value; } }
		public bool V { get { return IsReadOnly; } set { IsReadOnly = value; } }
		public bool S { get { return IsEnumeration; } set { IsEnumeration = value; } }
		public bool dgk { get { return IsPseudoColumn; } set { IsPseudoColumn = value; } }
		public ODataList<EdmAnnotation> dgh { get { return EnumValues; } set { EnumValues = value; } }
		public TypedHashtable<string, ODataColumn> T { get { return ChildColumns; } set { ChildColumns = value; } }
		public TypedHashtable<string, string> dgm { get { return Properties; } set { Properties = value; } }
		public string k { get { return Label; } set { Label = value; } }
		public int t = -1;
		public int R = -1;
		public string q = "";
		public string O = "";
		public bool dgl = false;
	}

	/// <summary>The error paths of a response under the names its callers use: r the message paths, g the code paths.</summary>
	internal partial class ODataErrorPaths {
		public static string[] r { get { return MessagePaths; } }
		public static string[] g { get { return CodePaths; } }
	}

	/// <summary>
	/// The response reader under the names its callers use: dgq the collection format, f the
	/// navigation property; dgp (the response is the entity of an id URL) and Y (the response is a
	/// singleton) read the response as one entity, whatever the settings' parent type.
	/// </summary>
	internal partial class ODataResponseReader {
		public string dgq { get { return CollectionFormat; } set { CollectionFormat = value; } }
		public string f { get { return NavigationProperty; } set { NavigationProperty = value; Reconfigure(); } }
		public bool dgp { get { return single; } set { single = value; Reconfigure(); } }
		public bool Y { get { return single; } set { single = value; Reconfigure(); } }
		private bool single = false;

		private void Reconfigure() {
			if (single) {
				parentType = "Singleton";
			}
			ConfigureJson(Context);
			ConfigureXml(Context);
		}
	}
}
