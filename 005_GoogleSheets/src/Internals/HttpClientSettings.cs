using System;

namespace GoogleSheets {
	/// <summary>What a response is written as (RequestSettings.GetFormat).</summary>
	internal enum WriterType {
		BOTH
	}

	/// <summary>
	/// The settings of one HTTP request of an operation: its URL (requestUrl, set with SetUrl). RequestSettings
	/// adds the method, the body and the paths the response is read at.
	/// </summary>
	internal partial class HttpClientSettings {
		protected internal string requestUrl = "";

		public HttpClientSettings() { }

		/// <summary>Takes the URL of a request's settings item ("url").</summary>
		public HttpClientSettings(Item settings) {
			if (settings != null && !ErrorContext.fY(settings.GetEntry("url"))) requestUrl = settings.GetEntry("url");
		}

		public void SetUrl(string url) { requestUrl = url ?? ""; }
		public string GetUrl() { return requestUrl; }
	}
}

namespace GoogleSheets {
	internal partial class HttpClientSettings {
		/// <summary>The Referer header and the content type a request of these settings is sent with.</summary>
		protected internal string referer;
		protected internal string contentType;
		public void Fn(string value) { referer = value; }
		public void p(string value) { contentType = value; }
	}

	/// <summary>
	/// One HTTP request on its settings (the search and maps operations): sent by its executor (B
	/// sets it; R sends a GET), N gives the response's content type; t releases it.
	/// </summary>
	internal sealed class HttpRequest {
		internal readonly HttpClientSettings settings;
		internal string contentType;
		private HttpExecutor executor;
		public HttpRequest(HttpClientSettings settings) { this.settings = settings; }
		public void B(HttpExecutor executor) { this.executor = executor; }
		public void R() { (executor ?? (executor = new HttpExecutor())).R(this, "GET"); }
		public string N() { return contentType; }
		public void t() { }
	}

	/// <summary>
	/// Sends a request and gives the response text (p gives the last one again); a status of 400 or
	/// more throws with it, the text still kept.
	/// </summary>
	internal sealed class HttpExecutor {
		private string text;
		public string p() { return text; }
		public string R(HttpRequest request, string method) {
			System.Net.HttpWebRequest web = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(request.settings.GetUrl());
			web.Method = method;
			if (!ErrorContext.fY(request.settings.referer)) web.Referer = request.settings.referer;
			if (!ErrorContext.fY(request.settings.contentType)) web.Accept = request.settings.contentType;
			System.Net.HttpWebResponse response;
			try {
				response = (System.Net.HttpWebResponse)web.GetResponse();
			} catch (System.Net.WebException e) {
				response = e.Response as System.Net.HttpWebResponse;
				if (response == null) throw new ApiException("500", e.Message);
			}
			using (response)
			using (System.IO.StreamReader reader = new System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)) {
				request.contentType = response.ContentType;
				text = reader.ReadToEnd();
				if ((int)response.StatusCode >= 400) throw new ApiException(ErrorContext.fP((int)response.StatusCode), text);
				return text;
			}
		}
	}
}
