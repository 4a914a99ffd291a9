namespace ODataProvider
{
	/// <summary>The text builder the query and script builders write into.</summary>
	internal sealed class CamlStringBuilder
	{
		private TextBuffer text = new TextBuffer();

		public CamlStringBuilder() { }

		public CamlStringBuilder(int capacity) { }

		public CamlStringBuilder(string value) { this.vQ(value); }

		/// <summary>Appends the number.</summary>
		public CamlStringBuilder vQ(int value) { return this.vQ(value.ToString(System.Globalization.CultureInfo.InvariantCulture)); }

		/// <summary>Appends the character.</summary>
		public CamlStringBuilder vQ(char value) { return this.vQ(value.ToString()); }

		/// <summary>Appends the value's text.</summary>
		public CamlStringBuilder vQ(object value) { return this.vQ(value == null ? null : System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)); }

		/// <summary>Cuts the text to the length.</summary>
		public void V(int length) { this.text.SetLength(length); }

		/// <summary>Cuts the text to the length.</summary>
		public void a(int length) { this.text.SetLength(length); }

		/// <summary>Appends text.</summary>
		public CamlStringBuilder vQ(string value)
		{
			this.text.Append(value);
			return this;
		}

		/// <summary>Appends text.</summary>
		public CamlStringBuilder Append(string value) { return this.vQ(value); }

		/// <summary>Appends text.</summary>
		public CamlStringBuilder append(string value) { return this.vQ(value); }

		/// <summary>Inserts text at the index.</summary>
		public CamlStringBuilder AS(int index, string value)
		{
			this.text.InsertText(index, value);
			return this;
		}

		/// <summary>The length.</summary>
		public int X() { return this.text.GetLength(); }

		/// <summary>The length.</summary>
		public int GetLength() { return this.text.GetLength(); }

		/// <summary>Cuts the text to the length.</summary>
		public void SetLength(int length) { this.text.SetLength(length); }

		public override string ToString() { return this.text.GetText(); }
	}
}
