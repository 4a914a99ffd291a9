/*
 * Reports the remaining request allowance for each API resource. Process sends one GET through
 * Requester.Execute, checks that the response is JSON and loads the body into the
 * responseContainer field. If that succeeds, ReadEntries walks the nested resource groups and
 * emits one record per endpoint with its remaining count, limit and reset time. The field is
 * shared by Process, ReadEntries and RequireAttribute, and Execute disposes it in a finally block
 * whether or not the call fails.
 */
using System;

namespace Twitter.Connector
{
	class RateLimitStatusHandler : TwitterConnectorBase, ICommand
	{
		/// <summary>
		/// Holds the parsed response between Process and the reading methods, which move its
		/// current XPath position as they go.
		/// </summary>
		private JsonExtractor responseContainer = new JsonExtractor();

		public void Execute(IOperationContext container)
		{
			Connection = container;

			try
			{
				// The inner try converts errors to ApiException, and the outer finally then
				// disposes the extractor on both success and failure.
				try
				{
					Process(Connection.GetOutput());
				}
				catch (Exception e)
				{
					throw new ApiException(StringHelper.GetErrDetail(e));
				}
			}
			finally
			{
				responseContainer.Dispose();
			}
		}

		private void Process(ExecutionContext2 output)
		{
			// Authenticate the call.
			ConfigureAuthentication();

			string endpoint = "https://api.twitter.com/1.1/application/rate_limit_status.json";
			ItemBag channel = new ItemBag();

			// resources is forwarded only when it is non-empty.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("resources")))
				channel.Add("resources", Connection.GetInput("resources"));

			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);

			// The request goes straight through Requester.Execute, with the context and extra
			// flags passed explicitly.
			string value = Requester.Execute(con, channelSettings, output, "GET", endpoint, channel, Connection, false, null, true);
			string response = con.GetResponse();

			// A non-empty value from con.GetResponse that does not contain "json" stops the call
			// with a 500 error quoting that value. An empty value passes the check.
			if (!StringHelper.IsNullOrEmpty(response) && !response.Contains("json"))
			{
				throw ExceptionFactory2.Create("500", "Invalid JSON markup. Expected json, but instead found [{0}].", new object[] { response });
			}
			// We keep this response message in memory by setting property ReturnRawString to false...
			responseContainer.setSetting("ReturnRawString=False");

			// successfulResponse stays false if any loading step throws. The exception is dropped
			// and ReadEntries is skipped, so Execute ends with no records and no error.
			bool successfulResponse = false;
			try
			{
				responseContainer.GetResponse(true);

				// This method populates our container channel with the desired response message.
				responseContainer.SetContent(value);
				responseContainer.SetXPath("/json/resources");

				successfulResponse = true;
			}
			catch (Exception)
			{

			}

			if (successfulResponse)
			{
				ReadEntries();
			}
		}

		private void ReadEntries()
		{
			// The size is counted at /json/resources, the position set in Process. Indexes are
			// 1-based, so i runs from 1 to size1 inclusive.
			int size1 = responseContainer.Size();
			// For each of our root sets
			for (int i = 1; i <= size1; i++)
			{
				responseContainer.SetXPath("/json/resources/[" + i + "]");
				// Get the size of this set
				int size2 = responseContainer.Size();
					// Since our structure is sets of arrays, and the fields are repeated throughout the arrays,
					// We must traverse 2 levels. 
				for (int j = 1; j <= size2; j++)
				{
					// The fields are read first through absolute paths. The XPath is then pointed
					// at the element itself, so that GetElementName returns that endpoint's name
					// for api_request.
					RequireAttribute("/json/resources/[" + i + "]/[" + j + "]");
					//  Set the context index to a member of the current array.
					responseContainer.SetXPath("/json/resources/[" + i + "]/[" + j + "]");
					Connection.AddOutput("api_request", responseContainer.GetElementName());
					// Next is called once per endpoint, after all of its outputs are added. Two
					// groups of three endpoints therefore give six calls.
					Connection.Next();
				}
			}
		}

		protected internal void RequireAttribute(string root)
		{
			// A field whose text is "null" is left off the record instead of being output.
			string value = ReadUnquotedValue(root + "/remaining", responseContainer);
			// Don't bother adding a field if it's null.
			if (!value.Equals("null"))
				Connection.AddOutput("remaining_requests", value);
			value = ReadUnquotedValue(root + "/reset", responseContainer);
			if (!value.Equals("null"))
			{
				// reset is in Unix seconds. A value of 3600 becomes 1970-01-01 01:00:00;
				// ToLocalTime treats that time as UTC because its Kind is unspecified, then shifts
				// it to local time. long.Parse throws on non-numeric text, and Execute turns that
				// into an ApiException.
				long s = long.Parse(value);
				DateTime reset = new DateTime(1970, 1, 1, 0, 0, 0, 0);
				reset = reset.AddSeconds(s);
				Connection.AddOutput("reset_time_seconds", value);
				Connection.AddOutput("reset_time", reset.ToLocalTime().ToString());
			}
			value = ReadUnquotedValue(root + "/limit", responseContainer);
			if (!value.Equals("null"))
				Connection.AddOutput("limit", value);
		}

		/// <summary>
		/// Builds the metadata text, declaring the five outputs that the reading methods add.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info " +
				"desc='Retrieves all the lists a user is subscribed to.'>");
			info.Append(AuthInputs);
			info.Append("<input name='resources' desc='The resources you want to get the remaining rate limits for.' />");
			info.Append(CommonInputs);
			info.Append("<output name='api_request' desc='The api request the rate limit information returned goes with.'/>");
			info.Append("<output name='remaining_requests' desc='The number of remaining available api requests.'/>");
			info.Append("<output name='reset_time' desc='When your available api requests will reset.'/>");
			info.Append("<output name='reset_time_seconds' desc='The time in seconds since 1/1/1970 when your remaining api requests will be reset.'/>");
			info.Append("<output name='limit' desc='Your limit of total api requests per rate limit window.'/>");
			info.Append("</mirorel:info>");
			return info.ToString();
		}
	}
}
