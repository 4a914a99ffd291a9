namespace ODataProvider
{
	/// <summary>The local file a client uploads from or downloads to, by its path.</summary>
	internal sealed class LocalFileInfo
	{
		private string path = "";

		/// <summary>Sets the path.</summary>
		public void W(string value) { this.path = value ?? ""; }

		/// <summary>Clears the path.</summary>
		public void h() { this.path = ""; }

		/// <summary>The path.</summary>
		public string l() { return this.path; }

		/// <summary>The path.</summary>
		public string s() { return this.path; }

		/// <summary>The length of the path, 0 when none is set.</summary>
		public int Y() { return this.path.Length; }
	}
}
