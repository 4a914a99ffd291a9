/*
 * Moves one item, named by itemid and itemchangekey, into a target folder through an EWS MoveItem
 * SOAP call. The target comes from folderdisplayname: a name whose lowercase form is in
 * DistinguishedFolders is sent as a DistinguishedFolderId, and any other name is first resolved to
 * a FolderId by GetFolderID, which runs a FindFolderOperation through the box. The reply's
 * ResponseClass, ResponseCode, MessageText and the moved item's new ItemId and ChangeKey are
 * mapped and published. A SOAP fault is turned into an ExchangeError, and every failure is
 * rethrown wrapped.
 */
using ceo190K;
using System;
using System.Linq;

namespace ceo190K
{
   internal class MoveItemOperation : EwsOperationBase, IOperation
   {
      /// <summary>
      /// Matching is exact against the lowercased display name after splitting on commas, so Inbox
      /// matches inbox, but Sent Items, with its space, is resolved through GetFolderID instead.
      /// </summary>
      private const string DistinguishedFolders = "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs";

      /// <summary>
      /// Always returns null.
      /// </summary>
      public string Describe()
      {
         string a = null;

         return a;
      }
      public void Run(OperationContext mirorelBox)
      {
         Context = mirorelBox;
         XmlItemReader writer = new XmlItemReader(mirorelBox);
         // The ews prefix applies to the success mappings; the fault path switches to an empty
         // prefix before it reparses.
         writer.SetPrefix("ews");
         OrderedNameMap fieldXPathsByXPath = new OrderedNameMap();

         // set up variables
         CreateRequest();

         if (AL.IsMacOS())
         {
            AL.UsePlatformHttpClient(mirorelBox, null);
            Request.SetConfig("UsePlatformHTTPClient=true");
         }
         string platform = (Context.GetInput("platform").Equals("Exchange_Online")) ? "Exchange2013_SP1" : Context.GetInput("platform");
         string folderName = AL.DefaultIfEmpty(Context.GetInput("folderdisplayname"), null);
         string folderNameLower = folderName.ToLower();
         // A distinguished name is sent directly, while any other name costs an extra FindFolder
         // round trip.
         bool folderDistinguished = DistinguishedFolders.Split(',').Contains(folderNameLower);
         string itemID = Context.GetInput("itemid");
         string changeKey = Context.GetInput("itemchangekey");

         HttpExchange var_IN = new HttpExchange(Request);
         if (folderDistinguished)
            {
            // set up request based on distinguished folder name
            folderName = folderNameLower;
            // The two templates differ only in the element name in slot {1} and the id in slot
            // {2}.
            var_IN.SetBody(AL.Format(@"<?xml version=""1.0"" encoding=""utf-8""?>
<soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""
               xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages""
               xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types""
               xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">
  <soap:Header>
    <t:RequestServerVersion Version=""{0}"" />
  </soap:Header>
  <soap:Body>
    <m:MoveItem>
      <m:ToFolderId>
        <t:{1} Id=""{2}"" />
      </m:ToFolderId>
      <m:ItemIds>
        <t:ItemId Id=""{3}""
                  ChangeKey=""{4}"" />
      </m:ItemIds>
    </m:MoveItem>
  </soap:Body>
</soap:Envelope>",new string[] { platform, "DistinguishedFolderId", folderName.ToLower(), itemID, changeKey}));
         }
         else
         {
            // get folder ID based on folder display name
            folderName = GetFolderID(mirorelBox, platform);
            // set up request based on folder ID
            var_IN.SetBody(AL.Format(@"<?xml version=""1.0"" encoding=""utf-8""?>
<soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""
               xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages""
               xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types""
               xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">
  <soap:Header>
    <t:RequestServerVersion Version=""{0}"" />
  </soap:Header>
  <soap:Body>
    <m:MoveItem>
      <m:ToFolderId>
        <t:{1} Id=""{2}"" />
      </m:ToFolderId>
      <m:ItemIds>
        <t:ItemId Id=""{3}""
                  ChangeKey=""{4}"" />
      </m:ItemIds>
    </m:MoveItem>
  </soap:Body>
</soap:Envelope>",new string[] { platform, "FolderId", folderName ?? "", itemID, changeKey}));
         }

         


         // The reply text is declared outside the try so that the catch block can look for a SOAP
         // fault in it.
         string responseString = "";
         try
         {
            responseString = new HttpRequestRunner().m(var_IN);

            string requestString = var_IN.ResponseContentType();
            if (requestString.ToLower().Contains("xml"))
            {
               writer.SetContentType(requestString);
            }
            else
            {
               throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[1] { requestString });
            }

            fieldXPathsByXPath.Put("/Envelope/Body/MoveItemResponse/ResponseMessages/MoveItemResponseMessage@ResponseClass", "ResponseClass");
            fieldXPathsByXPath.Put("/Envelope/Body/MoveItemResponse/ResponseMessages/MoveItemResponseMessage/ResponseCode", "ResponseCode");
            fieldXPathsByXPath.Put("/Envelope/Body/MoveItemResponse/ResponseMessages/MoveItemResponseMessage/MessageText", "MessageText");
            // The moved item's new ItemId and ChangeKey are mapped only from a Message element
            // under Items.
            fieldXPathsByXPath.Put("/Envelope/Body/MoveItemResponse/ResponseMessages/MoveItemResponseMessage/Items/Message/ItemId@Id", "ItemId");
            fieldXPathsByXPath.Put("/Envelope/Body/MoveItemResponse/ResponseMessages/MoveItemResponseMessage/Items/Message/ItemId@ChangeKey", "ChangeKey");

            // 2007, 2010 and 2013
            writer.SetMappings(fieldXPathsByXPath, "/Envelope/Body/MoveItemResponse/ResponseMessages/MoveItemResponseMessage",false);
            writer.Parse(responseString);

            writer.Publish();
         }
         catch (Exception e)
         {
            // A reply holding <s:Fault> replaces the exception with an ExchangeError built from
            // faultcode and faultstring; any exception then leaves wrapped in
            // WrappedOperationException.
            if ( !AL.IsNullOrEmpty(responseString) && responseString.IndexOf("<s:Fault>") > -1)
            {
               fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
               fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultstring", "MessageText");
               writer.SetPrefix("");
               writer.SetMappings(fieldXPathsByXPath, "/Envelope/Body/Fault",false);
               writer.Parse(responseString);
               SimpleList<OperationItem> responseCodeErrorCnodes = writer.Items() as SimpleList<OperationItem>;
               e = new OperationException("ExchangeError [" + responseCodeErrorCnodes.Get(0).GetAttribute("ResponseCode") + "]", responseCodeErrorCnodes.Get(0).GetAttribute("MessageText"));
            }
            throw new WrappedOperationException(e);
         }
         finally 
         {
            var_IN.Release();
         }

         // This line is reached only after a successful parse, because the catch block always
         // rethrows.
         Context.Publish();
      }

      /// <summary>
      /// Finds a folder id by exact DisplayName match through a FindFolderOperation query run on a copy of the box
      /// inputs. If several folders match, the last row with a display name wins.
      /// </summary>
      public string GetFolderID(OperationContext mirorelBox,string platform)
      {
         string FolderID = "";

            // The attributes below are set on the new item a and not on the box inputs.
            OperationItem a = mirorelBox.NewItem();
            AL.CopyAttributes(mirorelBox.Input(), a, false);
               // The display name is also passed on as foldername for the FindFolderOperation run.
               a.SetAttribute("foldername", a.GetAttribute("folderdisplayname"));
         // DisplayName and FolderId are set in the same order across fieldname#, fieldotherxpath#
         // and fielduri#.
         a.SetAttribute("select", "DisplayName,FolderId");
         a.SetAttribute("fieldname#", "DisplayName");
         a.SetAttribute("fieldname#", "FolderId");
         a.SetAttribute("fieldotherxpath#", "/Folders/Folder/DisplayName");
         a.SetAttribute("fieldotherxpath#", "/Folders/Folder/FolderId@Id");


         a.SetAttribute("fielduri#", "folder:DisplayName");
            a.SetAttribute("fielduri#", "folder:FolderId");

            // The display name is XML-escaped before it is placed into the filter constant, so quotes
            // or markup in the name stay part of the value.
            a.SetAttribute("filter", "<t:IsEqualTo><t:FieldURI FieldURI=\"folder:DisplayName\" /><t:FieldURIOrConstant><t:Constant Value=\"" + System.Security.SecurityElement.Escape(a.GetAttribute("folderdisplayname")) + "\" /></t:FieldURIOrConstant></t:IsEqualTo>");

            OperationItem[] processXRes = mirorelBox.RunAndCollect(new FindFolderOperation(), a);

            for (int i = 0; i < processXRes.Length; i++)
            {
            // Rows with an empty displayname are skipped.
            if (!AL.IsNullOrEmpty(processXRes[i].GetAttribute("displayname")))
            {
               FolderID = processXRes[i].GetAttribute("folderid");

            }
         }

         // An empty id becomes a 404, whether nothing matched or the matching row had no folderid.
         if (AL.EqualsIgnoreCase(FolderID, ""))
         {
            throw new OperationException("404", "The folder specified, does not exist.");
         }
       return FolderID;
      }


   }
}
