using System;

namespace GoogleSheets {
	/// <summary>What a response is written as (RequestSettings.GetFormat).</summary>
	internal enum WriterType {
		BOTH
	}

	/// <summary>
	/// The settings of one HTTP request of an operation: its URL (age, set with bJ). RequestSettings
	/// adds the method, the body and the paths the response is read at.
	/// </summary>
	internal class HttpClientSettings {
		protected internal string age = "";

		public HttpClientSettings() { }

		/// <summary>Takes the URL of a request's settings item ("url").</summary>
		public HttpClientSettings(JsonWriter settings) {
			if (settings != null && !ErrorContext.fY(settings.Hr("url"))) age = settings.Hr("url");
		}

		public void bJ(string url) { age = url ?? ""; }
		public string GetUrl() { return age; }
	}
}
