namespace ODataProvider
{
	// The types of the other JSON library that the IJson* interfaces only name (no caller reaches
	// a member of them): markers, so that the interfaces compile.

	/// <summary>The writer base that IJsonRecordWriter and IJsonPathWriter extend.</summary>
	internal interface olj { }
	/// <summary>The writer base that IJsonStreamWriter extends.</summary>
	internal interface I { }
	/// <summary>A token of a document.</summary>
	internal class oIN { }
	/// <summary>A table of a document store.</summary>
	internal class ovm { }
	/// <summary>A column of a document store.</summary>
	internal class ohr { }
	/// <summary>A reader and a writer of a document store.</summary>
	internal class oeI { }
	internal class oej { }
	/// <summary>A visitor of the token reader.</summary>
	internal class ovj { }
	/// <summary>An entry of the entry visitor.</summary>
	internal class xP { }
}
