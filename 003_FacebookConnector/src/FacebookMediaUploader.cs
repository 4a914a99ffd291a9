/*
 * Sends a photo or video to a Graph API media edge as a form POST. When MediaType is not given,
 * Execute fetches the source, and OnFileHeaderBytes sets MediaType from the leading bytes. Local
 * files go out as a multipart body built in ByteBuffer, and remote URLs go out as a url-encoded
 * body in FormBody. AddFormField writes to whichever of the two IsMultipart selects, so that flag
 * is set before any field is added.
 */
using System;



using System.Text;



using System.Transactions;

using System.Data;




namespace FacebookConnector

{
	internal class FacebookMediaUploader : FormPostOperationBase, IRequestHandler, IMediaCallback, IMediaDescriber

	{

		public void Execute(IRequestContext context)

		{

			requestContext = context;

			string source = context.GetInput("Source");

			if (Strings.IsNullOrEmpty(source))

			{

				throw MessageLocalizer.CreateException("", "Invalid media source: {0}", source);

			}

			MediaType = context.GetInput("MediaType");

			if (Strings.IsNullOrEmpty(MediaType))

			{

				DetectMediaType(source);

				// Detection leaves MediaType empty when no signature matches, and the upload is
				// then skipped without any error.
				if (Strings.IsNullOrEmpty(MediaType))

				{

					return;
				}

			}

			string url = (Strings.EqualsIgnoreCase(MediaType, "videos") ? "https://graph-video.facebook.com/v{0}/" : "https://graph.facebook.com/v{0}/");

			string target = context.GetInput("Target");

			if (Strings.IsNullOrEmpty(target))

			{

				target = "me";

			}

			// Example: Version "N", no Target and MediaType "photos" give
			// vN/me/photos?access_token=T on the regular host; "videos" switches to the video
			// host.
			url = string.Format(url, context.GetInput("Version")) + target + "/" + MediaType + "?access_token=" + context.GetInput("AccessToken");

			if (IsLocalPath(source))

			{

				source = StripFileScheme(source);

				IsMultipart = true;

				contentType = "multipart/form-data ; boundary=" + boundary;

				BufferedReader cyr = null;

				ContentLengthParser hvr = new ContentLengthParser(source);

				// The whole file is read into one array sized by hvr.P(). The file part goes to
				// ByteBuffer before any field part, so it is the first part of the body.
				byte[] data = new byte[hvr.P()];

				try

				{

					cyr = new BufferedReader(hvr);

					cyr.iU(data);

					string type = GetContentType(MediaType, source);

					string s1 = Strings.LI("\r\n--{0}\r\nContent-Disposition: form-data; name=\"{1}\"; filename=\"{2}\"\r\nContent-Type: {3}\r\n\r\n", new string[]{boundary,"source",source,type});

					byte[] postheader = Encoding.UTF8.GetBytes(s1);

					ByteBuffer.mm(postheader, 0, postheader.Length);

					ByteBuffer.mm(data, 0, data.Length);

				}

				catch (Exception e)

				{

					throw new FilterException("", Strings.LT(e));

				}

			}

			else

			{

				contentType = "application/x-www-form-urlencoded";

				// Remote sources are passed by URL: videos use file_url and everything else uses
				// url. This first pair carries no leading '&', which AddFormField relies on.
				string LS = "url";

				if (Strings.EqualsIgnoreCase(MediaType, "videos"))

				{

					LS = "file_url";

				}

				FormBody.Append(LS + "=" + Strings.vR(source));

			}

			string caption = context.GetInput("caption");

			if (!Strings.IsNullOrEmpty(caption))

			{

				AddFormField("caption", caption);

			}

			if (!Strings.EqualsIgnoreCase(MediaType, "videos"))

			{

				// published is sent only for non-video uploads, defaulting to true; bool
				// concatenation yields "True" or "False".
				bool published = Strings.xj(context.GetInput("published"), true);

				AddFormField("published", published + "");

			}

			string description = context.GetInput("description");

			if (!Strings.IsNullOrEmpty(description))

			{

				AddFormField("description", description);

			}

			string title = context.GetInput("title");

			if (!Strings.IsNullOrEmpty(title))

			{

				AddFormField("title", title);

			}

			// The closing boundary goes last, after every field part, and only then is body taken
			// from ByteBuffer.k().
			if (IsMultipart)

			{

				string s1 = "\r\n--" + boundary + "--" + "\r\n";

				byte[] postback = Encoding.UTF8.GetBytes(s1);

				ByteBuffer.mm(postback, 0, postback.Length);

				body = ByteBuffer.k();

			}

			else

			{

				SetObjectId(FormBody.ToString());

			}

			ExecuteFormPost(context, url);

		}

