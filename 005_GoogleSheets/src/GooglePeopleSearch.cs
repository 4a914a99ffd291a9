/*
 * Runs a people search and turns each returned person into output columns. Execute builds the
 * request URL from the query, language, maxresults and pagetoken inputs and sends it through the
 * inherited SendRequest. It loads the reply into a new JsonReader kept in the inherited field h
 * and walks /json/items one person at a time. Plain properties become columns under their own
 * names. The name and image objects, and the emails, urls, organizations and placesLived arrays,
 * become prefixed columns. Each person's row also gets the response's nextPageToken.
 * GetDescription returns the markup that lists these inputs and outputs.
 */
using System;
namespace GoogleSheets
{
	class GooglePeopleSearch : GooglePlusServiceBase, IApiMethod
	{
		public void Execute(IRequestContext context)
		{
			bool flag = !ErrorContext.s();
			if (!flag)
			{
				ErrorContext.OU(context, null);
			}
			agt = context;
			string url = GooglePlusServiceBase.p + "people/";
			string query = context.GetInput("query");
			// The query parameter is added whatever the query input holds, so the URL always has a
			// '?' and each optional parameter below can start with '&'; for example query ada with
			// maxresults 5 and no other inputs gives people/?query=ada&maxResults=5 after the base
			// address.
			url = url + "?query=" + ErrorContext.UrlEncode(query);
			string language = context.GetInput("language");
			// Each optional input is appended only when ErrorContext.fY reports false for it, and
			// the URL uses camel-case names (maxResults, pageToken) for the lower-case inputs.
			flag = ErrorContext.fY(language);
			if (!flag)
			{
				url = url + "&language=" + ErrorContext.UrlEncode(language);
			}
			string maxResults = context.GetInput("maxresults");
			flag = ErrorContext.fY(maxResults);
			if (!flag)
			{
				url = url + "&maxResults=" + ErrorContext.UrlEncode(maxResults);
			}
			string pageToken = context.GetInput("pagetoken");
			flag = ErrorContext.fY(pageToken);
			if (!flag)
			{
				url = url + "&pageToken=" + ErrorContext.UrlEncode(pageToken);
			}
			string response = this.SendRequest(GoogleServiceBase.GetAction, null, null, url);
			this.h = new JsonReader();
			this.h.m(true);
			this.h.F("CacheContent=true");
			this.h.F("ReturnRawString=false");
			this.h.m(response);
			// The token is read once, before the walk into /json/items, and the same value is
			// added to every person's row, so any row carries what the pagetoken input needs for
			// the next page.
			string nextPageToken = this.C("/json/nextPageToken/");
			this.h.J("/json/items");
			//Loop through the people.
			int itemCount = this.h.k();
			// Persons are addressed one-based as ./[1], ./[2] and so on, while the property loop
			// below indexes from zero; itemCount is taken once, before the first ./[n] step.
			for (int item = 1; item <= itemCount; item++)
			{
				this.h.J("./[" + item + "]");
				//Loop through the properties of the person.
				for (int property = 0; property < this.h.k(); property++)
				{
					// Both name and value are read for every property, but value is used only in
					// the last else branch; the nested cases read their children after the ./name
					// step instead.
					string name = this.h.g(property);
					string value = this.h.h(property);
					// For a single nested object, each child becomes a column named parent plus
					// child. For example, "name" with "givenName" gives "namegivenName", holding
					// the child's own value.
					flag = ((name.Equals("name")) || (name.Equals("image")));
					if (flag)
					{
						this.h.J("./" + name);
						//Loop through the results.
						for (int child = 0; child < this.h.k(); child++)
						{
							string childName = this.h.g(child);
							string childValue = this.h.h(child);
							context.AddOutput(name + childName, childValue);
						}
						// This '..' pairs with the ./name step above, and the property loop's
						// condition calls k() again right after it, so the two must stay balanced.
						this.h.J("..");
					}
					else
					{
						// Each entry of these arrays is stepped into one-based and every child is
						// written as array name plus child name plus '#', so a person with two
						// emails entries that both hold value gets two emailsvalue# outputs on the
						// same row.
						flag = ((name.Equals("emails")) || (name.Equals("urls")) || (name.Equals("organizations")) || (name.Equals("placesLived")));
						if (flag)
						{
							this.h.J("./" + name);
							//Loop through the results.
							for (int entry = 1; entry <= this.h.k(); entry++)
							{
								this.h.J("./[" + entry + "]");
								//Loop through the results.
								for (int child = 0; child < this.h.k(); child++)
								{
									string childName = this.h.g(child);
									string childValue = this.h.h(child);
									context.AddOutput(name + childName + "#", childValue);
								}
								this.h.J("..");
							}
							// Two '..' steps match the two './' steps: one after each entry inside
							// the loop and this one after the whole array.
							this.h.J("..");
						}
						else
						{
							// Only the child values are read here, not their names, and all of
							// them go to the fixed lower-case column languagesspoken#, one output
							// per child.
							flag = ((name.Equals("languagesSpoken")));
							if (flag)
							{
								this.h.J("./" + name);
								//Loop through the results.
								for (int child = 0; child < this.h.k(); child++)
								{
									string spokenLanguage = this.h.h(child);
									context.AddOutput("languagesspoken#", spokenLanguage);
								}
								this.h.J("..");
							}
							else
							{
								// Any other property, including ones GetDescription does not list,
								// is written under its name exactly as returned, keeping its case.
								context.AddOutput(name, value);
							}
						}
					}
				}
				context.AddOutput("nextpagetoken", nextPageToken);
				// One log line per person, numbered from 1, so the third item logs People 3.
				context.Log("People " + item, null);
				// Steps back out of ./[item] so that the next iteration's ./[item+1] is taken from
				// /json/items.
				this.h.J("..");
			}
		}
		/// <summary>
		/// The output names listed here are lower-case forms of the columns Execute builds, such as
		/// namegivenname for name plus givenName; names ending in # are the ones that can repeat
		/// within a row.
		/// </summary>
		public string GetDescription()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info desc='Search all public profiles.'>");
			builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
			builder.Append(GoogleServiceBase.AuthTokenInputXml);
			builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			builder.Append(GoogleServiceBase.ApiKeyInputXml);
			builder.Append("<input name=query                        desc='Full-text search query string.' required='true'/>");
			builder.Append("<input name=language                     desc='Specify the preferred language to search with.'/>");
			// The default and the 1 to 20 range are only described here; Execute passes maxresults
			// into the URL without checking it.
			builder.Append("<input name=maxresults                   desc='The maximum number of people to include in the response, used for paging. For any response, the actual number returned may be less than the specified maxResults. Acceptable values are 1 to 20, inclusive. (Default: 10)' def='10'/>");
			builder.Append("<input name=pagetoken                    desc='The continuation token, used to page through large result sets.'/>");
			builder.Append("<output name=kind                        desc='The type of the resource. Value: \"plus#person\".'/>");
			builder.Append("<output name=id                          desc='The ID of this person.'/>");
			builder.Append("<output name=displayname                 desc='The name of this person, suitable for display.'/>");
			builder.Append("<output name=nameformatted               desc='The full name of this person, including middle names, suffixes, etc.'/>");
			builder.Append("<output name=namefamilyname              desc='The family name (last name) of this person.'/>");
			builder.Append("<output name=namegivenname               desc='The given name (first name) of this person.'/>");
			builder.Append("<output name=namemiddlename              desc='The middle name of this person.'/>");
			builder.Append("<output name=namehonorificprefix         desc='The honorific prefixes (such as \"Dr.\" or \"Mrs.\") for this person.'/>");
			builder.Append("<output name=namehonorificsuffix         desc='The honorific suffixes (such as \"Jr.\") for this person.'/>");
			builder.Append("<output name=nickname                    desc='The nickname of this person.'/>");
			builder.Append("<output name=birthday                    desc='The person&apos;s date of birth, represented as YYYY-MM-DD.'/>");
			builder.Append("<output name=gender                      desc='The person&apos;s gender. Possible values are:\"male\" - Male gender. \"female\" - Female gender. \"other\" - Other.'/>");
			builder.Append("<output name=currentlocation             desc='The current location for this person.'/>");
			builder.Append("<output name=url                         desc='The URL of this person&apos;s profile.'/>");
			builder.Append("<output name=imageurl                    desc='The URL of the person&apos;s profile photo. To re-size the image and crop it to a square, append the query string ?sz=x, where x is the dimension in pixels of each side.'/>");
			builder.Append("<output name=hasapp                      desc='If \"true\", indicates that the person has installed the app that is making the request and has chosen to expose this install state to the caller. A value of \"false\" indicates that the install state cannot be determined (it is either not installed or the person has chosen to keep this information private).'/>");
			builder.Append("<output name=aboutme                     desc='A short biography for this person.'/>");
			builder.Append("<output name=relationshipstatus          desc='The person&apos;s relationship status.'/>");
			builder.Append("<output name=urlsvalue#                  desc='The URL value.'/>");
			builder.Append("<output name=urlstype#                   desc='The type of URL.'/>");
			builder.Append("<output name=urlsprimary#                desc='If \"true\", this URL is the person&apos;s primary URL.'/>");
			builder.Append("<output name=organizationsname#          desc='The name of the organization.'/>");
			builder.Append("<output name=organizationsdepartment#    desc='The department within the organization.'/>");
			builder.Append("<output name=organizationstitle#         desc='The person&apos;s job title or role within the organization.'/>");
			builder.Append("<output name=organizationstype#          desc='The type of organization.'/>");
			builder.Append("<output name=organizationsstartdate#     desc='The date the person joined this organization.'/>");
			builder.Append("<output name=organizationsenddate#       desc='The date the person left this organization.'/>");
			builder.Append("<output name=organizationslocation#      desc='The location of this organization.'/>");
			builder.Append("<output name=organizationsdescription#   desc='A short description of the person&apos;s role in this organization.'/>");
			builder.Append("<output name=organizationsprimary#       desc='If \"true\", indicates this organization is the person&apos;s primary one (typically interpreted as current one).'/>");
			builder.Append("<output name=placeslivedvalue#           desc='A place where this person has lived. For example: \"Seattle, WA\", \"Near Toronto\".'/>");
			builder.Append("<output name=placeslivedprimary#         desc='If \"true\", this place of residence is this person&apos;s primary residence.'/>");
			builder.Append("<output name=tagline                     desc='The brief description (tagline) of this person.'/>");
			builder.Append("<output name=emailsvalue#                desc='The email address.'/>");
			builder.Append("<output name=emailstype#                 desc='The type of address.'/>");
			builder.Append("<output name=emailsprimary#              desc='If \"true\", indicates this email address is the person&apos;s primary one.'/>");
			builder.Append("<output name=objecttype                  desc='Type of person within Google+. '/>");
			builder.Append("<output name=etag                        desc='ETag of this response for caching purposes.'/>");
			builder.Append("</mirorel:info>");
			string description = builder.ToString();
			return description;
		}
	}
}
