/*
 * Supplies Japanese versions of the provider's error messages. The constructor fills a table keyed
 * by the exact English text, and Localize looks a message up only when the Japanese locale is
 * requested. CreateException passes the shared Instance, the code and the message to
 * Localization.build to produce the exception.
 */
using System;

namespace GoogleCalendarProvider {
  /// <summary>
  /// Messages specific to GoogleCalendar.
  /// </summary>
  internal class ProviderErrors : Messages {
    /// <summary>
    /// Keys must match the English message character for character, including the final period; a
    /// message that differs gets no translation.
    /// </summary>
    private KeyedRows<String, String> lstMessages = null;

    /// <summary>
    /// Initialize messages static class.
    /// </summary>
    protected internal ProviderErrors() {
      lstMessages = new KeyedRows<String, String>();
      // A translation here applies only when the throwing code uses the identical English string,
      // such as "The Id must be specified." in CalendarUpdateCommand.
      lstMessages.Add("The Id and CalendarId must be specified.", "IdとCalendarIdを指定する必要があります。");
      lstMessages.Add("The CalendarId must be specified.", "CalendarIdを指定する必要があります。");
      lstMessages.Add("You must provide the OAuth access token. Refer to the help documentation to obtain the access token.", "OAuthアクセストークンを提供する必要があります。アクセストークンの取得方法については、ヘルプドキュメントを参照してください。");
      lstMessages.Add("Authentication failed. Reenter your credentials.", "認証に失敗しました。認証情報を再入力してください。");
      // The {0} placeholder appears in both texts, so the same arguments fit either language.
      lstMessages.Add("Authentication failed: {0}", "認証に失敗しました：{0}");
      lstMessages.Add("Internal error. _https1 must be initialized before calling EHttpRequest.", "内部エラー。EHttpRequestを呼び出す前に_https1を初期化する必要があります。");
      lstMessages.Add("The Id must be specified.", "Idを指定する必要があります。");
      lstMessages.Add("The EndDate or EndDateTime must be specified.", "EndDateまたはEndDateTimeを指定する必要があります。");
      lstMessages.Add("The StartDate or StartDateTime must be specified.", "StartDateまたはStartDateTimeを指定する必要があります。");
      lstMessages.Add("The Id, Destination, and CalendarId must be specified.", "Id、DestinationおよびCalendarIdを指定する必要があります。");
      lstMessages.Add("The summary must be specified.", "概要を指定する必要があります。");
      lstMessages.Add("The RemindersMethod and RemindersMinutes must be specified and must be equal.", "同値のRemindersMethodおよびRemindersMinutesを指定する必要があります。");
      lstMessages.Add("Only Email, Popup, or SMS are valid inputs for the RemindersMethod.", "Email、Popup、SMSのみがRemindersMethodのための有効な入力です。");
    }

    /// <summary>
    /// Returns the localized message when one exists.
    /// </summary>
    /// <param name="providedLocale">Provided locale.</param>
    /// <param name="baseMessage">Base message.</param>
    /// <returns/>
    public String Localize(String providedLocale, String baseMessage) {
      // Falls back to the English message for any other locale and when no non-empty translation
      // exists, so an unknown message under the Japanese locale is returned unchanged. A null
      // locale makes the Equals call throw.
      String matchMessage = baseMessage;
      if (providedLocale.Equals(Localization.JapaneseLocale)) {
        String mapString2 = this.lstMessages.getValue(baseMessage);
        if (!ConnectionStringUtil.isNullOrEmpty(mapString2)) {
          matchMessage = mapString2;
        }
      }
      return matchMessage;
    }

    /// <summary>
    /// Builds exception message which accounts for locale.
    /// </summary>
    /// <param name="sEx"/>
    /// <param name="sMsg"/>
    /// <param name="parms"/>
    public static KeywordException CreateException(String sEx, String sMsg, params Object[] parms) {
      // The code string, such as "500", is passed through unchanged together with any format
      // arguments in parms.
      return Localization.build(Instance, sEx, sMsg, parms);
    }

    /// <summary>
    /// Messages instance.
    /// </summary>
    public static ProviderErrors Instance = new ProviderErrors();
  }
}