		private static string StripFileScheme(string sourcePath)

		{

			sourcePath = Strings.ww(sourcePath);

			if (Strings.vH(StringHelper.u(sourcePath, 0, 7)).StartsWith("file://"))

			{

				sourcePath = StringHelper.V(sourcePath, 7);

			}

			return sourcePath;

		}

		/// <summary>
		/// Drives Parser with this object as the callback target, so MediaType is set from inside
		/// OnFileHeaderBytes. A ConnectorException whose text equals "Interrupted." ignoring case
		/// is swallowed; any other is rethrown.
		/// </summary>
		private void DetectMediaType(string source)

		{

			try

			{

				HttpRequest ra = new HttpRequest(requestContext.iK());

				ra.GT(source);

				Parser = new HttpRequestWrapper(ra);

				Parser.H(this);

				Parser.f();

				Parser.B();

			}

			catch (ConnectorException ame)

			{

				if (Strings.EqualsIgnoreCase(Strings.ww(Strings.LT(ame)), "Interrupted."))

				{

				}

				else

				{

					throw ame;

				}

			}

		}

		/// <summary>
		/// Checks run in the order photo, video, local path, so a local file of unknown type yields
		/// "notlocalmedia" and a remote one yields an empty string.
		/// </summary>
		public static string GetMediaKind(string name)

		{

			if (IsPhotoFile(name))

			{

				return "photos";
			}

			else if (IsVideoFile(name))

			{

				return "videos";
			}

			else if (IsLocalPath(name))

			{

				return "notlocalmedia";
			}

			else

			{

				return "";
			}

		}

		private static bool IsVideoFile(string name)

		{

			string t = GetFileExtension(name);

			// Membership is a substring search of this one comma-separated text, not a per-item
			// match.
			string su = "3g2, 3gp, 3gpp, asf, avi, dat, divx, dv, f4v, flv, gif, m2ts, m4v, mkv, mod, mov, mp4, mpe, mpeg, mpeg4, mpg, mts, nsv, ogm, ogv, qt, tod, ts, vob, wmv";

			if (su.Contains(Strings.vH(t)))

			{

				return true;
			}

			else

			{

				return false;
			}

		}

		public static bool IsPhotoFile(string name)

		{

			string t = GetFileExtension(name);

			// An empty or null extension, which ExtractUrlExtension returns when a period follows
			// '?', counts as not a photo.
			if (Strings.IsNullOrEmpty(t))

			{

				return false;
			}

			string su = "jpeg,jpg,png,gif,tiff,bmp";

			if (su.Contains(Strings.vH(t)))

			{

				return true;
			}

			else

			{

				return false;
			}

		}

		public static string GetFileExtension(string fileName)

		{

			if (IsLocalPath(fileName))

			{

				return Strings.H(fileName).Substring(1);
			}

			else

			{

				return ExtractUrlExtension(fileName);
			}

		}

		/// <summary>
		/// Looks only after the last '/' and uses the first '.' found there. Example: for
		/// "a/b.jpg?x=1", lastSlash is 1, startQuery 7 and lastPeriod 3, so StringHelper.u gets 4
		/// and 7. For "a/b?x.y" the period follows '?', so the result is null.
		/// </summary>
		public static string ExtractUrlExtension(string path)

		{

			int lastSlash = path.LastIndexOf('/');

			int startQuery = path.IndexOf('?', lastSlash);

			int lastPeriod = path.IndexOf('.', lastSlash);

			if (lastPeriod > startQuery && startQuery != -1)

			{

				return null;
			}

			else if (startQuery == -1)

			{

				return StringHelper.V(path, lastPeriod + 1);
			}

			else

			{

				return StringHelper.u(path, lastPeriod + 1, startQuery);
			}

		}

		private string GetContentType(string type, string fileName)

		{

			string extension = Strings.H(fileName).Substring(1);

			if (Strings.EqualsIgnoreCase(type, "videos"))

			{

				return "video/" + extension;
			}

			else

			{

				return "image/" + extension;
			}

		}

		public static bool IsLocalPath(string path)

