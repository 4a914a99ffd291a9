namespace GoogleCalendarProvider {
	/// <summary>Takes the fields of delimited or fixed-width text, record by record.</summary>
	internal interface RecordSink {
		void AddField(string value);
		void EndRecord();
	}

	/// <summary>Takes text in pieces.</summary>
	internal interface CharSink {
		void WriteBuffer(char[] chars);
		void WriteRange(char[] chars, int offset, int count);
		void Reset();
		void Finish();
	}

	/// <summary>A parser of delimited text.</summary>
	internal interface ICsvParser {
		bool HasEscape();
		void WriteText(string text);
	}

	/// <summary>Changes a column name before use (c).</summary>
	internal interface ValueFormatter {
		string c(string name);
	}
}
