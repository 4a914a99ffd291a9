/*
 * Holds a table of error texts and exposes it through one shared instance. Each entry pairs an
 * English message with a second text. Commands call CreateError to build the CompileException they
 * throw, and FormatMessage to format a message; both hand the shared Instance to Localizer
 * together with the key and the format arguments. Localize does the per-text lookup. It consults
 * the table only when the requested language equals Localizer.C. For any other language, or when
 * the lookup gives null or an empty string, it returns the English text unchanged. The constructor
 * fills the table and no code here changes it afterwards.
 */
using System;

namespace ODataProvider {
  class ErrorMessages : LocalizableBase {
    /// <summary>
    /// Starts as null and is assigned in the constructor, so every instance has a table before
    /// Localize can run.
    /// </summary>
    private StringDictionary<string,string> translations = null;
    /// <summary>
    /// Created when the type is initialised, so the table used by FormatMessage and CreateError is
    /// built once, on first use of the class.
    /// </summary>
    public static   ErrorMessages Instance = new ErrorMessages();
    protected internal ErrorMessages() {
      translations = new StringDictionary<string,string>();
      // Each call passes the English message first and its counterpart second. The English text,
      // including any {0} or {1} placeholders, is what callers pass as the message or key.
      translations.O("URL is null or empty.","URL が null または空です。");
      translations.O("The new attachment URL could not be retrieved: {0}","新しい添付ファイルのURLが取得できませんでした: {0}");
      translations.O("The local filename is invalid.","指定されたローカルファイル名が無効です。");
      translations.O("Your parameter names and values must contain the same number of entries.","パラメータ名のエントリ数はパラメータ値のエントリ数と同じでなければなりません。");
      translations.O("This operation is not supported in the GAE platform.","この操作はGAEプラットフォームでサポートされていません。");
      translations.O("Invalid URL: {0}","無効なURL: {0}");
      translations.O("The remote file must be specified.","リモートファイルを指定する必要があります!");
      translations.O("The user, password, or site URL cannot be empty.","ユーザー、パスワード、またはWebサイトのURLを空にすることはできません。");
      translations.O("The site URL cannot be empty.","WebサイトのURLを空にすることはできません。");
      translations.O("Each MetadataName must have a corresponding MetadataValue.","各MetadataNameに対応するMetadataValueを指定する必要があります。");
      translations.O("To perform Single Sign On, you must use the NTLM or NEGOTIATE Auth Scheme.","NTLMとNEGOTIATE認証方式でシングルなサインオンのみを使用することができます。");
      translations.O("You must either set a password, provide an auth cookie, or enable SSO to connect to SharePoint.","SharePointに接続するには、パスワードの設定、認証クッキーの設定、SSOの有効化のいずれかを行う必要があります。");
      translations.O("You must either set an auth cookie or specify a username and password to connect to SharePoint Online.","SharePointオンラインに接続するには、認証クッキーを設定するか、またはユーザー名とパスワードを指定する必要があります。");
      translations.O("You must specify the Location connection string property or specify the Schema Directory where the schema file will be written.","Location接続文字列プロパティを指定するか、またはスキーマファイルが書き込まれるSchemaDirectoryを指定する必要があります。");
      translations.O("The list must be specified.","リストを指定する必要があります。");
      translations.O("Specify the {0} to delete data from {1}.","{1}からデータを削除するためには、{0}を指定します。");
      translations.O("The list in which the item is to be inserted must be specified.","項目が挿入されるリストを指定する必要があります。");
      translations.O("Specify the {0} column  to update data in the {1} table.","{1}テーブルにデータを更新するためには、{0}列を指定します。");
      translations.O("Invalid Id.","無効なID。");
      translations.O("A taxonomy field with the name {0} could not be located.","{0}という分類法フィールドが見つかりませんでした。");
      translations.O("Unsupported operator in filter criteria: [{0}]","フィルタ基準にサポートされていない演算子があります: [{0}]");
      translations.O("There may be additional results to return that were missed by the query. Specify a higher page size to get all results.","クエリによって返さない結果があるかもしれません。すべての結果を取得するためには、より大きなページサイズを指定してください。");
      // From this entry on, the second text is also English: either identical to the key or
      // differing only in wording. The text Localize returns therefore stays English for these
      // keys.
      translations.O("The request to SharePoint Online could not be authenticated. {0}","The request to SharePoint Online could not be authenticated. {0}");
      translations.O("The authentication cookie could not be retrieved from SharePoint Online.","The authentication cookie could not be retrieved from SharePoint Online. {0}");
      translations.O("The table name is required","The table name is required");
      translations.O("The File connection property is required","The File connection property is required");
      translations.O("The connection Id does not exist.","The connection Id does not exist.");
      translations.O("The URL is required","The URL is required");
      translations.O("Connection set property error, Property: {0} , Value: {1}","Connection set property error, Property: {0} , Value: {1}");
      translations.O("Connection set property failed.","Connection set property failed.");
      translations.O("The XML could not be parsed: {0}","The XML could not be parsed: {0}");
      translations.O("Retrieving SharePoint host name failed.","Retrieving SharePoint host name is failed.");
      translations.O("Retrieving SharePoint realm failed.","Retrieving SharePoint realm is failed.");
      translations.O("The {0} column is not found.","The {0} column is not found.");
      translations.O("The {0} query is invalid. Error: {1}","The {0} query is invalid. Error: {1}");
      translations.O("The value in set clause could not be evaluated.","The value in set clause could not be evaluated.");
      translations.O("The column in set clause MUST be the general column.","The column in set clause MUST be the general column.");
      translations.O("The statement is not an UPDATE statement.","The statement is not the update statement.");
      translations.O("The '{0}' table is not supported in REST API.","The '{0}' table is not supported in REST API.");
      translations.O("The batch operation is not supported for the '{0}' table.","The batch operation does not support for the '{0}' table.");
    }
    public static   string FormatMessage(string key,params object[]properties){
      return Localizer.r((LocalizableBase)Instance,key,properties);
    } // FormatMessage
    /// <summary>
    /// Callers throw the result directly, as in throw ErrorMessages.CreateError(...). The code
    /// argument is a category string such as "SharePointException" or "500", and message is the
    /// English text.
    /// </summary>
    public static   CompileException CreateError(string code,string message,params object[]properties){
      return Localizer.H((LocalizableBase)Instance,code,message,properties);
    } // CreateError
    /// <summary>
    /// Returns langSel unless language equals Localizer.C and the table yields a non-empty string
    /// for it. Example: with language equal to Localizer.C and langSel "Invalid Id.", the table's
    /// second text is returned; with any other language, "Invalid Id." itself comes back. language
    /// must not be null, because Equals is called on it.
    /// </summary>
    public   string Localize(string language,string langSel){
      string result=langSel;
      if (language.Equals(Localizer.C)) {
        string translated=translations.e(langSel);
        // A null or empty lookup result falls back to the English text instead of blanking the
        // message.
        if (!StringHelper.IsNullOrEmpty(translated)) {
          result=translated;
        }
      }
      return result;
    } // Localize
  } // ErrorMessages
} // ODataProvider