		{

			path = Strings.ww(path);

			if (path.StartsWith("http://") || path.StartsWith("https://"))

			{

				return false;
			}

			else

			{

				return true;
			}

		}

		/// <summary>
		/// Multipart fields become their own part after a CRLF and boundary line; url-encoded
		/// fields are appended as &amp;name=value.
		/// </summary>
		private void AddFormField(string fieldname, string value)

		{

			if (IsMultipart)

			{

				string headerStr = "\r\n--" + boundary + "\r\n";

				string hs = Strings.LI("{0}" + "Content-Disposition: form-data; name=\"{1}\";\r\n\r\n{2}", new string[]{headerStr,fieldname,value});

				byte[] textHeader = Strings.LA(hs);

				ByteBuffer.mm(textHeader, 0, textHeader.Length);

			}

			else

			{

				FormBody.Append("&" + fieldname + "=" + Strings.vR(value));

			}

		}

		public override string GetDescription()

		{

			string info = null;

			return info;

		}

		internal TextBuilder FormBody = new TextBuilder();

		internal ByteStream ByteBuffer = new ByteStream();

		internal bool IsMultipart = false;

		internal string MediaType = "";

		/// <summary>
		/// Kept so that OnFileHeaderBytes can call Parser.y() after checking the bytes.
		/// </summary>
		internal HttpRequestWrapper Parser = null;

		/// <summary>
		/// Of these parser callbacks, only OnFileHeaderBytes acts; the rest ignore their events.
		/// </summary>
		public void OnHeaderReceived(int index, string header)

		{

		}

		public void OnNamedIntValue(string name, int value, string text)

		{

		}

		public void OnStringValue(int index, string value)

		{

		}

		public void OnCount(int count)

		{

		}

		public void OnIntStringEvent(int code, string text)

		{

		}

		public void OnPairReceived(string name, string value)

		{

		}

		public void OnNamedValue(int index, string name, string value)

		{

		}

		public void OnBoolArray(string name, bool[] flags)

		{

		}

		public void OnMetadata(string first, string second, string third, string fourth, string fifth, bool flag)

		{

		}

		public void OnBinaryData(byte[] data, string first, string second, string third, bool[] flags)

		{

		}

		public void OnMessage(string message)

		{

		}

		public void OnStatusCode(int statusCode)

		{

		}

		public void OnNamedMessage(string name, int code, string message)

		{

		}

		/// <summary>
		/// Only chunk 1 contributes: bytes at indexes 0 through 20, at most 21, pass one by one
		/// through Strings.Lq and Strings.DK into the string that DetectSignature matches. Errors
		/// from DetectSignature are swallowed, so Parser.y() still runs.
		/// </summary>
		public void OnFileHeaderBytes(int chunk, long position, int length, byte[] bytes)

		{

			string value = "";

			if (chunk == 1)

			{

				for (int x = 0;x <= 20 && x < bytes.Length;x++)

				{

					value += Strings.DK(Strings.Lq(new byte[]{bytes[x]}, 0, 1), 1, true);

				}

			}

			try

			{

				DetectSignature(value);

			}

			catch (Exception)

			{

			}

			Parser.y();

		}
		/// <summary>
		/// A match in the first group of prefixes sets "photos". Otherwise a second group is tested
		/// on StringHelper.V(value, 8), and one more prefix on the whole value, to set "videos"; no
		/// match leaves MediaType unchanged.
		/// </summary>
		private void DetectSignature(string value)

		{

			if (value.StartsWith("FFD8FF") || value.StartsWith("89504E470D0A1A0A") || value.StartsWith("4D4D002A") || value.StartsWith("49492A00") || value.StartsWith(Strings.DK(Strings.Lq(Strings.LA("GIF87a"), 0, 6), 6, true)) || value.StartsWith(Strings.DK(Strings.Lq(Strings.LA("GIF89a"), 0, 6), 6, true)) || value.StartsWith(Strings.DK(Strings.Lq(Strings.LA("BM"), 0, 2), 2, true)))

			{

				MediaType = "photos";
			}

			else

			{

				var st = StringHelper.V(value, 8);

				if (st.StartsWith("667479704D534E56") || st.StartsWith("6674797069736F6D") || st.StartsWith("667479706D703431") || st.StartsWith("667479706D703432") || st.StartsWith("6D6F6F76") || value.StartsWith("3026B2758E66CF11A6D900AA0062CE6C"))

				{

					MediaType = "videos";
				}

			}

		}

	}

}
