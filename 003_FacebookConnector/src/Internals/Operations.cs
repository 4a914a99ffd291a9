namespace FacebookConnector
{
	/// <summary>The base of the part's filter builders (FacebookFilterBuilder keeps its own state).</summary>
	internal abstract class FilterBuilderBase
	{
	}

	/// <summary>What a request hands its rows to: CollectOutput for each entity read, OnBatch for a batch of them.</summary>
	internal interface IOAuthProvider
	{
		void CollectOutput(IRequestContext context);
		void OnBatch(ResultList<IParameterBag> rows);
	}
}

namespace FacebookConnector
{
	/// <summary>Told the first bytes of a fetched file (to tell its media type).</summary>
	internal interface IMediaCallback
	{
		void OnFileHeaderBytes(int chunk, long position, int length, byte[] bytes);
	}

	/// <summary>Describes an upload operation's inputs and outputs.</summary>
	internal interface IMediaDescriber
	{
		string GetDescription();
	}

	/// <summary>A growing byte buffer: mm appends, k gives the bytes.</summary>
	internal sealed class ByteStream
	{
		private readonly System.IO.MemoryStream bytes = new System.IO.MemoryStream();

		public void mm(byte[] data, int offset, int length)
		{
			bytes.Write(data, offset, length);
		}

		public byte[] k()
		{
			return bytes.ToArray();
		}

		/// <summary>Writes bytes (Bv); FY flushes them.</summary>
		public void Bv(byte[] data)
		{
			bytes.Write(data, 0, data.Length);
		}

		public void FY()
		{
			bytes.Flush();
		}
	}
}

namespace FacebookConnector
{
	/// <summary>A local file to upload: P gives its length; GetDirectorySeparator the path separator.</summary>
	internal sealed class ContentLengthParser
	{
		internal readonly string Path;

		public ContentLengthParser(string path)
		{
			Path = path;
		}

		/// <summary>Whether the file or folder exists (E).</summary>
		public bool E()
		{
			return System.IO.File.Exists(Path) || System.IO.Directory.Exists(Path);
		}

		/// <summary>The folder of the file (q).</summary>
		public string q()
		{
			return System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Path));
		}

		/// <summary>Makes the folder with its parents (Ua).</summary>
		public void Ua()
		{
			System.IO.Directory.CreateDirectory(Path);
		}

		/// <summary>Deletes the file (T).</summary>
		public void T()
		{
			System.IO.File.Delete(Path);
		}

		public int P()
		{
			return (int)new System.IO.FileInfo(Path).Length;
		}

		public static string G()
		{
			return GetDirectorySeparator();
		}

		public static string GetDirectorySeparator()
		{
			return System.IO.Path.DirectorySeparatorChar.ToString();
		}
	}

	/// <summary>Reads a local file: iU fills the buffer with its bytes.</summary>
	internal sealed class BufferedReader
	{
		private readonly ContentLengthParser file;

		public BufferedReader(ContentLengthParser file)
		{
			this.file = file;
		}

		public void iU(byte[] buffer)
		{
			using (System.IO.FileStream stream = System.IO.File.OpenRead(file.Path))
			{
				int read = 0;
				while (read < buffer.Length)
				{
					int n = stream.Read(buffer, read, buffer.Length - read);
					if (n <= 0)
					{
						break;
					}
					read += n;
				}
			}
		}
	}
}

namespace FacebookConnector
{
	/// <summary>The application insights InsightSchemaGenerator writes schemas for.</summary>
	internal enum InsightType
	{
		API_AVG_REQUEST_TIME, API_CALLS, API_CALLS_BY_METHOD, API_ERRORS, API_ERRORS_BY_METHOD, API_ERROR_RATE_BY_METHOD, APP_BLOCKS, APP_CENTER_INITIAL_PERMISSION_GRANTS, APP_CENTER_INITIAL_PERMISSION_REQUESTS, APP_EVENT, APP_NOTIFICATION_CLICKS, APP_NOTIFICATION_HIDES, APP_NOTIFICATION_HIDE_RATE, APP_NOTIFICATION_IMPLICIT_ACCEPTS, APP_NOTIFICATION_IMPRESSIONS, APP_NOTIFICATION_REJECTS, APP_NOTIFICATION_SENDS, APP_NOTIFICATION_SPAM_RATE, APP_NOTIFICATION_SPAM_REPORTS, APP_NOTIFICATION_TOTAL_ACCEPTS, APP_NOTIFICATION_UNHIDES, FACEBOOK_FEATURES_DAILY_ACTIVE_USERS, FACEBOOK_FEATURES_MONTHLY_ACTIVE_USERS, FACEBOOK_FEATURES_WEEKLY_ACTIVE_USERS, FACEBOOK_LOGIN_TOTAL_USERS, GAMER_GROUP_JOINS, GAMER_GROUP_LEAVES, GAMER_GROUP_POSTS, GAMER_GROUP_POST_COMMENTS, GAMER_GROUP_POST_LIKES, GAMER_GROUP_SESSION_START_GUESTS, GAMER_GROUP_SESSION_START_MEMBERS, GAMER_GROUP_VISITS, INITIAL_PERMISSION_GRANTS, LOGIN_DIALOG_ADDITIONAL_PERMISSION_GRANTS, LOGIN_DIALOG_ADDITIONAL_PERMISSION_REQUESTS, LOGIN_DIALOG_INITIAL_PERMISSION_GRANTS, LOGIN_DIALOG_INITIAL_PERMISSION_REQUESTS, LOGIN_DIALOG_PUBLISH_PERMISSION_GRANTS, LOGIN_DIALOG_PUBLISH_PERMISSION_REQUESTS, MOBILE_REFERRALS, MOBILE_REFERRAL_INSTALLS, PAYMENTS_DAILY_CHARGEBACKS, PAYMENTS_DAILY_REFUNDS, PAYMENTS_DAILY_SPEND, PERMISSION_REVOCATIONS, REQUEST_ACCEPTS, REQUEST_BLOCKS, REQUEST_IMPRESSIONS, REQUEST_SENDS, REQUEST_SPAM_RATE, STORY_CLICKS, STORY_COMMENTS, STORY_IMPRESSIONS, STORY_LIKES, STORY_PUBLISHES, STORY_SPAM_RATE, STRUCTURED_REQUEST_ACCEPTS, STRUCTURED_REQUEST_IMPRESSIONS, STRUCTURED_REQUEST_SENDS, TOTAL_REFERRALS
	}
}
