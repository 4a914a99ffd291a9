/*
 * Fetches one or more Exchange items through an EWS GetItem SOAP call and turns the XML reply into
 * output rows. Run reads the context inputs, builds the ItemIds list with getIds, and takes the
 * AdditionalProperties block either from Q or from the attendee table name. It then picks one of
 * two envelope templates by platform. After the reply arrives, an isAttendeesTable input publishes
 * the raw text; otherwise a reply without NoError becomes an ExchangeError, and the fieldname,
 * fieldindex and fieldotherxpath inputs, read as parallel lists by index, are sorted into three
 * xpath maps for a fresh XmlItemReader. Every failure leaves Run as a WrappedOperationException,
 * and the HttpExchange is released on every exit.
 */
using ceo190K;
using System;

namespace ceo190K
{
   internal class GetItemOperation : EwsOperationBase, IOperation
   {
      public void Run(OperationContext mirorelBox)
      {
         // Context is set first because the reader below is built from it and every GetInput call
         // reads it.
         Context = mirorelBox;
         XmlItemReader writer = new XmlItemReader(Context);

         // This map serves the error fields of a reply without NoError; the data pass uses a fresh
         // map.
         OrderedNameMap fieldXPathsByXPath = new OrderedNameMap();

         CreateRequest();

         string includeMimeContent = "";
         string bodyType = "";
         string isFilterHtmlContent = "";
         string is2010 = "";
         string impersonationTag = "";
         string ItemId = "";
         string AdditionalProperties = "";
         bool notCalendarErrorr = false;

         // When AL.IsMacOS() holds, the box is passed to AL.UsePlatformHttpClient first and the connection is told to use
         // the platform HTTP client, before any request is built.
         if (AL.IsMacOS())
         {
            AL.UsePlatformHttpClient(Context, null);
            Request.SetConfig("UsePlatformHTTPClient=true");
         }

         string foldername = Context.GetInput("foldername");
         // The base shape asks only for item ids, so every other field has to come through the
         // AdditionalProperties block.
         string myitemshape = "IdOnly";
         // Any value that AL.IsNullOrEmpty rejects falls back to "true".
         includeMimeContent = (!AL.IsNullOrEmpty(Context.GetInput("includemimecontent")))
                     ? Context.GetInput("includemimecontent")
                     : "true";
         bodyType = AL.DefaultIfEmpty(Context.GetInput("bodytype"), "Best");
         // These are fixed values for slots {4} and {5} of the first template; the is2010 value
         // fills ConvertHtmlCodePageToUTF8.
         isFilterHtmlContent = "true";
         is2010 = "true";
         // Exchange_Online is sent as the Exchange2013_SP1 server version; any other platform text
         // goes into RequestServerVersion as given and also chooses the template below.
         string platform = ((Context.GetInput("platform").Equals("Exchange_Online")) ? "Exchange2013_SP1" : Context.GetInput("platform"));
         // The string Y returns for the two impersonation inputs is placed as is into the SOAP
         // header, in slot {8} or {6} depending on the template.
         impersonationTag = this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));

         string Id = Context.GetInput("itemid");

         // An empty or missing itemid gives an empty string here, so the ItemIds element is sent
         // with no children.
         ItemId = getIds(Id);

