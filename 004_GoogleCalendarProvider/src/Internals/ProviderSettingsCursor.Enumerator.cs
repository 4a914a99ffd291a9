namespace GoogleCalendarProvider {
	/// <summary>
	/// Walks the setting records of the chosen product's list: each record is 12 consecutive
	/// strings (key, display name, default, allowed values, description, ..., options), and Current
	/// is the record as an array.
	/// </summary>
	internal partial class ProviderSettingsCursor {
		private const int RecordLength = 12;

		public object Current {
			get {
				if (items == null || position < 0 || position >= items.Length) return null;
				string[] record = new string[RecordLength];
				System.Array.Copy(items, position, record, 0, RecordLength);
				return record;
			}
		}

		public bool MoveNext() {
			if (items == null) return false;
			position += RecordLength;
			return position < items.Length;
		}

		public void Reset() { position = -RecordLength; }
	}
}
