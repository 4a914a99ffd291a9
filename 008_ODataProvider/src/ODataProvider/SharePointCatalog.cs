/*
 * Builds a fixed set of SharePoint script texts once, when the type is first used, and hands them
 * out by name afterwards. The static constructor fills three groups: SHAREPOINT, REST and SOAP.
 * Each group is a dictionary from an upper-case file name, such as SYS_DATA.RSD or
 * ADDLIST.MIROREL, to one complete XML script string. The static catalogs dictionary holds the
 * groups under their upper-case group names. A caller gets an instance from ForCatalog or
 * GetSharePoint, which points the instance's scripts field at one group. GetScript, HasScript and
 * ListScriptNames then read only that field.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.IO;

namespace ODataProvider {
  /// <summary>
  /// Built-in script files, grouped by catalog and keyed by upper-case file name.
  /// </summary>
  internal class SharePointCatalog {
    /// <summary>
    /// Outer table of groups, keyed "SHAREPOINT", "REST" and "SOAP" as written by the static
    /// constructor. It is only read by ForCatalog, which checks it with ContainsKey before fetching
    /// a group through e.
    /// </summary>
    static StringDictionary<string, StringDictionary<string, string>> catalogs;

    /// <summary>
    /// Each instance starts with its own new, empty dictionary, so the field is never null. It
    /// keeps that empty dictionary when ForCatalog finds no group for the requested name, and
    /// GetScript and ListScriptNames still have an object to call into.
    /// </summary>
    StringDictionary<string,string> scripts = new StringDictionary<string,string>();


    /// <summary>
    /// Private, so instances come only from inside the class; ForCatalog is the one place here that
    /// creates them.
    /// </summary>
    private SharePointCatalog() {
    }


    /// <summary>
    /// C# runs this once, before the first static member access or instance creation, so every
    /// script string is built up front rather than on demand. Groups are filled in order:
    /// SHAREPOINT, then REST, then SOAP. The local files is re-pointed to a fresh dictionary at the
    /// start of the REST and SOAP sections, so each group gets its own dictionary. An exception
    /// thrown here would surface as a TypeInitializationException on every later use of the type.
    /// </summary>
    static SharePointCatalog() {
      // The outer table must exist before any group is handed to catalogs.O below.
      catalogs = new StringDictionary<string,StringDictionary<string,string>>();
      // Dictionary for the first group; it receives only the four system texts that follow, before
      // files is re-pointed for REST.
      StringDictionary<string, string> files = new StringDictionary<string, string>();
      // The key comes from "SharePoint".ToUpper(), giving "SHAREPOINT". GetSharePoint passes the
      // same literal through the same ToUpper in ForCatalog, so both sides produce identical text.
      // Unlike REST and SOAP, this group is passed to catalogs.O before its entries are added.
      catalogs.O("SharePoint".ToUpper(), files);
      // Not used until the SOAP section, where every multi-part script starts from a fresh
      // StringBuilder before its first Append.
      StringBuilder sb = null;

      // Hidden system procedure (other:ishidden="true") taking two required inputs, ProductKey and
      // FileLocation, and pushing op coreInstallLicense. An identical string is added again to the
      // REST and SOAP groups, so a change to this text has to be made in all three places.
      files.O("SYS_ACTIVATELICENSE.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"SYS_ACTIVATELICENSE\" description=\"\" other:ishidden=\"true\">" +
        "    <input name=\"ProductKey\"   required =\"true\"     desc=\"The product key to be activated.\"/>" +
        "    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>" +
        "  </mirorel:info>" +
        "  <mirorel:push op=\"coreInstallLicense\"/>" +
        "</mirorel:script>"
      );

      // Hidden cache-clearing procedure. CacheType is limited by its values list to All, Tables,
      // Views, TableColumns, Procedures or ProcedureParameters, and the optional Name narrows the
      // clearing to one table or procedure. It pushes op coreClearMetadataCache. The REST and SOAP
      // groups carry the same string.
      files.O("SYS_CLEARMETADATACACHE.MIROREL",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"SYS_CLEARMETADATACACHE\" description=\"\" other:ishidden=\"true\">" +
       "    <input name=\"CacheType\" desc=\"The cache type.\" values=\"All,Tables,Views,TableColumns,Procedures,ProcedureParameters\" />" +
       "    <input name=\"Name\" desc=\"The table or procedure name.\"/>" +
       "  </mirorel:info>" +
       "  <mirorel:push op=\"coreClearMetadataCache\"/>" +
       "</mirorel:script>"
      );

      // Hidden trial-licence procedure with three required inputs: Name, Email and FileLocation.
      // It pushes the same coreInstallLicense op as SYS_ACTIVATELICENSE; the two texts differ only
      // in their title and declared inputs. The REST and SOAP groups repeat it.
      files.O("SYS_INSTALLTRIALLICENSE.MIROREL",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"SYS_INSTALLTRIALLICENSE\" description=\"\" other:ishidden=\"true\">" +
       "    <input name=\"Name\"         required =\"true\"     desc=\"The user name.\"/>" +
       "    <input name=\"Email\"        required =\"true\"     desc=\"The user email address.\"/>" +
       "    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>" +
       "  </mirorel:info>" +
       "  <mirorel:push op=\"coreInstallLicense\"/>" +
       "</mirorel:script>"
      );

      // Internal table (other:isinternal="true") that declares one 255-character string column,
      // NextPageToken, tagged other:extension="api_call". It has only an info block, with no call
      // or push. The same text is added to the REST and SOAP groups.
      files.O("SYS_EXTENSIONCOLUMNS.RSD",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"sys_extensionColumns\" description=\"A list of extension columns\" other:isinternal=\"true\">" +
       "    <attr name=\"NextPageToken\" xs:type=\"string\" columnsize=\"255\" description=\"The token of the next page data.\" other:extension=\"api_call\" />" +
       "  </mirorel:info>" +
       "</mirorel:script>"
      );



      // ===================== SharePoint REST =====================

      files = new StringDictionary<string,string>();

      // First REST entry, added after files was re-pointed, so it lands only in the REST
      // dictionary. The connection test has no inputs and no push; it consists of a single call to
      // sharepointrestadoTestConnection.
      files.O("SYS_CONNECT.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"Sys_Connect\" description=\"This is a system table that you can use to test a connection.\">" +
        "  </mirorel:info>" +
        "    <mirorel:call op=\"sharepointrestadoTestConnection\"/>" +
        "  </mirorel:script>"
      );


      // Generic REST table text. Id is the key attribute, Table is required, and the input named *
      // accepts whatever columns the target table has. Filter, QueryOptions, InlineColumns,
      // InlineData and DirectUrl shape the request. One nested script per method picks the
      // operation: GET to ExecuteSearch, MERGE to ExecuteUpdate, POST to ExecuteInsert and DELETE
      // to ExecuteDelete. Each handler pushes inside its call.
      files.O("SYS_DATA.RSD",
		"<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
      "  <mirorel:info title=\"sys_data\" description=\"This is a system table that provides data from the specified OData service. Normally you do not use this table directly. It is used when you access data.\">" +
		"    <attr name=\"Id\" desc=\"Name of the item being passed in.\" key=\"true\" />" +
		"    <input name=\"*\" desc=\"Input varies depending on the table.\" />" +
		"    <input name=\"Table\" desc=\"The name of the table.\" required=\"true\" />" +
		"    <input name=\"Filter\" desc=\"An optional custom filter that can be used instead of the one generated from the query.\"/>" +
		"    <input name=\"QueryOptions\" desc=\"\"/>" +
		"    <input name=\"InlineColumns\" desc=\"In-line columns to return. In-line columns are entities associated with the row.\"/>" +
		"    <input name=\"InlineData\" desc=\"The content of the in-line data. If this parameter is set, the product will parse this data instead of getting data from the source.\"/>" +
		"    <input name=\"DirectUrl\" desc=\"A direct URL to get data from. Overrides all other inputs other than InlineData and gets data from this URL.\"/>" +
		"  </mirorel:info>" +
		"  <mirorel:script method=\"GET\">" +
		"    <mirorel:call op=\"sharepointrestadoExecuteSearch\" in=\"_input\">" +
		"      <mirorel:push/>" +
		"    </mirorel:call>" +
		"  </mirorel:script>" +
		"  <mirorel:script method=\"MERGE\">" +
		"    <mirorel:call op=\"sharepointrestadoExecuteUpdate\" input=\"_input\">" +
		"      <mirorel:push />" +
		"    </mirorel:call>" +
		"  </mirorel:script>" +
		"  <mirorel:script method=\"POST\">" +
		"    <mirorel:call op=\"sharepointrestadoExecuteInsert\" input=\"_input\">" +
        "     <mirorel:push />" +
		"    </mirorel:call>" +
		"  </mirorel:script>" +
		"  <mirorel:script method=\"DELETE\">" +
		"    <mirorel:call op=\"sharepointrestadoExecuteDelete\" input=\"_input\">" +
		"      <mirorel:push />" +
		"    </mirorel:call>" +
        "    </mirorel:script>" +
        "</mirorel:script>"
      );

      // REST column listing. It declares five output columns (ColumnName, IsKey, SystemDataType,
      // IsReadOnly, Description) and a TableName input, then pushes whatever
      // sharepointrestadoListColumns yields. The SOAP text under the same key declares more
      // columns and can add pseudo columns.
      files.O("SYS_TABLECOLUMNS.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"sys_tablecolumns\" description=\"This script lists the table columns.\">" +
        "  " +
        "    <attr name=\"ColumnName\" desc=\"The name of the column.\" />" +
        "    <attr name=\"IsKey\" desc=\"Whether or not the column is a key.\" xs:type=\"boolean\" />" +
        "    <attr name=\"SystemDataType\" desc=\"The data type of the column.\" />" +
        "    <attr name=\"IsReadOnly\" desc=\"Whether or not the column is read-only.\" xs:type=\"boolean\" />" +
        "    <attr name=\"Description\" desc=\"The description of the column.\" />" +
        "    <input name=\"TableName\" desc=\"The name of the table to describe.\" />" +
        "  </mirorel:info>" +
		"  <mirorel:call op=\"sharepointrestadoListColumns\" >" +
		"    <mirorel:push />" +
		"  </mirorel:call>" +
        "</mirorel:script>"
      );

      // REST table listing. It declares Id, SchemaName, CatalogName, Type and TableName, and
      // pushes each result of sharepointrestadoListTables.
      files.O("SYS_TABLES.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"sys_tables\" description=\"This lists the available tables.\">" +
		"  <attr name=\"Id\" />" +
		"  <attr name=\"SchemaName\"/>" +
		"  <attr name=\"CatalogName\"/>" +
		"  <attr name=\"Type\"/>" +
        "  <attr name=\"TableName\" desc=\"The name of the table.\"/>" +
        "  </mirorel:info>" +
		"  <mirorel:call op=\"sharepointrestadoListTables\">" +
        "  <mirorel:push/>" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );
	  
	  
      // REST view listing. It has one TableName column and pushes the results of
      // sharepointrestadoListViews.
      files.O("SYS_VIEWS.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"sys_views\" description=\"This lists the views (called TableName) available.\">"+
        "    <attr name=\"TableName\" desc=\"The name of the view.\" />" +
		"  </mirorel:info>   " +  
        "  <mirorel:call op=\"sharepointrestadoListViews\">" +  
        "     <mirorel:push/>" +
        "   </mirorel:call>" +
        "</mirorel:script>"
      );

      // REST attachment download. It declares File (the local target path) and RemoteFile inputs
      // and a Result output. Like the other REST operations below, it writes the operation name
      // into operationname just before calling sharepointrestadoExecuteOperation, then pushes the
      // out item. REST operation names carry no sps prefix, unlike the SOAP group.
      files.O("DOWNLOADATTACHMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DownloadAttachment\" description=\"Download a document from the SharePoint list.\">" +
        "    <input name=\"File\" description=\"The path of the file to be saved. You should include the new filename. For example, 'C:/Users/User/Desktop/DownloadedFile.txt'.\" />" +
        "    <input name=\"RemoteFile\" description=\"The path of the file on the server. This can be the full URL or the path relative to the server.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
        "  </mirorel:info>" +
        " " +
		"    <mirorel:set attr=\"operationname\" value=\"DownloadAttachment\"/>" +
        "\t\t\t\t" +
        "  <mirorel:call op=\"sharepointrestadoExecuteOperation\" out=\"out\">" +
        "    <mirorel:push item=\"out\"/>" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );

      // REST document download. It adds a Library input to the attachment version's File and
      // RemoteFile, and uses operation name DownloadDocument through the same
      // sharepointrestadoExecuteOperation call.
      files.O("DOWNLOADDOCUMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DownloadDocument\" description=\"Download a document from the SharePoint library.\">" +
        "    <input name=\"File\" description=\"The path of the file to be saved. You should include the new filename. For example, 'C:/Users/User/Desktop/DownloadedFile.txt'.\" />" +
        "    <input name=\"Library\" description=\"The name of the library on the SharePoint server. For example, 'Shared Documents'.\" />" +
        "    <input name=\"RemoteFile\" description=\"This can be either the relative path to the library or the full URL of the file.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
        "  </mirorel:info>" +
        "\t  <mirorel:set attr=\"operationname\" value=\"DownloadDocument\"/>" +
        "\t\t\t\t" +
        "  <mirorel:call op=\"sharepointrestadoExecuteOperation\" out=\"out\">" +
        "    <mirorel:push item=\"out\"/>" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );



      // Second step of the REST OAuth sequence. Verifier, per its own description, is the token
      // returned after visiting the URL from GetOAuthAuthorizationURL, and it is needed only for
      // the WEB AuthMode. Scope defaults to AllSites.Manage. The outputs are OAuthAccessToken,
      // OAuthRefreshToken and ExpiresIn, taken from the pushed out item.
      files.O("GETOAUTHACCESSTOKEN.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "    <mirorel:info title=\"GetOAuthAccessToken\" description=\"Gets the OAuth access token from SharePoint. \">" +
            "    <input name=\"AuthMode\"           \tdesc=\"The type of authentication mode to use. The allowed values are APP, WEB. \"/>" +
            "    <input name=\"Verifier\"           \tdesc=\"The verifier token returned by SharePoint after using the URL obtained with GetOAuthAuthorizationURL. Required for only the Web AuthMode.\" />" +
			"    <input name=\"CallbackUrl\"         desc=\"The URL the user will be redirected to after authorizing your application.\" />" +
            "    <input name=\"Scope\"               desc=\"The scope or permissions you are requesting.\"   default=\"AllSites.Manage\" />" +
			"    <input name=\"State\"              desc=\"Any value that you wish to be sent with the callback.\"/>" +
            "    <output name=\"OAuthAccessToken\"   desc=\"The authentication token returned from SharePoint.\"/>" +
            "    <output name=\"OAuthRefreshToken\"  desc=\"A token that may be used to obtain a new access token.\"/>" +
            "    <output name=\"ExpiresIn\"          desc=\"The remaining lifetime for the access token in seconds.\"/>" +
        "  </mirorel:info>" +
        "  " +
        "  <mirorel:set attr=\"operationName\"           value=\"GetOAuthAccessToken\" />" +
        "  <mirorel:call op=\"sharepointrestadoExecuteOperation\" out=\"out\">" +
        "    <mirorel:push item=\"out\"/>" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );

      // First step of the REST OAuth sequence. CallbackUrl is required, Scope has the same
      // AllSites.Manage default as GetOAuthAccessToken, and State is optional. The single URL
      // output is meant to be opened in a browser before GetOAuthAccessToken is called.
      files.O("GETOAUTHAUTHORIZATIONURL.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "\t  <mirorel:info title=\"GetOAuthAuthorizationURL\" description=\"Gets the SharePoint authorization URL. Access the URL returned in the output in a Web browser. This requests the access token that can be used as part of the connection string to SharePoint.\">" +
        "\t\t" +
            "    <input name=\"CallbackUrl\"        desc=\"The URL that Sharepoint will return to after the user has authorized your app.\" required=\"true\"/>" +
            "    <input name=\"Scope\"              desc=\"The scope or permissions you are requesting.\"   default=\"AllSites.Manage\" />" +
            "    <input name=\"State\"              desc=\"Any value that you wish to be sent with the callback.\"/>" +
            "    <output name=\"URL\"               desc=\"The URL to be entered into a Web browser to obtain the verifier token and authorize the data provider with.\"/>" +
        "  </mirorel:info>" +
        "" +
        "\t  " +
        "  <mirorel:set attr=\"operationName\"           value=\"GetOAuthAuthorizationURL\" />" +
        "  <mirorel:call op=\"sharepointrestadoExecuteOperation\" out=\"out\">" +
        "    <mirorel:push item=\"out\"/>" +
        "  </mirorel:call>" +
		"  </mirorel:script>"
      );

      // Token refresh. Before the call it sets three things: operationName, _input.GrantType to
      // REFRESH, and authMode to WEB. The caller therefore supplies only OAuthRefreshToken. Unlike
      // the other REST operations, the call names no out item and the push carries no item
      // attribute.
      files.O("REFRESHOAUTHACCESSTOKEN.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"RefreshOAuthAccessToken\" description=\"Refreshes the OAuth access token used for authentication with SharePoint.\">" +
		"\t  <input name=\"OAuthRefreshToken\"  \t\t    desc='The old token to be refreshed.' />" +
		"    \t" +
		"    <output name=\"OAuthAccessToken\"         desc='The authentication token returned from SharePoint.'/>" +
        "        <output name=\"ExpiresIn\"                desc='The remaining lifetime on the access token.'/>" +
        "  </mirorel:info>" +
        "  " +
        "  <mirorel:set attr=\"operationName\"           value=\"RefreshOAuthAccessToken\" />" +
        "  <mirorel:set attr=\"_input.GrantType\" value=\"REFRESH\" />" +
		"  <mirorel:set attr=\"authMode\" value=\"WEB\"/>" +
		"  <mirorel:call op=\"sharepointrestadoExecuteOperation\">" +
        "    <mirorel:push/>" +
        "  </mirorel:call>" +
	"\t</mirorel:script>"
      );

      // REST copy of the licence-activation text; it is identical to the SHAREPOINT entry and must
      // stay in step with it.
      files.O("SYS_ACTIVATELICENSE.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"SYS_ACTIVATELICENSE\" description=\"\" other:ishidden=\"true\">" +
        "    <input name=\"ProductKey\"   required =\"true\"     desc=\"The product key to be activated.\"/>" +
        "    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>" +
        "  </mirorel:info>" +
        "  <mirorel:push op=\"coreInstallLicense\"/>" +
        "</mirorel:script>"
      );

      // REST copy of the metadata-cache text, the same string as the SHAREPOINT one.
      files.O("SYS_CLEARMETADATACACHE.MIROREL",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"SYS_CLEARMETADATACACHE\" description=\"\" other:ishidden=\"true\">" +
       "    <input name=\"CacheType\" desc=\"The cache type.\" values=\"All,Tables,Views,TableColumns,Procedures,ProcedureParameters\" />" +
       "    <input name=\"Name\" desc=\"The table or procedure name.\"/>" +
       "  </mirorel:info>" +
       "  <mirorel:push op=\"coreClearMetadataCache\"/>" +
       "</mirorel:script>"
      );

      // REST copy of the trial-licence text, the same string as the SHAREPOINT one.
      files.O("SYS_INSTALLTRIALLICENSE.MIROREL",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"SYS_INSTALLTRIALLICENSE\" description=\"\" other:ishidden=\"true\">" +
       "    <input name=\"Name\"         required =\"true\"     desc=\"The user name.\"/>" +
       "    <input name=\"Email\"        required =\"true\"     desc=\"The user email address.\"/>" +
       "    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>" +
       "  </mirorel:info>" +
       "  <mirorel:push op=\"coreInstallLicense\"/>" +
       "</mirorel:script>"
      );

      // REST copy of the extension-columns text, the same string as the SHAREPOINT one.
      files.O("SYS_EXTENSIONCOLUMNS.RSD",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"sys_extensionColumns\" description=\"A list of extension columns\" other:isinternal=\"true\">" +
       "    <attr name=\"NextPageToken\" xs:type=\"string\" columnsize=\"255\" description=\"The token of the next page data.\" other:extension=\"api_call\" />" +
       "  </mirorel:info>" +
       "</mirorel:script>"
      );


      // The REST dictionary is handed over only after all of its entries are in place. The next
      // statement re-points files, so later O calls cannot touch the REST dictionary.
      catalogs.O("REST", files);

      // ===================== SharePoint SOAP ====================

      files = new StringDictionary<string,string>();

      // From here on, the longer SOAP texts are assembled with StringBuilder. Append adds no
      // separator, so only the spaces inside each fragment keep elements apart, and the result is
      // the same single-line string a chain of literals would give.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Attachments\" description=\"Read or delete Attachments for the specified item on the specified list.\">");
      // Attachment rows are keyed by Url. List and ItemID are required, and Name is filled in by
      // the GET handler rather than taken from the response.
      sb.Append("    <attr name=\"Url\"             xs:type=\"string\"       readonly=\"true\"     key=\"true\"           desc=\"Description of the term set.\"/> ");
      sb.Append("    <attr name=\"List\"            xs:type=\"string\"       readonly=\"true\"     required=\"true\"      desc=\"The list to retrieve attachments from.\"/> ");
      sb.Append("    <attr name=\"ItemID\"          xs:type=\"string\"       readonly=\"true\"     required=\"true\"      desc=\"The ID of the item on the list to retrieve attachments from.\"/>");
      sb.Append("    <attr name=\"Name\"            xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The name of the attachment on the item.\"/>   ");
      sb.Append("    </mirorel:info>      ");
      sb.Append("  <mirorel:script method=\"GET\">");
      // GET guards. Both the _input.list check and the _input.itemid check throw code 500, with
      // the same message, from their else branch. The operation is therefore reached only when
      // both inputs are present.
      sb.Append("    <mirorel:check attr=\"_input.list\">");
      sb.Append("      <mirorel:else>");
      sb.Append("        <mirorel:throw code=500 desc=\"Both a List and an ItemId must be specified to return Attachments.\"/>");
      sb.Append("      </mirorel:else>");
      sb.Append("    </mirorel:check>    ");
      sb.Append("    <mirorel:check attr=\"_input.itemid\">");
      sb.Append("      <mirorel:else>");
      sb.Append("        <mirorel:throw code=500 desc=\"Both a List and an ItemId must be specified to return Attachments.\"/>");
      sb.Append("      </mirorel:else>");
      sb.Append("    </mirorel:check>");
      // The operation name is written into _input, and this call names no input item. The DELETE
      // handler follows the same pattern with spsDeleteAttachment.
      sb.Append("  \t  <mirorel:set attr=\"_input.operationname\" value=\"spsListAttachments\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" output=out>");
      // Response fields are mapped from out to data with the pattern "* = sps:*". List and ItemID
      // are then set from the request inputs, so each pushed row carries the values it was queried
      // by.
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:set attr=\"data.list\" value=\"[_input.list]\"/>");
      sb.Append("      <mirorel:set attr=\"data.itemid\" value=\"[_input.itemid]\"/>");
      // Name is derived from data.url. The position of the last '/' found by rfind is passed
      // through add(), and the part of the URL from that position becomes data.name.
      sb.Append("      <mirorel:set attr=\"lastIndexOfSlash\" value=\"[data.url | rfind('/') | add()]\" />");
      sb.Append("      ");
      sb.Append("      <mirorel:set attr=\"data.name\" value=\"[data.url | substring([lastIndexOfSlash])]\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>  ");
      // Inserts and updates always throw code 500 here. The POST message points callers to the
      // separate attachment-adding procedure, and only GET and DELETE reach SharePoint.
      sb.Append("  <mirorel:script method=\"POST\">");
      sb.Append("    <mirorel:throw code=500 desc=\"Call the AddAttachments stored procedure to add new attachments to a list item.\" />");
      sb.Append("  </mirorel:script>   ");
      sb.Append("  <mirorel:script method=\"MERGE\">");
      sb.Append("    <mirorel:throw code=500 desc=\"Updates to attachments are not supported.\" />");
      sb.Append("  </mirorel:script>");
      sb.Append("  <mirorel:script method=\"DELETE\">");
      // Attachment deletion uses operation name spsDeleteAttachment, the same name the
      // DELETEATTACHMENT.MIROREL procedure sets on globalin further down.
      sb.Append("    <mirorel:set attr=\"_input.operationname\" value=\"spsDeleteAttachment\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" output=out>");
      sb.Append("      <mirorel:push />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  </mirorel:script>");
      files.O("ATTACHMENTS.RSD", sb.ToString());


      // File-version listing. Its ID key is not read from the response but is set from the mapped
      // version field. Library and File are required, and Library defaults to "Shared Documents".
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"FileVersions\" description=\"Lists the versions of files available on SharePoint.\">");
      sb.Append("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"          desc=\"The ID of the version.\" /> ");
      sb.Append("    <attr name=\"Comments\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"    desc=\"Comments about the particular version.\"/> ");
      sb.Append("    <attr name=\"CreateBy\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"    desc=\"The username of the SharePoint user who modified this version of the file.\"/> ");
      sb.Append("    <attr name=\"Date\"                  xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"    desc=\"When the file was modified.\"/> ");
      sb.Append("    <attr name=\"Size\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"    desc=\"The size of this version of the file.\"/> ");
      sb.Append("    <attr name=\"Url\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"    desc=\"The URL to this version of the file.\"/> ");
      sb.Append("    ");
      sb.Append("    <attr name=\"Library\"               xs:type=\"string\"       readonly=\"true\"      required=\"true\"     desc=\"The library name on SharePoint you are listing versions from. A library must be specified to retrieve the versions for a file.\" default=\"Shared Documents\" other:appwizard=\"true\"/>");
      sb.Append("    <attr name=\"File\"                  xs:type=\"string\"       readonly=\"true\"      required=\"true\"     desc=\"The name of the file on SharePoint to list versions for. A file must be specified to retrieve the versions for a file.\" other:appwizard=\"true\"/>");
      sb.Append("    </mirorel:info>");
      sb.Append("  <mirorel:script method=\"GET\">");
      // Each check both validates and copies: when the input is present, it is copied to
      // global.Library or global.File; otherwise the else branch throws code 500. Both values are
      // then read back from global when each row is built.
      sb.Append("    <mirorel:check attr=\"_input.Library\">");
      sb.Append("      <mirorel:set attr=global.Library value=[_input.Library] />");
      sb.Append("      <mirorel:else>");
      sb.Append("        <mirorel:throw code=500 desc=\"A Library must be specified when selecting available file versions from FileVersions.\"/>");
      sb.Append("      </mirorel:else>");
      sb.Append("    </mirorel:check>    ");
      sb.Append("    <mirorel:check attr=\"_input.File\">");
      sb.Append("      <mirorel:set attr=global.File value=[_input.File] />");
      sb.Append("      <mirorel:else>");
      sb.Append("        <mirorel:throw code=500 desc=\"A File must be specified when selecting the available file versions from FileVersions.\"/>");
      sb.Append("      </mirorel:else>");
      sb.Append("    </mirorel:check>    ");
      sb.Append("    <mirorel:set attr=\"global.operationname\" value=\"spsListVersions\"/>");
      sb.Append("    ");
      // This call passes input="global", so the operation name and both copied values reach
      // sharepointadoExecuteOperation, and results arrive as spout.
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" input=\"global\" output=\"spout\">");
      sb.Append("      <mirorel:map from=\"spout\" to=\"toout\" map=\"* = sps:*\" />");
      sb.Append("    ");
      // Each row takes its ID from toout.version and gets library and file from global, so every
      // version row names the file it belongs to.
      sb.Append("      <mirorel:set attr=\"toout.id\" value=\"[toout.version]\"/>");
      sb.Append("      <mirorel:set attr=\"toout.library\" value=\"[global.library]\"/>");
      sb.Append("      <mirorel:set attr=\"toout.file\" value=\"[global.file]\"/>");
      // Each row is pushed and then unset, once per result.
      sb.Append("      <mirorel:push item=\"toout\"/>");
      sb.Append("      <mirorel:unset item=\"toout\"/>");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("FILEVERSIONS.RSD", sb.ToString());


      // Term listing. It calls the dedicated sharepointadoGetValidTerms op instead of
      // ExecuteOperation, so no operation name is set; results are mapped with "* = sps:*" and
      // pushed.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"GetValidTerms\" description=\"Gets a list of valid terms for the specified column on the specified table.\">");
      sb.Append("        <attr name=\"ID\"                      xs:type=\"string\"       readonly=\"true\"     key=\"true\"           desc=\"The identifier of the term.\"/> ");
      sb.Append("    <attr name=\"TermLabelValue\"          xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The label of the term.\"/> ");
      sb.Append("    <attr name=\"Description\"             xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Description of the term set.\"/> ");
      sb.Append("    <attr name=\"NameInRequestedLang\"     xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The name of the term set in the language requested by the client.\"/> ");
      sb.Append("    <attr name=\"IsOpen\"                  xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if the term set is open.\"/> ");
      sb.Append("    <attr name=\"Deprecated\"              xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if the term is deprecated.\"/> ");
      sb.Append("    <attr name=\"InternalId\"              xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Internal identifier for the term.\"/> ");
      sb.Append("    <attr name=\"TermSetContact\"          xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Term set contact.\"/> ");
      sb.Append("    <attr name=\"ContainerDesc\"           xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Container node for the description.\"/> ");
      sb.Append("    <attr name=\"SingleTermLabelDesc\"     xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"This fully describes a single term label.\"/> ");
      sb.Append("    <attr name=\"IsDefaultLabel\"          xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"True if the term label is the default term label.\"/> ");
      sb.Append("    <attr name=\"BelongsTo\"               xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"This item describes a term set to which a term belongs.\"/> ");
      sb.Append("    <attr name=\"IsTaggingAvailable\"      xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"If the term set is available for tagging, this value is true.\"/> ");
      sb.Append("    <attr name=\"TermPath\"                xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Term path of the term with term labels.\"/> ");
      sb.Append("    <attr name=\"TermpathoftermwithIds\"   xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Term path of term with identifiers.\"/> ");
      sb.Append("    <attr name=\"ChildTerms\"              xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"A string value that indicates a custom sort order for the child terms of the term identified by PertainingToTerm.\"/> ");
      sb.Append("    <attr name=\"HasChildTerms\"           xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"True if the term has child terms.\"/> ");
      sb.Append("    <attr name=\"PertainingToTerm\"        xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Identifier of the term that this term set information is pertaining to.\"/> ");
      sb.Append("    ");
      // List and ColumnName are required inputs. LocaleId is optional, and its own description
      // gives 1033 as the default.
      sb.Append("    <input name=\"List\" desc=\"The name of the list to get valid terms for.\" required=\"true\" other:appwizard=\"true\"/>");
      sb.Append("    <input name=\"ColumnName\" desc=\"The name of the column to get valid terms for.\" required=\"true\" other:appwizard=\"true\"/>");
      sb.Append("    <input name=\"LocaleId\" desc=\"The locale Id for the term. Defaults to 1033.\" />");
      sb.Append("  </mirorel:info>      ");
      sb.Append("  <mirorel:script method=\"GET\">");
      sb.Append("    <mirorel:call op=\"sharepointadoGetValidTerms\" output=out>");
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("GETVALIDTERMS.RSD", sb.ToString());


      // Group CRUD. Each method handler sets operationname (spsListGroups, spsAddGroups,
      // spsUpdateGroup, spsDeleteGroup) and calls sharepointadoExecuteOperation with
      // ignoreprefix="sps". The result is pushed as out directly, with no map step. Several SOAP
      // tables (Groups, Roles, Users) use this ignoreprefix style, while Attachments, Lists and
      // Views map with "* = sps:*" instead.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Groups\" description=\"Create, update, delete, and query Groups from SharePoint.\">");
      // Columns ending in # are the writable ones (readonly="false"), and Name# is the key.
      sb.Append("        <attr name=\"Name#\"                    xs:type=\"string\"       readonly=\"false\"    key=\"true\"           desc=\"The name of the group.\"/> ");
      sb.Append("    <attr name=\"Description#\"             xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"A description of the group.\"/> ");
      sb.Append("    <attr name=\"OwnerLogin#\"              xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"The user name of the owner of the group. This value should be in the format DOMAIN\\\\username.\"/>");
      sb.Append("    <attr name=\"OwnerType#\"               xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"The type of owner. User or group.\" />");
      sb.Append("    <attr name=\"DefaultLogin#\"            xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"The user name of the default user for the group. This value should be in the format DOMAIN\\\\username.\"/> ");
      sb.Append("    ");
      sb.Append("    <input name=\"UserName\"                desc=\"The logical name of the user to return groups for. Specify this value on the SELECT statement to return only groups the specified User is in.\" other:appwizard=\"true\"/>");
      sb.Append("    ");
      sb.Append("  </mirorel:info>  ");
      sb.Append("  <mirorel:script method=\"GET\">");
      sb.Append("      ");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsListGroups\"/>");
      sb.Append("      <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("        <mirorel:push item=out />");
      sb.Append("      </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"POST\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsAddGroups\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"MERGE\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsUpdateGroup\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"DELETE\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsDeleteGroup\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("GROUPS.RSD", sb.ToString());


      // List listing, with GET only. Title and BaseTemplate can be used in WHERE clauses according
      // to their descriptions.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Lists\" description=\"Lists the available lists in SharePoint.\">");
      sb.Append("        <attr name=\"ID\"                      xs:type=\"string\"       readonly=\"true\"     key=\"true\"           desc=\"The Id of the list.\"/> ");
      sb.Append("    <attr name=\"Title\"                   xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The title of the list. This column may be used in the WHERE clause and may be used with a wild card (*) character.\"/> ");
      sb.Append("    <attr name=\"Description\"             xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"A description for the list.\"/> ");
      sb.Append("    <attr name=\"BaseTemplate\"            xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Indicates the type of template used to create the list. This column may be used in the WHERE clause.\"/> ");
      sb.Append("    <attr name=\"Version\"                 xs:type=\"double\"       readonly=\"true\"     required=\"false\"     desc=\"The version of the list.\"/>");
      sb.Append("    <attr name=\"Url\"                     xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The default URL of the list.\" />");
      sb.Append("    <attr name=\"EmailAlias\"              xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The email alias of the list.\" />");
      sb.Append("    <attr name=\"ImageUrl\"                xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The image URL of the list.\" />");
      sb.Append("    <attr name=\"ItemCount\"               xs:type=\"integer\"      readonly=\"true\"     required=\"false\"     desc=\"The number of items in the list.\" />");
      sb.Append("    <attr name=\"Item_Deleted\"            xs:type=\"datetime\"     readonly=\"true\"     required=\"false\"     desc=\"The last time an item was deleted from this list.\" />");
      sb.Append("    <attr name=\"Item_Modified\"           xs:type=\"datetime\"     readonly=\"true\"     required=\"false\"     desc=\"The last time an item was modified from this list.\" />");
      sb.Append("    <attr name=\"SendToUrl\"               xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The send-to URL of the list.\" />");
      sb.Append("    <attr name=\"Created\"                 xs:type=\"datetime\"     readonly=\"true\"     required=\"false\"     desc=\"The time when the list was created.\" />");
      sb.Append("    <attr name=\"AllowDeletion\"           xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"Whether items can be deleted.\" />");
      sb.Append("    <attr name=\"AllowMultiResponses\"     xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if multiple responses are enabled for the survey.\" />");
      sb.Append("    <attr name=\"Direction\"               xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"A string that contains LTR if the reading order is left-to-right, RTL if it is right-to-left, or None.\" />");
      sb.Append("    <attr name=\"EnableAssignedToEmail\"   xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if assigned-to emails are enabled. Only applies to issues lists.\" />");
      sb.Append("    <attr name=\"EnableAttachments\"       xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if attachments may be added to items in the list. Does not apply to document libraries.\" />");
      sb.Append("    <attr name=\"EnableModeration\"        xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if content approval is enabled for the list.\" />");
      sb.Append("    <attr name=\"EnableVersioning\"        xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if versioning is enabled for the list.\" />");
      sb.Append("    <attr name=\"Hidden\"                  xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if the list is hidden so that it does not appear on the Documents and Lists page, Quick Launch bar, Modify Site Content page, or Add Column page as an option for lookup fields.\" />");
      sb.Append("    <attr name=\"MultipleDataList\"        xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if a meeting-workspace site contains data for multiple meeting instances within the site.\" />");
      sb.Append("    <attr name=\"Ordered\"                 xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if items in the list can be sorted on the Edit View page.\" />");
      sb.Append("    <attr name=\"Showuser\"                xs:type=\"boolean\"      readonly=\"true\"     required=\"false\"     desc=\"Boolean indicating if the names of users are shown in the results of the survey.\" />");
      sb.Append("  </mirorel:info>    ");
      // This setup sits outside the GET script, ahead of it. The operation name goes into
      // globalin, and a present Title is renamed to globalin.mask and BaseTemplate to
      // globalin.listtype. For example, a query with Title 'Tasks*' reaches the call as mask
      // 'Tasks*', with no Title attribute on globalin.
      sb.Append("  <mirorel:set attr=\"globalin.operationname\" value=\"spsListLists\"/>");
      sb.Append("  <mirorel:check attr=\"_input.Title\">");
      sb.Append("    <mirorel:set attr=\"globalin.mask\" value=\"[_input.Title]\"/>");
      sb.Append("  </mirorel:check>  ");
      sb.Append("  <mirorel:check attr=\"_input.BaseTemplate\">");
      sb.Append("    <mirorel:set attr=\"globalin.listtype\" value=\"[_input.BaseTemplate]\"/>");
      sb.Append("  </mirorel:check>  ");
      sb.Append("  <mirorel:script method=\"GET\">");
      // The call reads only globalin, so the renamed filter values are what it receives.
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=out>");
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("LISTS.RSD", sb.ToString());


      // Permission rows are keyed by MemberID. ObjectName, ObjectType and ItemID are inputs only,
      // and the GET handler uses the presence of ItemID to choose the operation.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Permissions\" description=\"The permissions for a site or list.\">");
      sb.Append("    <attr name=\"MemberID\"      xs:type=\"string\"    readonly=\"true\"     key=\"true\"          desc=\"The ID of the permission.\"/> ");
      sb.Append("    <attr name=\"Mask\"          xs:type=\"long\"       readonly=\"true\"     required=\"true\"     desc=\"A 32-bit integer in 0x00000000 format that represents a Microsoft.SharePoint.SPRights value and defines the permission. Use the pipe symbol ('|') in C# or Or in Microsoft Visual Basic to delimit values when creating a custom permission mask that combines permissions.\"/> ");
      sb.Append("    <attr name=\"MemberIsUser\"  xs:type=\"bool\"      readonly=\"true\"     required=\"true\"     desc=\"Indicate whether it is the permission for user.\"/>");
      sb.Append("    <attr name=\"MemberGlobal\"  xs:type=\"bool\"      readonly=\"true\"     required=\"true\"     desc=\"Indicate whether it is the permission for group.\"/> ");
      sb.Append("    <attr name=\"RoleName\"      xs:type=\"string\"    readonly=\"true\"     required=\"true\"     desc=\"A string that contains the name of the site group, the name of the cross-site group, or the user name (DOMAIN\\User_Alias) of the user to whom the permission applies.\"/> ");
      sb.Append("    <input name=\"ObjectName\"    xs:type=\"string\"   readonly=\"true\"     desc=\"A string that contains the name of the list or site.\"/> ");
      sb.Append("    <input name=\"ObjectType\"    xs:type=\"string\"   readonly=\"true\"     desc=\"A string that specifies either List or Web.\"/> ");
      sb.Append("    <input name=\"ItemID\"        xs:type=\"string\"   readonly=\"true\"     desc=\"ID of the item.\"/> ");
      sb.Append("  </mirorel:info>  ");
      sb.Append("");
      sb.Append("  <mirorel:script method=\"GET\">");
      // The branch is chosen by whether the check on ItemID passes. If it passes, the operation
      // name is spsListMembers and the dedicated sharepointadoListMembers op is called, with a
      // plain push. Otherwise it is spsListPermissions through ExecuteOperation, with mapped rows
      // pushed as data.
      sb.Append("    <mirorel:check attr=\"ItemID\">");
      sb.Append("      <mirorel:set attr=\"_input.operationname\" value=\"spsListMembers\"/>");
      sb.Append("      <mirorel:call op=\"sharepointadoListMembers\" output=out>");
      sb.Append("        <mirorel:push />");
      sb.Append("      </mirorel:call>");
      sb.Append("      <mirorel:else>");
      sb.Append("        <mirorel:set attr=\"_input.operationname\" value=\"spsListPermissions\"/>");
      sb.Append("        <mirorel:call op=\"sharepointadoExecuteOperation\" output=out>");
      sb.Append("          <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("          <mirorel:push item=data />");
      sb.Append("        </mirorel:call>");
      sb.Append("      </mirorel:else>");
      sb.Append("    </mirorel:check>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("PERMISSIONS.RSD", sb.ToString());


      // Role CRUD, built the same way as Groups: one operation name per method,
      // ignoreprefix="sps", and out pushed unmapped.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Roles\" description=\"Create, update, delete, and query Roles from SharePoint.\"> ");
      sb.Append("    <attr name=\"Name#\"                   xs:type=\"string\"       readonly=\"false\"     key=\"true\"           desc=\"The name of the role.\"/> ");
      sb.Append("    <attr name=\"Description#\"            xs:type=\"string\"       readonly=\"false\"     required=\"false\"     desc=\"A description of the role.\"/> ");
      sb.Append("    <attr name=\"Permissions#\"            xs:type=\"long\"         readonly=\"false\"     required=\"false\"     desc=\"A long representing the permissions for the role.\" />");
      sb.Append("    <attr name=\"RoleType\"                xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The type of role.\"/> ");
      sb.Append("    <attr name=\"IsHidden\"                xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the role is hidden.\"/>    ");
      sb.Append("    <input name=\"UserName\"               desc=\"The login name of the user to return roles for. Specify this value on a SELECT statement to return only roles assigned to the specified user.\"/>");
      sb.Append("    <input name=\"GroupName\"              desc=\"The name of the group to return roles for. Specify this value on a SELECT statement to return only roles assigned to the specified group.\"/>");
      sb.Append("  </mirorel:info>  ");
      sb.Append("  <mirorel:script method=\"GET\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsListRoles\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"POST\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsAddRoles\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"MERGE\">");
      // Name# is also the key column. When _update.name#1 is present, its value is handed over
      // separately as _input.newname before spsUpdateRole runs.
      sb.Append("    <mirorel:check attr=\"_update.name#1\">");
      sb.Append("      <mirorel:set attr=\"_input.newname\" value=\"[_update.name#1]\"/>");
      sb.Append("    </mirorel:check>");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsUpdateRole\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"DELETE\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsDeleteRole\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("ROLES.RSD", sb.ToString());


      // Subsite listing. GET sets the operation name on globalin and passes only globalin to the
      // call.
      files.O("SUBSITES.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"Subsites\" description=\"This lists the available subsites.\">" +
        "    <attr name=\"Title\"           xs:type=\"string\"       readonly=\"true\"     required=\"true\"      desc=\"The name of the subsite.\"/> " +
        "    <attr name=\"Url\"             xs:type=\"string\"       readonly=\"true\"     required=\"true\"      desc=\"The url of the subsite.\"/> " +
        "  </mirorel:info>  " +
        "  <mirorel:script method=\"GET\">" +
        "    <mirorel:set attr=\"globalin.operationname\" value=\"spsListSubSites\"/>" +
        "    <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
        "      <mirorel:push item=out />" +
        "    </mirorel:call>" +
        "  </mirorel:script>" +
        "</mirorel:script>"
      );


      // The SOAP connection test lists lists with spsListLists and pushes nothing. Any failure,
      // matched by catch code="*", is rethrown as connectionError with one fixed message, so the
      // caller sees that message instead of the underlying error description.
      files.O("SYS_CONNECT.RSD", 
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"Sys_Connect\" description=\"This is a system table that allows you to test a connection.\">" +
        "  </mirorel:info>" +
		"  <mirorel:set attr=\"global.operationname\" value=\"spsListLists\"/>" +
        "    <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"outlist\" in=\"global\">" +
			"\t<mirorel:catch code=\"*\">" +
			"\t\t<mirorel:throw code=\"connectionError\" desc=\"Could not connect. Please check the connection properties specified.\"/>" +
			"\t</mirorel:catch>" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // Generic SOAP table text. Table is required and * admits per-table columns. Subfolder
      // accepts * for all subfolders. CAMLQuery, QueryOptions and ViewId override how items are
      // fetched. GET, POST, MERGE and DELETE call sharepointadoExecuteSelect, Insert, Update and
      // Delete respectively, each with input="_input" and ignoreprefix="sps", pushing toout.
      files.O("SYS_DATA.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"sys_data\" description=\"This is a system table which provides data from the specified SharePoint List. Normally you do not use this table directly. It is used when you access data from custom lists.\">" +
        "    <input name=\"*\" desc=\"Input varies depending on the table.\" />" +
        "    <input name=\"Table\" desc=\"The name of the table.\" required=\"true\" />" +
        "    <input name=\"Subfolder\" desc=\"A subfolder to specify if you would like to list documents in subfolders as well. Use * to denote all subfolders. This can also be specified to a subfolder name in an Insert statement to insert the item to the subfolder.\"/>" +
        "    <input name=\"CAMLQuery\" desc=\"The CAML query to be used while listing the list items.\" />" +
        "    <input name=\"QueryOptions\" desc=\"The full QueryOptions element to submit in the SOAP request to SharePoint.\" />" +
        "    <input name=\"ViewId\" desc=\"A ViewId which may be used to specify a specific view to use for a list when retrieving data from SharePoint.\" />" +
        "  </mirorel:info>" +
        "  <mirorel:script method=\"GET\">" +
        "    <mirorel:call op=\"sharepointadoExecuteSelect\" input=\"_input\" ignoreprefix=\"sps\" output=\"toout\">" +
        "      <mirorel:push item=toout />" +
        "    </mirorel:call>" +
        "  </mirorel:script>" +
        "  " +
        "  <mirorel:script method=\"POST\">" +
        "    <mirorel:call op=\"sharepointadoExecuteInsert\" input=\"_input\" ignoreprefix=\"sps\" output=\"toout\">" +
        "      <mirorel:push item=toout />" +
        "    </mirorel:call>" +
        "  </mirorel:script>" +
        "" +
        "  <mirorel:script method=\"MERGE\">" +
        "    <mirorel:call op=\"sharepointadoExecuteUpdate\" input=\"_input\" ignoreprefix=\"sps\" output=\"toout\">" +
        "      <mirorel:push item=toout />" +
        "    </mirorel:call>" +
        "  </mirorel:script>" +
        "" +
        "  <mirorel:script method=\"DELETE\">" +
        "    <mirorel:call op=\"sharepointadoExecuteDelete\" input=\"_input\" ignoreprefix=\"sps\" output=\"toout\">" +
        "      <mirorel:push item=toout />" +
        "    </mirorel:call>" +
        "  </mirorel:script>" +
        "  </mirorel:script>"
      );



      // SOAP column metadata. It declares IsNullable and DataSourceDataType beyond the REST
      // version, and ColumnName is the key.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Sys_TableColumns\" description=\"This is a system table which lists the metadata of the table columns.\">");
      sb.Append("    <attr name=\"ColumnName\" desc=\"The name of the column.\" key=\"true\" />");
      sb.Append("    <attr name=\"IsKey\" desc=\"A flag indicating whether or not the column is the key constraint of the table.\" xs:type=\"boolean\" />");
      sb.Append("    <attr name=\"SystemDataType\" desc=\"The data type associated with the value of the column.\" />");
      sb.Append("    <attr name=\"Description\" desc=\"The description of the field.\" />");
      sb.Append("    <attr name=\"IsReadOnly\" desc=\"Whether or not the column is read-only.\" xs:type=\"boolean\" />");
      sb.Append("    <attr name=\"IsNullable\" desc=\"Whether or not the column is nullable.\" xs:type=\"boolean\" />");
      sb.Append("    <attr name=\"DataSourceDataType\" desc=\"The data source type of the data column. Used for nonstandard types.\" />");
      sb.Append("    <input name=\"TableName\" desc=\"A table name for which to provide column metadata.\" />");
      sb.Append("  </mirorel:info>");
      sb.Append("  ");
      // The requested TableName is renamed to global.list, the only input passed to
      // sharepointadoSysColumns.
      sb.Append("  <mirorel:set attr=global.list value=\"[_input.TableName]\" />");
      sb.Append("\t  <mirorel:call op=\"sharepointadoSysColumns\" in=\"global\" output=\"column\">");
      sb.Append("    <mirorel:push item=column />");
      sb.Append("  </mirorel:call>");
      // Pseudo columns are added only when _connection.PseudoColumns is present and equals exactly
      // "*=*". They are pushed after the real columns, as three extra rows named CAMLQuery,
      // QueryOptions and ViewId: the same names SYS_DATA accepts as inputs.
      sb.Append("  <mirorel:check attr=\"_connection.PseudoColumns\">");
      sb.Append("    <mirorel:equals attr=\"_connection.pseudocolumns\" value=\"*=*\">");
      // Each pseudo-column block reuses the column item and sets the same six fields before
      // pushing, so any block added here needs all six as well.
      sb.Append("      <mirorel:set attr=\"column.ColumnName\" value=\"CAMLQuery\" />");
      sb.Append("      <mirorel:set attr=\"column.InternalColumnName\" value=\"CAMLQuery\" />");
      sb.Append("      <mirorel:set attr=\"column.IsKey\" value=\"false\" />");
      sb.Append("      <mirorel:set attr=\"column.SystemDataType\" value=\"string\" />");
      sb.Append("      <mirorel:set attr=\"column.IsReadOnly\" value=\"false\" />");
      sb.Append("      <mirorel:set attr=\"column.Description\" value=\"This is the Query pseudo column. Specify it to override the query submitted to SharePoint.\" />");
      sb.Append("      <mirorel:push item=column />");
      sb.Append("      ");
      sb.Append("      <mirorel:set attr=\"column.ColumnName\" value=\"QueryOptions\" />");
      sb.Append("      <mirorel:set attr=\"column.InternalColumnName\" value=\"QueryOptions\" />");
      sb.Append("      <mirorel:set attr=\"column.IsKey\" value=\"false\" />");
      sb.Append("      <mirorel:set attr=\"column.SystemDataType\" value=\"string\" />");
      sb.Append("      <mirorel:set attr=\"column.IsReadOnly\" value=\"false\" />");
      sb.Append("      <mirorel:set attr=\"column.Description\" value=\"This is the QueryOptions pseudo column. Specify it to override the QueryOptions submitted to SharePoint.\" />");
      sb.Append("      <mirorel:push item=column />");
      sb.Append("      ");
      sb.Append("      <mirorel:set attr=\"column.ColumnName\" value=\"ViewId\" />");
      sb.Append("      <mirorel:set attr=\"column.InternalColumnName\" value=\"ViewId\" />");
      sb.Append("      <mirorel:set attr=\"column.IsKey\" value=\"false\" />");
      sb.Append("      <mirorel:set attr=\"column.SystemDataType\" value=\"string\" />");
      sb.Append("      <mirorel:set attr=\"column.IsReadOnly\" value=\"false\" />");
      sb.Append("      <mirorel:set attr=\"column.Description\" value=\"This is the ViewId pseudo column. Specify it to use a specific View when retrieving data from a specified SharePoint List.\" />");
      sb.Append("      <mirorel:push item=column />");
      sb.Append("    </mirorel:equals>");
      sb.Append("  </mirorel:check>");
      sb.Append("</mirorel:script>");
      files.O("SYS_TABLECOLUMNS.RSD", sb.ToString());


      // SOAP table listing. TableName defaults to "" and is passed in _input. For each outlist
      // row, a table item is built: TableName and InternalTableName are copied as they are, while
      // BaseTemplate, DefaultViewUrl and ItemCount go through def('').
      files.O("SYS_TABLES.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"Sys_Tables\" description=\"This is a system table which provides a list of tables.\">" +
		"  <attr name=\"Id\" />" +
		"  <attr name=\"SchemaName\" />" +
		"  <attr name=\"CatalogName\" />" +
		"  <attr name=\"Type\" />" +
        "  <input name=\"TableName\" desc=\"The name of the table for which to provide metadata.\" default=\"\" />" +
        "  </mirorel:info>" +
        "      <mirorel:call op=\"sharepointadoSysTables\" output=\"outlist\" in=\"_input\">" +
		"        <mirorel:set attr=\"table.TableName\" value=\"[outlist.tablename]\" />" +
		"        <mirorel:set attr=\"table.InternalTableName\" value=\"[outlist.internaltablename]\" />" +
		"        <mirorel:set attr=\"table.BaseTemplate\" value=\"[outlist.basetemplate | def('')]\" />" +
		"        <mirorel:set attr=\"table.DefaultViewUrl\" value=\"[outlist.defaultviewurl | def('')]\" />" +
		"        <mirorel:set attr=\"table.ItemCount\" value=\"[outlist.ItemCount | def('')]\" />" +
        "        <mirorel:push item=\"table\" />" +
        "      </mirorel:call>" +
        "</mirorel:script>"
      );


      // SOAP view listing, shaped like the table listing. It adds IsVersionView, OriginalTableName
      // and OriginalTableId, all piped through def(''), before pushing each table item.
      files.O("SYS_VIEWS.RSD",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"sys_views\" description=\"This is a system table which provides a listing of views.  By default, there are no views for the SharePoint data provider.\">" +
		"    <attr name=\"TableName\" desc=\"The name of the table to filter.\" default=\"\" />" +		
		"  </mirorel:info>  " +
		"   <mirorel:call op=\"sharepointadoSysViews\" output=\"outlist\" in=\"_input\">" +
		"    <mirorel:set attr=\"table.TableName\" value=\"[outlist.tablename]\" />" +
		"    <mirorel:set attr=\"table.IsVersionView\" value=\"[outlist.isversionview | def('')]\" />" +
		"    <mirorel:set attr=\"table.OriginalTableName\" value=\"[outlist.originaltablename | def('')]\" />" +
		"    <mirorel:set attr=\"table.OriginalTableId\" value=\"[outlist.originaltableid | def('')]\" />" +
        "    <mirorel:set attr=\"table.BaseTemplate\" value=\"[outlist.basetemplate | def('')]\" />" +
        "    <mirorel:set attr=\"table.DefaultViewUrl\" value=\"[outlist.defaultviewurl | def('')]\" />" +
        "    <mirorel:set attr=\"table.ItemCount\" value=\"[outlist.ItemCount | def('')]\" />" +
		"    <mirorel:push item=\"table\" />"+
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // User CRUD. LoginName# is the key, and Group and Role are input-only. GET, MERGE and DELETE
      // set spsListUsers, spsUpdateUser and spsDeleteUser and call ExecuteOperation with
      // ignoreprefix="sps".
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Users\" description=\"Create, update, delete, and query Users from SharePoint.\">");
      sb.Append("    <attr name=\"ID\"                      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The ID of the user.\"/>");
      sb.Append("    <attr name=\"LoginName#\"              xs:type=\"string\"       readonly=\"false\"     key=\"true\"           desc=\"The login name of the user.\"/>");
      sb.Append("    <attr name=\"Name#\"                   xs:type=\"string\"       readonly=\"false\"     required=\"false\"     desc=\"The name of the user.\"/>");
      sb.Append("    <attr name=\"Email#\"                  xs:type=\"string\"       readonly=\"false\"     required=\"false\"     desc=\"The email address of the user.\"/>");
      sb.Append("    <attr name=\"IsInDomainGroup\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user is in the domain group.\"/>");
      sb.Append("    <attr name=\"IsSiteAdmin\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user is a site admin.\"/>");
      sb.Append("    <attr name=\"Notes#\"                  xs:type=\"string\"       readonly=\"false\"     required=\"false\"     desc=\"Optional notes concerning the user.\"/>");
      sb.Append("    <attr name=\"SecurityId\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The security Id (SID) for the user.\"/>");
      sb.Append("    ");
      sb.Append("    <input name=\"Group\"                   xs:type=\"string\"       readonly=\"false\"     required=\"false\"     desc=\"The group you are adding a user to and selecting or deleting the user from. This is an input-only value and either Group or Role must be specified for inserts and selects, but may be optionally specified for deletions.\"/>");
      sb.Append("    <input name=\"Role\"                    xs:type=\"string\"       readonly=\"false\"     required=\"false\"     desc=\"The role you are adding a user to and selecting or deleting the user from. This is an input-only value and either Group or Role must be specified for inserts and selects, but may be optionally specified for deletions.\"/>");
      sb.Append("  </mirorel:info>");
      sb.Append("  <mirorel:script method=\"GET\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsListUsers\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      // POST always throws code 500. Within this group, ADDUSERTOGROUP and ADDUSERTOROLE are the
      // texts that attach users.
      sb.Append("  <mirorel:script method=\"POST\">");
      sb.Append("    <mirorel:throw code=500 desc=\"The insert user operation does not support.\"/>");
      sb.Append("  </mirorel:script>");
      sb.Append("  <mirorel:script method=\"MERGE\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsUpdateUser\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  <mirorel:script method=\"DELETE\">");
      sb.Append("    <mirorel:set attr=\"operationname\" value=\"spsDeleteUser\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteOperation\" ignoreprefix=\"sps\" output=out>");
      sb.Append("      <mirorel:push item=out />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("USERS.RSD", sb.ToString());


      // View CRUD. All four methods call sharepointadoExecuteViewOp with input=_input and map
      // results with "* = sps:*". Type is limited to CALENDAR, GRID or HTML, with HTML as the
      // default.
      sb = new StringBuilder();
      sb.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
      sb.Append("  <mirorel:info title=\"Views\" description=\"Create, update, delete, and query the available lists in SharePoint.\">");
      sb.Append("        <attr name=\"ID\"                      xs:type=\"string\"       readonly=\"true\"     key=\"true\"           desc=\"The Id of the view.\"/> ");
      sb.Append("    <attr name=\"List\"                    xs:type=\"string\"       readonly=\"true\"     required=\"true\"      desc=\"The list the view is associated with. A list must be specified when performing SELECT statements if the Id is not specified.\"/> ");
      sb.Append("    <attr name=\"ViewID\"                  xs:type=\"string\"       readonly=\"true\"     required=\"false\"     desc=\"The Id of the view. May only be unique for the specific list.\"/> ");
      sb.Append("    <attr name=\"Name\"                    xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"The name of the view.\"/> ");
      sb.Append("    <attr name=\"Type\"                    xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"The type of view. This must have a value on inserts and updates.\" values=\"CALENDAR, GRID, HTML\" default=\"HTML\"/> ");
      sb.Append("    <attr name=\"Fields\"                  xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"A comma separated list of the fields associated with the view. This is space-sensitive.\"/> ");
      sb.Append("    <attr name=\"IsDefault\"               xs:type=\"boolean\"      readonly=\"false\"    required=\"false\"     desc=\"A boolean indicating if the view is the default view for the list.\"/> ");
      sb.Append("    <attr name=\"Query\"                   xs:type=\"string\"       readonly=\"false\"    required=\"false\"     desc=\"A query for the view.\"/> ");
      sb.Append("  </mirorel:info>  ");
      sb.Append("  <mirorel:script method=\"GET\">");
      // Nested guard. If Id is present, the request proceeds. If Id is absent, List must be
      // present, or code 500 is thrown. For example, a query with only List 'Tasks' fails the
      // outer check, passes the inner one and reaches the call, while a query with neither throws.
      sb.Append("    <mirorel:check attr=\"Id\">");
      sb.Append("      <mirorel:else>");
      sb.Append("        <mirorel:check attr=\"List\">");
      sb.Append("          <mirorel:else>");
      sb.Append("            <mirorel:throw code=500 desc=\"Please specify the List you are requesting Views for in your query.\"/>");
      sb.Append("          </mirorel:else>");
      sb.Append("        </mirorel:check>");
      sb.Append("      </mirorel:else>");
      sb.Append("    </mirorel:check>");
      // The operation name goes into _input itself, because _input is the item passed to the view
      // op.
      sb.Append("    <mirorel:set attr=\"_input.operationname\" value=\"spsListViews\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteViewOp\" input=_input output=out>");
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"POST\">");
      sb.Append("    <mirorel:set attr=\"_input.operationname\" value=\"spsAddView\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteViewOp\" input=_input output=out>");
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"MERGE\">");
      sb.Append("    <mirorel:set attr=\"_input.operationname\" value=\"spsUpdateView\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteViewOp\" input=_input output=out>");
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("  ");
      sb.Append("  <mirorel:script method=\"DELETE\">");
      sb.Append("    <mirorel:set attr=\"_input.operationname\" value=\"spsDeleteView\"/>");
      sb.Append("    <mirorel:call op=\"sharepointadoExecuteViewOp\" input=_input output=out>");
      sb.Append("      <mirorel:map from=\"out\" to=\"data\" map=\"* = sps:*\" />");
      sb.Append("      <mirorel:push item=data />");
      sb.Append("    </mirorel:call>");
      sb.Append("  </mirorel:script>");
      sb.Append("</mirorel:script>");
      files.O("VIEWS.RSD", sb.ToString());


      // Attachment upload. File, List and ItemID are required. Each one is copied into globalin
      // inside its own check, so the copy happens only when that input's check passes. The op
      // spsAddAttachment is then set, and only globalin is passed to ExecuteOperation. Many SOAP
      // procedures below follow this copy-into-globalin pattern.
      files.O("ADDATTACHMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"AddAttachment\" description=\"Add an Attachment to a SharePoint List item.\">" +
        "    <input name=\"File\" description=\"The path of the local file to be added.\" required=\"true\" />" +
        "    <input name=\"List\" description=\"The name of the List on the SharePoint server.\" required=\"true\" />" +
        "    <input name=\"ItemID\" description=\"The ID of the item on the List to add attachments for.\" required=\"true\" />" +
        "    " +
        "    <output name=\"URL\" desc=\"The URL of the newly created item.\"/> " +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/> " +
		"  </mirorel:info>" +
        "  <mirorel:check attr=_input.File>" +
        "    <mirorel:set item=globalin attr=File value=[_input.File]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.List>" +
        "    <mirorel:set item=globalin attr=List value=[_input.List]/>" +
        "  </mirorel:check>  " +
        "  <mirorel:check attr=_input.ItemId>" +
        "    <mirorel:set item=globalin attr=ItemId value=[_input.ItemId]/>" +
        "  </mirorel:check>" +
			"\t<mirorel:set attr=\"globalin.operationname\" value=\"spsAddAttachment\"/>" +
			"\t" +        
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "    " +
        "    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );



      // List creation. The Name input is stored on globalin under the attribute name List, not
      // Name. Template defaults to GenericList, with the allowed values listed, and Description is
      // required.
      files.O("ADDLIST.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title='AddList' desc='Creates a list on a SharePoint site.'>" +
        "    <input name=\"Name\"                          desc=\"The name of the list on the SharePoint server.\"                   required=\"true\"/>" +                
        "    <input name=\"Template\"                      desc=\"The name of the template to use for the list creation.\"           required=\"true\"          default=\"GenericList\"   values=\"GenericList,DocumentLibrary,Survey,Links,Announcements,Contacts,Events,Tasks,DiscussionBoard,PictureLibrary,DataSources,WebTemplateCatalog,UserInformation,WebPartCatalog,ListTemplateCatalog,XMLForm,MasterPageCatalog,NoCodeWorkflows,WorkflowProcess,WebPageLibrary,CustomGrid,DataConnectionLibrary,WorkflowHistory,GanttTasks,Meetings,Agenda,MeetingUser,Decision,MeetingObjective,TextBox,ThingsToBring,HomePageLibrary,Posts,Comments,Categories,IssueTracking,AdminTasks\" />" +
        "    <input name=\"Description\"    \t            desc=\"The description of the list to add.\"                              required=\"true\"/>" +
        "    <output name=Result        \t                desc=\"Boolean value indicating whether the operation was successful.\" />" +
        "  </mirorel:info>  " +
        "  <mirorel:check attr=_input.Name>" + 
        "    <mirorel:set item=globalin attr=List value=[_input.Name]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.Template>" +
        "    <mirorel:set item=globalin attr=Template value=[_input.Template]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.Description>" +
        "    <mirorel:set item=globalin attr=Description value=[_input.Description]/>" +
        "  </mirorel:check>" +
		"  <mirorel:set attr=\"globalin.operationname\" value=\"spsAddList\"/>" +
		"\t" +        
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "        " +
		"    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
        );


      // Column creation. Unlike the globalin procedures, it writes the bare operationname and
      // calls ExecuteOperation without an input attribute. The same shape is used by DELETELIST,
      // DELETELISTCOLUMN, UPDATELIST and UPDATELISTCOLUMN.
      files.O("ADDLISTCOLUMN.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title='AddListColumn' desc='Adds a new column to the specified list.'>" +
        "    <input name=\"List\"                          \tdesc=\"The name of the list on the SharePoint server.\"                   required=\"true\"/>" +
        "    <input name=\"ColumnName\"                        desc=\"The name of the column to add.\"                   required=\"true\"/>" +
        "    <input name=\"DisplayName\"                       desc=\"The display name of the column to add.\"                   />" +
        "    <input name=\"DefaultValue\"                      desc=\"The default value of the column to add.\"                   />" +
        "    <input name=\"ColumnType\"                      \tdesc=\"The data type of the column to add.\"                   />" +
        "    <input name=\"MaxLength\"                      \tdesc=\"The values' maximum length of the column to add.\"                   />" +
        "    <input name=\"PrimaryKey\"                      \tdesc=\"Boolean value indicating whether or not the column should be primary key.\"                   />" +
        "    <input name=\"ReadOnly\"                      \tdesc=\"Boolean value indicating whether or not the column is read only.\"                   />" +
        "    <input name=\"Required\"                      \tdesc=\"Boolean value indicating whether or not the column is required.\"                   />" +
        "    <output name=\"Result\"        \t                desc=\"Boolean value indicating whether the operation was successful.\" />" +
        "  </mirorel:info>" +
		"    <mirorel:set attr=\"operationname\" value=\"spsAddListColumn\"/>" +
        "\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"toout\">" +
        "    <mirorel:push item=\"toout\" />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
        );



      // Adds a user to a group. LoginName and Group are copied into globalin unconditionally, not
      // inside checks, along with op spsAddUsersToGroup. The push inside the call carries no item
      // attribute.
      files.O("ADDUSERTOGROUP.MIROREL",
         "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
         "  <mirorel:info title=\"AddUserToGroup\" description=\"Add the user to specified group.\">" +
         "    <input  name=\"LoginName\" xs:type=\"string\" desc=\"The login name of the user.\"/>" +
         "    <input  name=\"Group\"      xs:type=\"string\" desc=\"The group you are adding a user to and selecting or deleting the user from. This is an input-only value and either Group or Role must be specified for inserts and selects, but may be optionally specified for deletions.\"/>" +
         "    <output name=\"Result\"     xs:type=\"boolean\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/>" +
         "  </mirorel:info>" +
		 "\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsAddUsersToGroup\"/>" +
		 "  <mirorel:set attr=\"globalin.LoginName\" value=[_input.LoginName]/>" +
		 "  <mirorel:set attr=\"globalin.Group\" value=[_input.Group]/>" +
		 "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
		 "    <mirorel:push />" +
		 "  </mirorel:call>" +
         "</mirorel:script>"
      );


      // Same shape as ADDUSERTOGROUP, with Role and op spsAddUsersToRole.
      files.O("ADDUSERTOROLE.MIROREL",
         "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
         "  <mirorel:info title=\"AddUserToRole\" description=\"Add the user to specified role.\">" +
         "    <input  name=\"LoginName\" xs:type=\"string\"  desc=\"The login name of the user.\"/>" +
         "    <input  name=\"Role\"       xs:type=\"string\"  desc=\"The role you are adding a user to and selecting or deleting the user from. This is an input-only value and either Group or Role must be specified for inserts and selects, but may be optionally specified for deletions.\"/>" +
         "    <output name=\"Result\"     xs:type=\"boolean\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/>" +
         "  </mirorel:info>" +
		 "\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsAddUsersToRole\"/>" +
		 "  <mirorel:set attr=\"globalin.LoginName\" value=[_input.LoginName]/>" +
		 "  <mirorel:set attr=\"globalin.Role\" value=[_input.Role]/>" +
		 "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
		 "    <mirorel:push />" +
		 "  </mirorel:call>" +
         "</mirorel:script>"
      );


      // Check-in. The File input is stored on globalin as localfile, while Library, Comment and
      // RemoteFile keep their names. The op is spsCheckInDocument.
      files.O("CHECKINDOCUMENT.MIROREL",
         "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
         "  <mirorel:info title=\"CheckInDocument\" description=\"Checks in a document to SharePoint and releases the lock on the document.\">" +
         "    <input name=\"File\" description=\"The path of the file you are using to overwrite the document on SharePoint with. For example: C:\\myfolder\\myfile.txt.\" />" +
         "    <input name=\"Library\" description=\"The name of the library on the SharePoint server. For example: Shared Documents.\" />" +
         "    <input name=\"Comment\" description=\"A comment to leave when checking the file in.\" />" +
         "    <input name=\"RemoteFile\" description=\"The path of the file on the server. This can be the full URL or simply the file name.\" />" +
         "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
		 "  </mirorel:info>  " +
         "  <mirorel:check attr=_input.File>" +
         "    <mirorel:set item=globalin attr=localfile value=[_input.File]/>" +
         "  </mirorel:check>" +
         "  <mirorel:check attr=_input.Library>" +
         "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
         "  </mirorel:check>" +
         "  <mirorel:check attr=_input.Comment>" +
         "    <mirorel:set item=globalin attr=Comment value=[_input.Comment]/>" +
         "  </mirorel:check>" +
         "  <mirorel:check attr=_input.RemoteFile>" +
         "    <mirorel:set item=globalin attr=RemoteFile value=[_input.RemoteFile]/>" +
         "  </mirorel:check>" +
		 "\t<mirorel:set attr=\"globalin.operationname\" value=\"spsCheckInDocument\"/>" +
		 "\t" +
         "  <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
         "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
         "        " +
		 "    <mirorel:push item=toout />" +
         "  </mirorel:call>" +
         "</mirorel:script>"
      );


      // Check-out. It copies only Library and RemoteFile into globalin and uses op
      // spsCheckOutDocument.
      files.O("CHECKOUTDOCUMENT.MIROREL",
         "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
         "  <mirorel:info title=\"CheckOutDocument\" description=\"Checks out a document from SharePoint.\">" +
         "    <input name=\"Library\" description=\"The name of the library on the SharePoint server.\" />" +
         "    <input name=\"RemoteFile\" description=\"The path of the file on the server. This can be the full URL or simply the file name.\" />" +
         "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
         "  </mirorel:info>" +
		 "  \t  " +
         "  <mirorel:check attr=_input.Library>" +
         "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
         "  </mirorel:check>" +
         "  <mirorel:check attr=_input.RemoteFile>" +
         "    <mirorel:set item=globalin attr=RemoteFile value=[_input.RemoteFile]/>" +
         "  </mirorel:check>" +
		 "\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsCheckOutDocument\"/>" +
		 "\t" +
         "  <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
         "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
         "        " +
		 "    <mirorel:push item=toout />" +
         "  </mirorel:call>" +
         "</mirorel:script>"
      );


      // Document copy through the dedicated sharepointadoCopyDocument op, although spsCopyDocument
      // is still written to globalin.operationname. DocumentLibrary becomes globalin.library, and
      // NewDocumentLibrary is written to both NewLibrary and NewList. The MetadataName# inputs are
      // enumerated only when MetadataName#1 exists, and each one is copied to
      // globalin.MetadataName# with the enum's _index.
      files.O("COPYDOCUMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"CopyDocument\" description=\"Copies a document from the SharePoint library.\">" +
        "    <input name=\"DocumentName\"       description=\"The name of the document in the document library to be copied.\"  required=\"true\" />" +
        "    <input name=\"DocumentLibrary\"    description=\"The name of the document library the document is currently stored on.\" required=\"true\" />" +
        "    <input name=\"NewDocumentLibrary\" description=\"The name of the document library the document is being copied to.\" required=\"true\" />" +
        "    <input name=\"NewDocumentName\"    description=\"The new name of the document once it has been copied. If left blank, this will be the same as the DocumentName.\" />" +
		"    <input name=\"MetadataName#\"      description=\"The name of a metadata field to be set for the document.\" />" +
		"    <input name=\"ReturnID\"           desc=\"The return ID of the document.\"/>" +
        "    <output name=\"Result\"            desc=\"Boolean value indicating whether the operation was successful.\"/>" +
        "    <output name=\"_dlc_DocId\"        desc=\"The document ID.\"/> " +
        "    <output name=\"_dlc_DocIdUrl\"     desc=\"The URL of the document ID.\"/> " +
        "    <output name=\"vti_author\"        desc=\"The creator of the document.\"/>" +
        "    <output name=\"vti_etag\"          desc=\"The e-tag of the document.\"/> " +
        "    <output name=\"ID\"                desc=\"The ID of the document.\"/>" +
        "    <output name=\"FileRef\"           desc=\"The file reference of the document.\"/>" +
        "  </mirorel:info>" +
        "   " +
        "  <mirorel:check attr=_input.DocumentName>" +
        "    <mirorel:set item=globalin attr=DocumentName value=[_input.DocumentName]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.DocumentLibrary>" +
        "    <mirorel:set item=globalin attr=library value=[_input.DocumentLibrary]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.NewDocumentLibrary>" +
        "    <mirorel:set item=globalin attr=NewLibrary value=[_input.NewDocumentLibrary]/>" +
        "    <mirorel:set item=globalin attr=NewList value=[_input.NewDocumentLibrary]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.NewDocumentName>" +
        "    <mirorel:set item=globalin attr=NewDocumentName value=[_input.NewDocumentName]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.ReturnID>" +
        "    <mirorel:set item=globalin attr=ReturnID value=[_input.ReturnID]/>" +
        "  </mirorel:check>" +
		"  <mirorel:check attr=_input.MetadataName#1 >" +
		"    <mirorel:enum attr=_input.MetadataName>" +
		"      <mirorel:set item=globalin attr=MetadataName#[_index] value=[_value] />" +
		"    </mirorel:enum>" +
		"  </mirorel:check>" +
		"\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsCopyDocument\"/>" +
		"\t\t" +
		"\t\t" +
        "  <mirorel:call op=\"sharepointadoCopyDocument\" input=globalin output=\"out\">" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "        " +
		"    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
     );


      // Folder creation. Library and Name are copied into globalin, and op spsAddFolder is called
      // through ExecuteOperation.
      files.O("CREATEFOLDER.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"CreateFolder\" description=\"Adds a folder to a document library on a SharePoint site.\">" +
        "    <input name=\"Library\" description=\"The name of the library on the SharePoint server.\" />" +
        "    <input name=\"Name\" description=\"Name of the folder to which the document is to be added.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the stored procedure was successful.\" /> " +
		"  </mirorel:info>    " +
        "  <mirorel:check attr=_input.Library>" +
        "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
        "  </mirorel:check>  " +
        "  <mirorel:check attr=_input.Name>" +
        "    <mirorel:set item=globalin attr=Name value=[_input.Name]/>" +
        "  </mirorel:check>" +
		"\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsAddFolder\"/>" +
		"\t\t\t\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "        " +
		"    <mirorel:push item=toout />" +
        "        <mirorel:push />" +        
        "      </mirorel:call>" +
        "</mirorel:script>"
      );


      // Schema-file generation. It calls sharepointadoCreateSchema directly and pushes, with no
      // operation name and no globalin. Table is required, SchemaDirectory says where the file is
      // written, and Result, SchemaFile and Columns are the declared outputs.
      files.O("CREATESCHEMA.MIROREL",
	"<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
    "\t<mirorel:info title=\"CreateSchema\" description=\"Creates the schema file for the specified SharePoint list. The schema file may be customized manually to exclude unwanted columns or include additional information about columns.\">" +
    "       <input name=\"SchemaDirectory\" desc=\"The directory where the schema file will be saved to. To begin querying these new files, set the Location connection property to the folder containing these new schema files.\" />" +
	"\t     <input name=\"Table\" desc=\"The name of the table for which to create a schema.\" required=\"True\"/>" +
	"\t     <input name=\"TableDescription\" desc=\"An optional description of the table.\"/>" +
	"\t     <output name='Result' \t\t\tdesc='Returns Success or Failure.'/>" +
    "       <output name='SchemaFile' \t\tdesc='The generated schema file.'/>" +
    "       <output name='Columns' \t\tdesc='The number of columns found.'/>" +	
	"\t\t</mirorel:info>" +		
	"\t<mirorel:call op='sharepointadoCreateSchema'>" +
	"\t\t<mirorel:push/>" +
	"\t</mirorel:call>" +
	"</mirorel:script>"
  );


      // Attachment deletion by full URL, which is required. The op is spsDeleteAttachment, the
      // same name the DELETE handler of ATTACHMENTS.RSD sets.
      files.O("DELETEATTACHMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DeleteAttachment\" description=\"Delete an attachment from a SharePoint list item.\">" +
        "    <input name=\"URL\" description=\"Full URL to attachment to be deleted.\" required='true' />" +
        "    " +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/> " +
        "  </mirorel:info>" +
        "  <mirorel:check attr=_input.URL>" +
        "    <mirorel:set item=globalin attr=URL value=[_input.URL]/>" +
        "  </mirorel:check>" +
		"\t<mirorel:set attr=\"globalin.operationname\" value=\"spsDeleteAttachment\"/>" +
		"\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "    " +
		"    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // Document or folder removal. Library and Path are copied into globalin, and the op is
      // spsDeleteDocument.
      files.O("DELETEDOCUMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DeleteDocument\" description=\"Delete a document on the SharePoint library.\">" +
        "    <input name=\"Library\" description=\"The name of the library on the SharePoint server.\" />" +
        "    <input name=\"Path\" description=\"The path of the file (or folder) to remove from the document library.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/> " +
		"  </mirorel:info>  " +
        "  <mirorel:check attr=_input.Library>" +
        "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
        "  </mirorel:check>  " +
        "  <mirorel:check attr=_input.Path>" +
        "    <mirorel:set item=globalin attr=Path value=[_input.Path]/>" +
        "  </mirorel:check>" +
		"\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsDeleteDocument\"/>" +
		"\t\t\t\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "    " +
		"    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // List deletion. Only List is declared (required), and the bare operationname call has no
      // input attribute.
      files.O("DELETELIST.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title='DeleteList' desc='Permanently deletes a list from a SharePoint site.'>" +
        "    <input name=\"List\"                          desc=\"The name of the list on the SharePoint server.\"                   required=\"true\"/>" +
        "    <output name=\"Result\"        \t                desc=\"Boolean value indicating whether the operation was successful.\" />" +
        "  </mirorel:info>" +
		"    <mirorel:set attr=\"operationname\" value=\"spsDeleteList\"/>" +
        "\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"toout\">" +
        "    <mirorel:push item=\"toout\" />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // Column deletion, the counterpart of ADDLISTCOLUMN. It takes List and ColumnName and uses
      // op spsDeleteListColumn.
      files.O("DELETELISTCOLUMN.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title='DeleteListColumn' desc='Deletes a column from the specified list.'>" +
        "    <input name=\"List\"                          \tdesc=\"The name of the list on the SharePoint server.\"                   required=\"true\"/>" +
        "    <input name=\"ColumnName\"                        desc=\"The name of the column to delete.\"                   required=\"true\"/>" +
        "    <output name=\"Result\"        \t                desc=\"Boolean value indicating whether the operation was successful.\" />" +
        "  </mirorel:info>" +
		"    <mirorel:set attr=\"operationname\" value=\"spsDeleteListColumn\"/>" +
        "\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"toout\">" +
        "    <mirorel:push item=\"toout\" />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
        );


      // Removes a user from a group. It mirrors ADDUSERTOGROUP, with op spsDeleteUserFromGroup.
      files.O("DELETEUSERFROMGROUP.MIROREL",
         "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
         "  <mirorel:info title=\"DeleteUserFromGroup\" description=\"Delete the user from specified group.\">" +
         "    <input  name=\"LoginName\"  xs:type=\"string\"  desc=\"The login name of the user.\"/>" +
         "    <input  name=\"Group\"      xs:type=\"string\"  desc=\"The group you are adding a user to and selecting or deleting the user from. This is an input-only value and either Group or Role must be specified for inserts and selects, but may be optionally specified for deletions.\"/>" +
         "    <output name=\"Result\"     xs:type=\"boolean\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/>" +
         "  </mirorel:info>" +
		 "\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsDeleteUserFromGroup\"/>" +
		 "  <mirorel:set attr=\"globalin.LoginName\" value=[_input.LoginName]/>" +
		 "  <mirorel:set attr=\"globalin.Group\" value=[_input.Group]/>" +
		 "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
		 "    <mirorel:push />" +
		 "  </mirorel:call>" +
         "</mirorel:script>"
      );


      // Removes a user from a role. It mirrors ADDUSERTOROLE, with op spsDeleteUserFromRole.
      files.O("DELETEUSERFROMROLE.MIROREL",
         "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
         "  <mirorel:info title=\"DeleteUserFromRole\" description=\"Delete the user from specified role.\">" +
         "    <input  name=\"LoginName\"  xs:type=\"string\"  desc=\"The login name of the user.\"/>" +
         "    <input  name=\"Role\"       xs:type=\"string\"  desc=\"The role you are adding a user to and selecting or deleting the user from. This is an input-only value and either Group or Role must be specified for inserts and selects, but may be optionally specified for deletions.\"/>" +
         "    <output name=\"Result\"     xs:type=\"boolean\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/>" +
         "  </mirorel:info>" +
		 "\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsDeleteUserFromRole\"/>" +
		 "  <mirorel:set attr=\"globalin.LoginName\" value=[_input.LoginName]/>" +
		 "  <mirorel:set attr=\"globalin.Role\" value=[_input.Role]/>" +
		 "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"out\" input=globalin>" +
		 "    <mirorel:push />" +
		 "  </mirorel:call>" +
         "</mirorel:script>"
      );


      // Releases a check-out. It copies Library and RemoteFile into globalin and uses op
      // spsDiscardCheckOutDocument. Per the descriptions, this and CHECKINDOCUMENT are the two
      // texts that end a CHECKOUTDOCUMENT lock.
      files.O("DISCARDCHECKOUTDOCUMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DiscardCheckOutDocument\" description=\"Discards a check out on a document in SharePoint. This does not check a new file into SharePoint. It only releases the lock on the document.\">" +
        "    <input name=\"Library\" description=\"The name of the library on the SharePoint server.\" />" +
        "    <input name=\"RemoteFile\" description=\"The name of the file being checked out.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
		"  </mirorel:info>  \t  " +
        "  <mirorel:check attr=_input.Library>" +
        "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.RemoteFile>" +
        "    <mirorel:set item=globalin attr=RemoteFile value=[_input.RemoteFile]/>" +
        "  </mirorel:check>" +
		"\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsDiscardCheckOutDocument\"/>" +
		"\t\t\t\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "        " +
		"    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // SOAP attachment download. The key matches the REST one, but it goes into the SOAP
      // dictionary, so each group resolves its own text. File is stored as globalin.localfile, and
      // the op is spsDownloadAttachment.
      files.O("DOWNLOADATTACHMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DownloadAttachment\" description=\"Download a document from the SharePoint list.\">" +
        "    <input name=\"File\" description=\"The path of the file to be saved.\" />" +
        "    <input name=\"RemoteFile\" description=\"The path of the file on the server. This can be the full URL or simply the file name. If you use the name of the file, the latest version will be downloaded.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
		"  </mirorel:info>   " +
        "  <mirorel:check attr=_input.File>" +
        "    <mirorel:set item=globalin attr=localfile value=[_input.File]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.RemoteFile>" +
        "    <mirorel:set item=globalin attr=RemoteFile value=[_input.RemoteFile]/>" +
        "  </mirorel:check>" +
        "  <mirorel:set attr=\"globalin.operationname\" value=\"spsDownloadAttachment\"/>" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // SOAP document download. File becomes localfile, Library and RemoteFile are copied, and the
      // op is spsDownloadDocument.
      files.O("DOWNLOADDOCUMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"DownloadDocument\" description=\"Download a document from the SharePoint library.\">" +
        "    <input name=\"File\" description=\"The path of the file to be saved.\" />" +
        "    <input name=\"Library\" description=\"The name of the library on the SharePoint server.\" />" +
        "    <input name=\"RemoteFile\" description=\"The path of the file on the server. This can be the full URL or simply the file name. If you use the name of the file, the latest version will be downloaded.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the operation was successful.\"/> " +
		"  </mirorel:info>   " +
        "  <mirorel:check attr=_input.File>" +
        "    <mirorel:set item=globalin attr=localfile value=[_input.File]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.Library>" +
        "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.RemoteFile>" +
        "    <mirorel:set item=globalin attr=RemoteFile value=[_input.RemoteFile]/>" +
        "  </mirorel:check>" +
		"\t\t<mirorel:set attr=\"globalin.operationname\" value=\"spsDownloadDocument\"/>" +
		"\t\t\t\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" input=globalin output=\"out\">" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "        " +
		"    <mirorel:push item=toout />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
      );


      // List update. List is required, and each other input names one list property to change.
      // Like DELETELIST, it sets the bare operationname and calls ExecuteOperation without an
      // input attribute, pushing toout.
      files.O("UPDATELIST.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title='UpdateList' desc='Updates a list on a SharePoint site.'>" +
        "    <input name=\"List\"                          desc=\"The name of the list on the SharePoint server.\" required=\"true\"/>" +
        "    <input name=\"AllowMultiResponses\"           desc=\"Set to True to allow multiple responses to the survey.\" />" +
        "    <input name=\"Description\"    \t            desc=\"A string that contains the description for the list.\" />" +
        "    <input name=\"Direction\"    \t            \tdesc=\"A string that contains LTR if the reading order is left-to-right, RTL if it is right-to-left, or None.\" />" +
        "    <input name=\"EnableAssignedToEmail\"    \t    desc=\"Set to True to enable assigned-to e-mail for the issues list.\" />" +
        "    <input name=\"EnableAttachments\"    \t        desc=\"Set to True to enable attachments to items in the list. Does not apply to document libraries.\" />" +
        "    <input name=\"EnableModeration\"    \t        desc=\"Set to True to enable Content Approval for the list.\" />" +
        "    <input name=\"EnableVersioning\"    \t        desc=\"Set to True to enable versioning for the list.\" />" +
        "    <input name=\"Hidden\"    \t                desc=\"Set to True to hide the list so that it does not appear on the Documents and Lists page, Quick Launch bar, Modify Site Content page, or Add Column page as an option for lookup fields.\" />" +
        "    <input name=\"MultipleDataList\"    \t        desc=\"Set to True to specify that the list in a Meeting Workspace site contains data for multiple meeting instances within the site.\" />" +
        "    <input name=\"Ordered\"    \t                desc=\"Set to True to specify that the option to allow users to reorder items in the list is available on the Edit View page for the list.\" />" +
        "    <input name=\"ShowUser\"    \t                desc=\"Set to True to specify that names of users are shown in the results of the survey.\" />" +
        "    <input name=\"Title\"    \t                    desc=\"A string that contains the title of the list.\" />" +
        "    <output name=\"Result\"        \t                desc=\"Boolean value indicating whether the operation was successful.\" />" +
        "  </mirorel:info>" +		
		"  <mirorel:set attr=\"operationname\" value=\"spsUpdateList\"/>" +
        "\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" out=\"toout\">" +
        "    <mirorel:push item=\"toout\" />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
        );


      // Column update, taking the same inputs as ADDLISTCOLUMN, with op spsUpdateListColumn.
      files.O("UPDATELISTCOLUMN.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title='UpdateListColumn' desc='Updates a column to the specified list.'>" +
        "    <input name=\"List\"                          \tdesc=\"The name of the list on the SharePoint server.\"                   required=\"true\"/>" +
        "    <input name=\"ColumnName\"                        desc=\"The name of the column to update.\"                   required=\"true\"/>" +
        "    <input name=\"DisplayName\"                       desc=\"The updated value of the display name.\"                   />" +
        "    <input name=\"DefaultValue\"                      desc=\"The updated default value of the specified column.\"                   />" +
        "    <input name=\"ColumnType\"                      \tdesc=\"The updated data type of the specified column.\"                   />" +
        "    <input name=\"MaxLength\"                      \tdesc=\"The updated maximum length of the specified column.\"                   />" +
        "    <input name=\"PrimaryKey\"                      \tdesc=\"Use this to make or not the exisitng column, primary key.\"                   />" +
        "    <input name=\"ReadOnly\"                      \tdesc=\"Use this to make or not the exisitng column, readonly.\"                   />" +
        "    <input name=\"Required\"                      \tdesc=\"Use this to make or not the exisitng column, required.\"                   />" +
        "    <output name=\"Result\"        \t                desc=\"Boolean value indicating whether the operation was successful.\" />" +
        "  </mirorel:info>" +
		"    <mirorel:set attr=\"operationname\" value=\"spsUpdateListColumn\"/>" +
        "\t" +
        "  <mirorel:call op=\"sharepointadoExecuteOperation\" output=\"toout\">" +
        "    <mirorel:push item=\"toout\" />" +
        "  </mirorel:call>" +
        "</mirorel:script>"
        );


      // Document upload through the dedicated sharepointadoUploadDocument op. File and FileContent
      // are copied with mirorel:if rather than check; per its description, FileContent wins when
      // both are given. Library is written to both Library and list. MetadataName# and
      // MetadataValue# are enumerated separately, each only when its #1 entry exists. A name and a
      // value are paired solely by index, so MetadataName#2 goes with MetadataValue#2, and the two
      // lists must be given in matching order.
      files.O("UPLOADDOCUMENT.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"UploadDocument\" description=\"Upload a document to the SharePoint library.\">" +
        "    <input name=\"File\" description=\"The path of the file to be added.\" />" +
        "    <input name=\"FileContent\" description=\"Base64 encoded content of the file to be added. If specified, the value of 'File' input will be ignored.\" />" +
        "    <input name=\"Library\" description=\"The name of the library on the SharePoint server.\" />" +
        "    <input name=\"Name\" description=\"The name assigned to the new file.\" />" +
        "    <input name=\"ReturnID\" desc=\"Boolean value indicating whether to return the ID and other metadata fields of the newly created record. An extra API request is needed to get this value.\" default=\"false\" />" +
        "    <input name=\"MetadataName#\" description=\"The name of a metadata field to be set for the document.\" />" +
        "    <input name=\"MetadataValue#\" description=\"The value of a metadata field to be set for the document.\" />" +
        "    <output name=\"Result\" desc=\"Boolean value indicating whether the stored procedure was successful.\"/>" +
        "    <output name=\"ID\"                  desc=\"The internal ID of the document.\"/>" +
        "    <output name=\"_dlc_DocId\"          desc=\"The document ID.\"/>" +
        "    <output name=\"_dlc_DocIdUrl\"       desc=\"The URL of the document ID.\"/> " +
        "    <output name=\"vti_author\"          desc=\"The creator of the document.\"/>" +
        "    <output name=\"vti_etag\"            desc=\"The e-tag of the document.\"/>" +
        "    <output name=\"FileRef\"             desc=\"The file reference of the document.\"/>" +
		"  </mirorel:info>    " +
        "  <mirorel:if attr=_input.File>" +
        "    <mirorel:set item=globalin attr=File value=[_input.File]/>" +
        "  </mirorel:if>  " +
        "  <mirorel:if attr=_input.FileContent>" +
        "    <mirorel:set item=globalin attr=FileContent value=[_input.FileContent]/>" +
        "  </mirorel:if>" +
        "  <mirorel:check attr=_input.Library>" +
        "    <mirorel:set item=globalin attr=Library value=[_input.Library]/>" +
        "    <mirorel:set item=globalin attr=list value=[_input.Library]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.Name>" +
        "    <mirorel:set item=globalin attr=Name value=[_input.Name]/>" +
        "  </mirorel:check>" +
        "  <mirorel:check attr=_input.ReturnID>" +
        "    <mirorel:set item=globalin attr=ReturnID value=[_input.ReturnID]/>" +
        "  </mirorel:check>  " +
		"  <mirorel:check attr=_input.MetadataName#1 >" +
		"    <mirorel:enum attr=_input.MetadataName>" +
		"      <mirorel:set item=globalin attr=MetadataName#[_index] value=[_value] />" +
		"    </mirorel:enum>" +
		"  </mirorel:check>  " +
		"  <mirorel:check attr=_input.MetadataValue#1 >" +
		"    <mirorel:enum attr=_input.MetadataValue>" +
		"      <mirorel:set item=globalin attr=MetadataValue#[_index] value=[_value] />" +
		"    </mirorel:enum>" +
		"  </mirorel:check>" +
		"\t<mirorel:set attr=\"globalin.operationname\" value=\"spsUploadDocument\"/>" +
		"\t" +
        "  <mirorel:call op=\"sharepointadoUploadDocument\" input=globalin output=\"out\">" +
        "    <mirorel:map from=\"out\" to=\"toout\" map=\"* = sps:*\" />" +
        "    " +
		"    <mirorel:push item=toout />" +
        "      </mirorel:call>" +
		"</mirorel:script>"
      );


      // SOAP copy of the licence-activation text, the same string as in the other two groups.
      files.O("SYS_ACTIVATELICENSE.MIROREL",
        "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
        "  <mirorel:info title=\"SYS_ACTIVATELICENSE\" description=\"\" other:ishidden=\"true\">" +
        "    <input name=\"ProductKey\"   required =\"true\"     desc=\"The product key to be activated.\"/>" +
        "    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>" +
        "  </mirorel:info>" +
        "  <mirorel:push op=\"coreInstallLicense\"/>" +
        "</mirorel:script>"
      );

      // SOAP copy of the metadata-cache text.
      files.O("SYS_CLEARMETADATACACHE.MIROREL",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"SYS_CLEARMETADATACACHE\" description=\"\" other:ishidden=\"true\">" +
       "    <input name=\"CacheType\" desc=\"The cache type.\" values=\"All,Tables,Views,TableColumns,Procedures,ProcedureParameters\" />" +
       "    <input name=\"Name\" desc=\"The table or procedure name.\"/>" +
       "  </mirorel:info>" +
       "  <mirorel:push op=\"coreClearMetadataCache\"/>" +
       "</mirorel:script>"
      );

      // SOAP copy of the trial-licence text.
      files.O("SYS_INSTALLTRIALLICENSE.MIROREL",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"SYS_INSTALLTRIALLICENSE\" description=\"\" other:ishidden=\"true\">" +
       "    <input name=\"Name\"         required =\"true\"     desc=\"The user name.\"/>" +
       "    <input name=\"Email\"        required =\"true\"     desc=\"The user email address.\"/>" +
       "    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>" +
       "  </mirorel:info>" +
       "  <mirorel:push op=\"coreInstallLicense\"/>" +
       "</mirorel:script>"
      );

      // SOAP copy of the extension-columns text.
      files.O("SYS_EXTENSIONCOLUMNS.RSD",
       "<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">" +
       "  <mirorel:info title=\"sys_extensionColumns\" description=\"A list of extension columns\" other:isinternal=\"true\">" +
       "    <attr name=\"NextPageToken\" xs:type=\"string\" columnsize=\"255\" description=\"The token of the next page data.\" other:extension=\"api_call\" />" +
       "  </mirorel:info>" +
       "</mirorel:script>"
      );


      // The SOAP dictionary is handed over last, after all of its entries, which ends the static
      // setup.
      catalogs.O("SOAP", files);
    }



    /// <summary>
    /// Looks a script up by name in this instance's group only; other groups are never searched. A
    /// null or empty name, or a key that ContainsKey rejects, returns null, so callers must handle
    /// null. HasScript is the boolean form of the same lookup.
    /// </summary>
    public
    string GetScript(string name) {
      // Stays null unless both the name check and the key check pass.
      string script = null;
      // Guards the ToUpperInvariant call below, which would throw on null, and also turns an empty
      // name into a plain null result.
      if (!string.IsNullOrEmpty(name)) {
        // The stored keys are upper-case literals, so upper-casing the request makes the lookup
        // case-insensitive. For example, "sys_data.rsd" becomes "SYS_DATA.RSD", the key written
        // for both the REST and SOAP SYS_DATA texts. This uses the invariant culture, while
        // ForCatalog upper-cases group names with the current culture.
        string key = name.ToUpperInvariant();
        // e is called only after ContainsKey has accepted the key.
        if (scripts.ContainsKey((object)key)) {
          script = scripts.e(key);
        }
      }
      // Either the stored text for the key, or null.
      return script;
    }


    /// <summary>
    /// True exactly when GetScript returns non-null, so it inherits the same upper-casing and the
    /// false result for a null or empty name. Calling HasScript and then GetScript performs the
    /// lookup twice.
    /// </summary>
    public
    bool HasScript(string name) {
      // Delegates to GetScript, so the two methods cannot disagree about which names exist.
      return GetScript(name) != null;
    }


    /// <summary>
    /// Returns the stored keys, so every name comes back in the upper-case form it was registered
    /// with, in whatever order the enumerator from b() yields.
    /// </summary>
    public
    string[] ListScriptNames() {
      // The enumerator comes from b() on the same dictionary whose q() sizes the array.
      KeyEnumerator keys = scripts.b();
      // The array length is taken from q() before the loop, and each loop pass fills one slot.
      string[] names = new string[scripts.q()];
      int index = 0;
      // The loop continues while Dn() returns true, writing each DS() result at index and then
      // advancing. Dn() must turn false by the time q() entries have been written, or the write
      // past the end throws IndexOutOfRangeException. Slots left unwritten stay null.
      while (keys.Dn()) {
        // Each DS() result is cast to string, matching the string keys the static constructor
        // stores.
        names[index++] = (string)keys.DS();
      }
      return names;
    }




    /// <summary>
    /// Shorthand for ForCatalog("SharePoint"). It yields the SHAREPOINT group, which holds the two
    /// licence texts, the cache-clearing text and the extension-columns text that were registered
    /// first.
    /// </summary>
    public
    static 
    SharePointCatalog GetSharePoint() {
      return ForCatalog("SharePoint");
    }

    /// <summary>
    /// Creates a new instance on every call, so callers never receive a shared instance. A group
    /// name that matches nothing still returns an instance, just one with an empty scripts
    /// dictionary. For example, "rest" becomes "REST" and matches, while "soap " with a trailing
    /// space does not.
    /// </summary>
    public
    static 
    SharePointCatalog ForCatalog(string name) {
      // The name must not be null, or ToUpper throws NullReferenceException before any lookup.
      // This upper-casing uses the current culture, unlike GetScript's invariant one.
      string key = name.ToUpper();
      // The private constructor leaves scripts as the empty dictionary from its initializer, which
      // is what an unmatched name ends up with.
      SharePointCatalog catalog = new SharePointCatalog();
      // When the group exists, it replaces the empty dictionary the instance was created with.
      if (catalogs.ContainsKey((object)key)) {
        catalog.scripts = catalogs.e(key);
      }
      // Never null, even for an unknown group name.
      return catalog;
    }
  }
}
