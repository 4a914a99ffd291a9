using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace GoogleSheets {
	/// <summary>Takes each row a response reader has made in a context (JsonStreamBase.R registers it).</summary>
	internal interface IWarningListener {
		void xV(IRequestContext context);
	}

	/// <summary>A response handler that takes the rows of a response one by one (the writers' Attach looks for it): AdvancePage takes a row made in the context's output row.</summary>
	internal interface IPagingHandler {
		void AdvancePage(IRequestContext context);
	}

	/// <summary>
	/// Runs one HTTP request of an operation and turns its response into rows (ResultStep): the
	/// request is the input item of the context (url, requesttype, postdata, authtoken, the proxy
	/// and SSLServerCert settings, the paths the response is read at). The writer that CreateWriter
	/// gives reads the body; each row it makes goes through the steps added with L in order (a step
	/// that has rows takes the row; one that then has a footer keeps the row back, as the header
	/// row and empty rows are) and is pushed. An error status throws the error the error reader
	/// found in the body, or the status.
	/// </summary>
	internal abstract class HttpResponseHandler : IApiMethod, IWarningListener, IPagingHandler {
		protected internal IRequestContext Request;
		private readonly ExpressionList<IValueWriter> steps = new ExpressionList<IValueWriter>();

		public abstract OutputWriter CreateWriter();

		/// <summary>Adds a step the rows go through.</summary>
		public void L(IValueWriter step) { steps.Add(step); }

		public void Execute(IRequestContext context) {
			Request = context;
			// An operation that hands its request settings to the run (OpSettings: the paged and
			// iterated reads) has them written into the request item this step reads.
			RequestSettings shared = context.GetObject("OpSettings") as RequestSettings;
			if (shared != null && ErrorContext.fY(context.GetInput("url"))) OperationContext.WriteSettings(context.GetInputItem(), shared);
			for (int i = 0; i < steps.GetCount(); i++) steps.ItemAt(i).Initialize(context);
			OutputWriter writer = CreateWriter();
			if (writer.Request == null) writer.Initialize(context);
			writer.Attach(this);
			writer.PostInitialize();
			writer.CreateReader();

			HttpWebResponse response = Send(context);
			int status = (int)response.StatusCode;
			try {
				using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8)) {
					char[] buffer = new char[8192];
					int n;
					while ((n = reader.Read(buffer, 0, buffer.Length)) > 0) writer.WriteChars(buffer, 0, n);
				}
			} finally {
				response.Close();
			}
			if (status >= 400) {
				ErrorResponseParser errors = writer.Reader as ErrorResponseParser;
				ApiException error = errors == null ? null : errors.BuildResult();
				throw error ?? new ApiException(status.ToString(), "[" + status + "] " + response.StatusDescription);
			}
			writer.Finish();
			// A step that kept the rows back (a footer: the column definitions of the scanned rows)
			// writes its own rows once the body has been read.
			for (int i = 0; i < steps.GetCount(); i++)
				if (steps.ItemAt(i).HasFooter()) steps.ItemAt(i).OnStart(context);
		}

		/// <summary>A row of a paged reader (ResultWriter): as any row the reader made.</summary>
		public void AdvancePage(IRequestContext context) { xV(context); }

		/// <summary>A row the reader made in the context's output row: the steps shape it, then it is pushed.</summary>
		public void xV(IRequestContext context) {
			Item row = context.GetOutputItem();
			for (int i = 0; i < steps.GetCount(); i++) {
				IValueWriter step = steps.ItemAt(i);
				step.OnRow(row);
				if (!step.HasRows()) continue;
				step.ProcessRow(row);
				if (step.HasFooter()) {
					row.SetValues(new System.Collections.ArrayList());
					row.SetNameMap(new ObjectMap());
					return;
				}
			}
			context.PushOutput();
		}

		internal static HttpWebResponse Send(IRequestContext context) {
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(context.GetInput("url"));
			request.Method = ErrorContext.YI(context.GetInput("requesttype"), "GET").ToUpperInvariant();
			int timeout = ErrorContext.ToInt(context.GetInput("Timeout"), 0);
			if (timeout > 0) request.Timeout = timeout * 1000;
			if (!ErrorContext.fY(context.GetInput("authtoken"))) request.Headers[HttpRequestHeader.Authorization] = "Bearer " + context.GetInput("authtoken");
			if (!ErrorContext.fY(context.GetInput("ProxyServer"))) {
				WebProxy proxy = new WebProxy(context.GetInput("ProxyServer"), ErrorContext.ToInt(context.GetInput("ProxyPort"), 80));
				if (!ErrorContext.fY(context.GetInput("ProxyUser"))) proxy.Credentials = new NetworkCredential(context.GetInput("ProxyUser"), context.GetInput("ProxyPassword"));
				request.Proxy = proxy;
			}
			string serverCert = context.GetInput("SSLServerCert");
			request.ServerCertificateValidationCallback = delegate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors) {
				return errors == SslPolicyErrors.None || AcceptsCertificate(serverCert, certificate);
			};
			string body = context.GetInput("postdata");
			if (!ErrorContext.fY(body) || request.Method == "POST" || request.Method == "PUT" || request.Method == "PATCH") {
				byte[] bytes = Encoding.UTF8.GetBytes(body ?? "");
				request.ContentType = ErrorContext.YI(context.GetInput("contenttype"), "application/json");
				request.ContentLength = bytes.Length;
				using (Stream stream = request.GetRequestStream()) stream.Write(bytes, 0, bytes.Length);
			}
			try {
				return (HttpWebResponse)request.GetResponse();
			} catch (WebException e) {
				HttpWebResponse response = e.Response as HttpWebResponse;
				if (response == null) throw new ApiException("HTTP", e.Message, e);
				return response;
			}
		}

		/// <summary>SSLServerCert accepts a certificate: "*" any, else the one whose thumbprint it names.</summary>
		private static bool AcceptsCertificate(string setting, X509Certificate certificate) {
			if (ErrorContext.fY(setting) || certificate == null) return false;
			if (setting.Trim() == "*") return true;
			string wanted = setting.Replace(" ", "").Replace(":", "");
			return ErrorContext.EqualsIC(new X509Certificate2(certificate).Thumbprint, wanted);
		}
	}
}
