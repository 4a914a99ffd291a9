/*
 * Holds an operation's request options on top of HttpClientSettings. These are the request type,
 * URLs, post data, the transform-sink flag, repeat and sub-repeat element lists, and path maps for
 * elements, aggregates and delimited values. LoadSettings copies options from an input item, but
 * each one is guarded. Strings are guarded by ErrorContext.fY on the current value, lists by a
 * zero count, maps by B() returning zero, and the sink flag only while it is false. The getters
 * return the live collections, so callers that change them change the settings.
 */
using EvdeFen.Sql;

namespace GoogleSheets
{
	internal class RequestSettings : HttpClientSettings
	{
		private string requestType = "";
		private string baseUrl = "";
		private string postData = "";
		private bool useTransformSink = false;
		private KeyIndexMap<string, string> elementPaths = new KeyIndexMap<string, string>();
		private KeyIndexMap<string, string> aggregatePaths = new KeyIndexMap<string, string>();
		private KeyIndexMap<string, string> delimitedPaths = new KeyIndexMap<string, string>();
		private ExpressionList<string> subRepeatElements = new ExpressionList<string>();
		private ExpressionList<string> repeatElements = new ExpressionList<string>();
		/// <summary>
		/// Stays WriterType.BOTH until SetFormat changes it.
		/// </summary>
		protected internal WriterType format = WriterType.BOTH;
		private string reservedValue = "";
		private KeyIndexMap<string, string> reservedMap = new KeyIndexMap<string, string>();

		public RequestSettings()
		{
		}

		public string GetRequestType()
		{
			string c = this.requestType;
			return c;
		}

		public void SetRequestType(string c)
		{
			this.requestType = c;
		}

		public KeyIndexMap<string, string> GetElementPaths()
		{
			KeyIndexMap<string, string> c = this.elementPaths;
			return c;
		}

		public KeyIndexMap<string, string> GetAggregatePaths()
		{
			KeyIndexMap<string, string> c = this.aggregatePaths;
			return c;
		}

		public void AddAggregatePath(string c, string e)
		{
			// The arguments reach R in reverse order, e then c. LoadSettings passes aggregatepath
			// first and aggregatename second, so to match it callers give the name first and the
			// path second.
			this.aggregatePaths.R(e, c);
		}

		public KeyIndexMap<string, string> GetDelimitedPaths()
		{
			KeyIndexMap<string, string> c = this.delimitedPaths;
			return c;
		}

		public void AddDelimitedPath(string c, string e)
		{
			// Also reversed, but LoadSettings passes delimitedname first here, so to match it
			// callers give the path first and the name second, the opposite of AddAggregatePath.
			this.delimitedPaths.R(e, c);
		}

		public ExpressionList<string> GetSubRepeatElements()
		{
			ExpressionList<string> c = this.subRepeatElements;
			return c;
		}

		public ExpressionList<string> GetRepeatElements()
		{
			ExpressionList<string> c = this.repeatElements;
			return c;
		}

		public void AddRepeatElement(string c)
		{
			this.repeatElements.Add(c);
		}

		public string GetPostData()
		{
			string c = this.postData;
			return c;
		}

		public bool GetUseTransformSink()
		{
			bool c = this.useTransformSink;
			return c;
		}

		public WriterType GetFormat()
		{
			WriterType c = this.format;
			return c;
		}

		public void SetFormat(WriterType c)
		{
			this.format = c;
		}

		public void LoadSettings(Item c)
		{
			if (ErrorContext.fY(this.requestType) && !ErrorContext.fY(c.GetEntry("requesttype")))
			{
				this.requestType = c.GetEntry("requesttype");
			}

			if (ErrorContext.fY(this.postData) && !ErrorContext.fY(c.GetEntry("postdata")))
			{
				this.postData = c.GetEntry("postdata");
			}

			if (ErrorContext.fY(this.baseUrl) && !ErrorContext.fY(c.GetEntry("baseurl")))
			{
				this.baseUrl = c.GetEntry("baseurl");
			}

			// requestUrl is not declared in this class; it is filled from the url entry under the
			// same kind of guard.
			if (ErrorContext.fY(this.requestUrl) && !ErrorContext.fY(c.GetEntry("url")))
			{
				this.requestUrl = c.GetEntry("url");
			}

			// Once the flag is true, later calls leave it alone; while false, it takes the
			// converted entry whenever one is given.
			if (!this.useTransformSink && !ErrorContext.fY(c.GetEntry("usetransformsink")))
			{
				this.useTransformSink = ErrorContext.ToBool(c.GetEntry("usetransformsink"), false);
			}

			// Reads every repeatelementxpath value, but only while the list is empty, so a list
			// seeded earlier through AddRepeatElement is kept.
			if (this.repeatElements.GetCount() == 0)
			{
				for (int I = 0; I < c.GetValueCount("repeatelementxpath"); I++)
				{
					this.repeatElements.Add(c.GetEntry("repeatelementxpath", I));
				}
			}

			if (this.subRepeatElements.GetCount() == 0)
			{
				for (int I = 0; I < c.GetValueCount("subrepeatelement"); I++)
				{
					this.subRepeatElements.Add(c.GetEntry("subrepeatelement", I));
				}
			}

			// The loop count comes from elementname, and elementpath at the same index is paired
			// with it; the path goes to R first.
			if (this.elementPaths.B() == 0)
			{
				for (int I = 0; I < c.GetValueCount("elementname"); I++)
				{
					this.elementPaths.R(c.GetEntry("elementpath", I), c.GetEntry("elementname", I));
				}
			}

			if (this.aggregatePaths.B() == 0)
			{
				for (int I = 0; I < c.GetValueCount("aggregatepath"); I++)
				{
					this.aggregatePaths.R(c.GetEntry("aggregatepath", I), c.GetEntry("aggregatename", I));
				}
			}

			if (this.delimitedPaths.B() == 0)
			{
				// Counted by delimitedpath but stored with delimitedname first, the reverse of the
				// element and aggregate maps.
				for (int I = 0; I < c.GetValueCount("delimitedpath"); I++)
				{
					this.delimitedPaths.R(c.GetEntry("delimitedname", I), c.GetEntry("delimitedpath", I));
				}
			}
		}
	}
}