         //check if table is calendar_optionalattendees OR calendar_requiredattendees
         notCalendarErrorr = AL.EqualsIgnoreCase(Context.GetInput("tablename"), "calendar_optionalattendees") || AL.EqualsIgnoreCase(Context.GetInput("tablename"), "calendar_requiredattendees");
         // Tables other than the two attendee tables take their property list from Q; an empty
         // result leaves the slot empty, so no AdditionalProperties element is sent.
         if (notCalendarErrorr == false)
         {

            AdditionalProperties = Q(Context);

            if (!AL.IsNullOrEmpty(AdditionalProperties))
            {
               AdditionalProperties = AL.Format(@"        <t:AdditionalProperties>
{0}        </t:AdditionalProperties>
", new string[] { AdditionalProperties });
            }

         }
         else
         {
            // This branch is reached only for the two attendee table names and requests the id
            // plus one attendee list; for example, calendar_optionalattendees asks for
            // calendar:OptionalAttendees.
            string tableName = ((Context.GetInput("tablename").Contains("iona")) ? "OptionalAttendees" : "RequiredAttendees");

            AdditionalProperties = @"        <t:AdditionalProperties>
          <t:FieldURI FieldURI=""item:ItemId"" />
          <t:FieldURI FieldURI=""calendar:" + tableName + @""" />
        </t:AdditionalProperties>
";
         }

         HttpExchange var_IN = new HttpExchange(Request);

         // Any platform text that contains "2007" selects the shorter template.
         if (!(platform.Contains("2007")))
         {

            var_IN.SetBody(AL.Format(
@"<?xml version=""1.0"" encoding=""utf-8""?>
<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""
               xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types""
               xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages""
               xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">
  <soap:Header>
    <t:RequestServerVersion Version=""{0}"" />
{8}  </soap:Header>
  <soap:Body>
    <m:GetItem>
      <m:ItemShape>
        <t:BaseShape>{1}</t:BaseShape>
        <t:IncludeMimeContent>{2}</t:IncludeMimeContent>
        <t:BodyType>{3}</t:BodyType>
        <t:FilterHtmlContent>{4}</t:FilterHtmlContent>
        <t:ConvertHtmlCodePageToUTF8>{5}</t:ConvertHtmlCodePageToUTF8>
{6}      </m:ItemShape>
      <m:ItemIds>
{7}      </m:ItemIds>
    </m:GetItem>
  </soap:Body>
</soap:Envelope>",new string[] { platform, myitemshape, includeMimeContent, bodyType, isFilterHtmlContent, is2010, AdditionalProperties, ItemId,impersonationTag }));
         }
         else
         {
            // Exchange 2007 does not support FilterHtmlContent and ConvertHtmlCodePageToUTF8
            var_IN.SetBody(AL.Format(
@"<?xml version=""1.0"" encoding=""utf-8""?>
<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""
               xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types""
               xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages""
               xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">
  <soap:Header>
    <t:RequestServerVersion Version=""{0}"" />
{6}  </soap:Header>
  <soap:Body>
    <m:GetItem>
      <m:ItemShape>
        <t:BaseShape>{1}</t:BaseShape>
        <t:IncludeMimeContent>{2}</t:IncludeMimeContent>
        <t:BodyType>{3}</t:BodyType>
{4}      </m:ItemShape>
      <m:ItemIds>
{5}      </m:ItemIds>
    </m:GetItem>
  </soap:Body>
</soap:Envelope>", new string[] { platform, myitemshape, includeMimeContent, bodyType, AdditionalProperties, ItemId, impersonationTag }));
         }


         // The reply text is declared outside the try so that the catch block can still search it
         // for a SOAP fault.
         string fullResponse = "";

         try
         {
            fullResponse = new HttpRequestRunner().m(var_IN);

            string requestString = var_IN.ResponseContentType();
            // The content type is matched on "xml" after lowercasing; any other type raises a 500
            // error, which the catch below wraps like every other failure.
            if (requestString.ToLower().Contains("xml"))
            {
               writer.SetContentType(requestString);
            }
            else
            {
               throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[1] { requestString });
            }

            // Attendee-table calls publish the raw reply as the response output and return before
            // the NoError check and the field mapping; the finally block still releases the
            // exchange.
            if (AL.ParseBool(Context.GetInput("isAttendeesTable"), false))
            {
               Context.SetOutput("response", fullResponse);

               Context.Publish();

               return;

            }
            // Calendar and Tasks folders also hand the raw reply to p, before the NoError check.
            if (AL.EqualsIgnoreCase(foldername, "Calendar") || AL.EqualsIgnoreCase(foldername, "Tasks"))
            {
               p(Context, foldername, fullResponse);
            }

            // 2007, 2010, and 2013
            if (!(fullResponse.IndexOf("NoError") >= 0))
            {
               fieldXPathsByXPath.Put("/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage/ResponseCode", "ResponseCode");
               fieldXPathsByXPath.Put("/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage/MessageText", "MessageText");
               writer.SetPrefix("");
               writer.SetMappings(fieldXPathsByXPath, "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage", false);
               writer.Parse(fullResponse);
               SimpleList<OperationItem> responseCodeErrorCnodes = writer.Items() as SimpleList<OperationItem>;
               throw new OperationException("ExchangeError [" + responseCodeErrorCnodes.Get(0).GetAttribute("ResponseCode") + "]", responseCodeErrorCnodes.Get(0).GetAttribute("MessageText"));

            }
            // fieldname, fieldindex and fieldotherxpath are all read at the same index f_count, so
            // the three inputs must line up entry by entry.
            int fieldnameCount = Context.CountInput("fieldname");
            fieldXPathsByXPath = new OrderedNameMap();

            OrderedNameMap fieldXPathsByAggregateName = new OrderedNameMap();
            OrderedNameMap fieldXPathsByMimeContent= new OrderedNameMap();

            // This list remembers each distinct {key} value in order of first use, so a repeated
            // key maps back to the same position.
            SimpleList<string> inbox = new SimpleList<string>();

            writer = new XmlItemReader(Context);
            int charCount = 0;

            for (int f_count = 0; f_count < fieldnameCount; f_count = f_count + 1)
            {
                string fieldName = Context.GetInputAt("fieldname", f_count);
                string fieldKey = Context.GetInputAt("fieldindex", f_count);
                string fieldOtherXPath = "";

                // Field names whose last character passes AL.IsDigits are emitted only when the response
                // holds a matching Entry Key. Each match gets the next positional index, so with
                // two matching fields the xpaths end in "[0]" and then "[1]".
                if (AL.IsDigits(StringHelpers.Substring(fieldName, fieldName.Length - 1)))
                {
                  if (fullResponse.Contains("Entry Key=\"" + fieldName + "\""))
                  {
                     // Only the text before the first "[" is kept and a new index is appended, so
                     // an input such as /x/y[7] becomes /x/y[0] for the first match.
                     fieldOtherXPath = AL.Split(Context.GetInputAt("fieldotherxpath", f_count), "[")[0] + "[" + charCount + "]";
                     charCount++;
                  }
                  else
                  {
                     continue;
                  }
                }
                else
                {
                  // Without a {key} placeholder the xpath is used as given.
                  if (!(Context.GetInputAt("fieldotherxpath", f_count).Contains("{key}")))
                  {
                     fieldOtherXPath = Context.GetInputAt("fieldotherxpath", f_count).Replace("{key}", (""));
                  }
                  else
                  {
                     // u is the key's position in inbox; with keys A, B, A in that order, the
                     // placeholders become [0], [1], [0].
                     int u = 0;

                     if (fullResponse.Contains("Entry Key=\"" + fieldKey + "\""))
                     {
                        if (inbox.Contains(fieldKey))
                        {
                           u = inbox.IndexOf(fieldKey);
                        }
                        else
                        {
                           u = inbox.Size();
                           inbox.Add(fieldKey);

                        }
                     }
                     else
                     {
                        // A key that does not appear in the reply drops the field entirely, so no
                        // xpath is mapped for it.
                        continue;
                     }
                     fieldOtherXPath =
                        Context.GetInputAt("fieldotherxpath", f_count).Replace("{key}", ("[" + u + "]"));
                  }
               }



                // The aggregate test runs before the "#" test, so a field that matches both lands
                // only in the aggregate map; the suffix is removed from the xpath but kept in the
                // output name, e.g. Body_Aggregate maps to ews:Body_Aggregate.
                if (fieldName.IndexOf("_Aggregate") > -1)
                {
                    fieldOtherXPath = fieldOtherXPath.Replace("_Aggregate", "");
                    fieldXPathsByAggregateName.Put("/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage" + fieldOtherXPath, "ews:" + fieldName);
                    continue;
                }

                // A "#" anywhere in the xpath marks a MIME mapping, and the marker is removed
                // before the path is stored.
                if (fieldOtherXPath.IndexOf("#") > -1)
                {
                    fieldOtherXPath = fieldOtherXPath.Replace("#", "");
                    fieldXPathsByMimeContent.Put("/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage" + fieldOtherXPath, "ews:" + fieldName);
                    continue;
                }

             // Every remaining field is mapped from its full xpath under the response message to
             // its name with the ews: prefix.
             fieldXPathsByXPath.Put(
                "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage" +
                fieldOtherXPath, "ews:" + fieldName);

         }

            writer.SetMimeMappings(fieldXPathsByMimeContent);
            writer.SetTrim(true);
            writer.SetXmlMappings(fieldXPathsByAggregateName);
            writer.SetAllOccurrences(true);


            // When subrepeatelement is set, it is appended to the response message path to form
            // the repeat path.
            if ( !AL.IsNullOrEmpty(Context.GetInput("subrepeatelement")))
            {
               writer.SetRepeatPath("/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage" + Context.GetInput("subrepeatelement"));
            }

            // The row path is the response message path followed by whatever A returns for the
            // folder name.
            writer.SetMappings(
             fieldXPathsByXPath,
             "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage" +
                this.A(foldername), false);

            writer.Parse(fullResponse);

            writer.Publish();
         }
         catch (Exception e) 
         {
            // A SOAP fault body replaces the caught exception with an ExchangeError built from
            // faultcode and faultstring. Any exception is then wrapped in WrappedOperationException.
            if ( !AL.IsNullOrEmpty(fullResponse) && fullResponse.IndexOf("<s:Fault>") > -1)
            {
               fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
               fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultstring", "MessageText");
               writer.SetPrefix("");
               writer.SetMappings(fieldXPathsByXPath, "/Envelope/Body/Fault", false);
               writer.Parse(fullResponse);
               SimpleList<OperationItem> responseCodeErrorCnodes = writer.Items() as SimpleList<OperationItem>;
               e = new OperationException("ExchangeError [" + responseCodeErrorCnodes.Get(0).GetAttribute("ResponseCode") + "]", responseCodeErrorCnodes.Get(0).GetAttribute("MessageText"));
            }
            throw new WrappedOperationException(e);
         }
         finally 
         {
            // This runs on success, on the early attendee-table return, and on every thrown error.
            var_IN.Release();
         }
      }
      private string getIds(string Id)
      {
         string Result = "";
         if (!AL.IsNullOrEmpty(Id))
         {
            // Parentheses and single quotes are removed first, so ('a1','b2') reaches AL.Split as
            // a1,b2, and each element of its result becomes one t:ItemId line.
            string[] ItemIds = AL.Split(Id.Replace("(","").Replace(")", "").Replace("'", ""), true, ',');

            for (int i = 0; i < ItemIds.Length; i++)
            {
               Result+= AL.Format(@"        <t:ItemId Id=""{0}"" />
", new string[] { ItemIds[i] });

            }
         }
         return Result;

      }
      /// <summary>
      /// The description is whatever r returns, so a subclass that overrides r changes it.
      /// </summary>
      public string Describe()
      {
         string a = r();

         return a;
      }

      protected internal virtual string r()
      {
         string a = "";

         return a;
      }

   }
}
