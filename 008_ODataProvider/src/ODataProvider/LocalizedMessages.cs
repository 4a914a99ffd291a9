/*
 * Supplies Japanese text for a fixed set of English error messages and builds localized errors
 * from them. The constructor fills a lookup keyed by the exact English wording, including its {0}
 * and {1} placeholders. Translate returns the Japanese entry only when the requested language
 * equals Localizer.C and a non-empty entry exists; otherwise it returns the message unchanged.
 * CreateError hands the shared Instance to Localizer.H, which reaches Translate through the
 * LocalizableBase member.
 */
using System;
using System.Data.Common;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Permissions;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Transactions;
using System.Windows.Forms;

namespace ODataProvider {
internal class LocalizedMessages : LocalizableBase {
  /// <summary>
  /// CreateError always passes this instance, so the table is built once.
  /// </summary>
  public static LocalizedMessages Instance = new LocalizedMessages();

  private StringDictionary<String, String> messages = null;

  protected internal LocalizedMessages() {
    messages = new StringDictionary<String, String>();
    // Keys must match the English message character for character, punctuation and placeholders
    // included, because Translate looks them up by exact text. A message worded even slightly
    // differently comes back untranslated.
    messages.O("Invalid parameter. Use the syntax paramname=value.", "無効なパラメーターです。構文paramname=valueを使用してください。");
    messages.O("An error occurred while reading the metadata. There is a mismatch in the number of ReferentialConstraint properties for the table.", "メタデータの読み取り中にエラーが発生しました。テーブルのReferentialConstraintプロパティの数に不一致があります。");
    messages.O("Unable to find the table {0}.", "テーブル{0}が見つかりません。");
    messages.O("The Complex Type is invalid.", "複合型は無効です。");
    messages.O("The type {0} is not a recognized type. Available types are listed on http://docs.oasis-open.org/odata/odata/v4.0/errata02/os/complete/part3-csdl/odata-v4.0-errata02-os-part3-csdl-complete.html#_Toc406397943", "型{0}は、認められた型ではありません。使用できる型は、http://msdn.microsoft.com/en-us/library/gg309461.aspxにリストされています。");
    messages.O("Unable to determine the name of the temporary table used to perform the bulk operation.", "一括操作の実行に使用する一時テーブルの名前を特定できません。");
    messages.O("Unable to find a table that matches {0}.", "{0}と一致するテーブルが見つかりません。");
    messages.O("The Id specified in the NavigateFromUrl was invalid. This value must match the Id of an entity in the OData source.", "NavigateFromUrlに指定されたIDは無効でした。この値は、ODataソースにあるエンティティのIDと一致している必要があります。");
    messages.O("Unable to find a relationship between the {0} table and the supplied data URL. Select data from a related table or remove the data URL from the connection.", "{0}テーブルと提供されたデータURLとの関係が見つかりません。関連するテーブルからデータを選択するか、接続からデータURLを削除してください。");
    messages.O("{0} cannot be joined to {1}. There is no navigation property in the OData structure that navigates from {0} to {1}.", "{0}を{1}に結合できません。{0}から{1}に移動するOData構造体にNavigationプロパティがありません。");
    messages.O("Unable to perform the requested join. There are too many child tables of {0} with a one-to-many relationship.", "要求された結合を実行できません。1対多の関係を持つ{0}の子テーブルが多すぎます。");
    messages.O("The function {0} has too many inputs. Input a maximum of {1} inputs.", "関数{0}の入力が多すぎます。入力は最大{1}個です。");
    messages.O("The function {0} is not a recognized OData function.", "関数{0}は、認められたOData関数ではありません。");
    messages.O("The format of the name '{0}' is incorrect. Column references in join queries should be of the form [Schema].(Table|Alias).ColumnName.", "名前'{0}'の形式が正しくありません。Joinクエリーの列参照は、[Schema].(Table|Alias).ColumnNameの形式でなければなりません。");
    messages.O("Unrecognized response from the server.", "サーバーから認識できない応答がありました。");
    messages.O("The server did not return any tables.", "サーバーはテーブルを返しませんでした。");
    messages.O("The OAuthRequestTokenURL must be specified when using OAuth version 1.0.", "OAuthバージョン1.0を使用する場合は、OAuthRequestTokenURLを指定する必要があります。");
    messages.O("The OAuthAccessTokenURL must be specified.", "OAuthAccessTokenURLを指定する必要があります。");
    messages.O("The OAuthClientId and OAuthClientSecret values must be specified.", "OAuthClientIdとOAuthClientSecretの値を指定する必要があります。");
  }

  public String Translate(String language, String message) {
    String result = message;
    // Any other language skips the lookup and gets the English text back. A null language throws
    // here, because Equals is called on it.
    if (language.Equals(Localizer.C)) {
      String translated = messages.e(message);
      // A missing or empty entry falls back to the original. For example, 'Unable to find the
      // table {0}.' yields its Japanese entry, but a message not added above is returned as is.
      if (!StringHelper.IsNullOrEmpty(translated)) {
        result = translated;
      }
    }
    return result;
  }

  /// <summary>
  /// The LocalizableBase member forwards to Translate, passing the key as the message.
  /// </summary>
  string LocalizableBase.Localize(string language, string key) { return Translate(language, key); }

  public static CompileException CreateError(String code, String message, params System.Object[] args) {
    // Passes the shared Instance together with code, message and args to Localizer.H, and returns
    // the CompileException it builds.
    return Localizer.H(Instance, code, message, args);
  }
}
}
