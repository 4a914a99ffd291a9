/*
 * Holds a table of English error messages paired with Japanese text, and one shared instance that
 * picks the message text for a language code. The constructor fills the table once, when the
 * static Instance field is first initialized. LocalizeMessage then chooses between the English
 * text and its table value. CreateException passes that shared instance, a message key and format
 * arguments to Localization.U, and callers throw the result. The English keys are the same
 * literals the operations pass to CreateException, such as the required-input message, so both
 * texts have to stay identical.
 */
using System;
using System.IO.Compression;
using System.Management;
using System.Net.Sockets;
using System.Net.Security;
using System.Windows;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Linq;
using EvdeFen.Sql;
using System.Data.CData.Facebook;
#pragma warning disable 109, 114, 219, 162, 628
namespace FacebookConnector {
  class MessageLocalizer : BaseMessages {
  	/// <summary>
  	/// Starts null and is filled only by the constructor. Each entry pairs an English message,
  	/// including its {0}/{1} placeholders, with Japanese text that keeps the same placeholders, so
  	/// the same format arguments fit either text.
  	/// </summary>
  	private SqlParserCache<string,string> translations = null;
  	
  	/// <summary>
  	/// Each construction fills a new table with the same fixed pairs; CreateException always passes
  	/// the static Instance rather than building another.
  	/// </summary>
  	protected internal MessageLocalizer() {
  		translations = new SqlParserCache<string,string>();
        translations.k("Unable to process JSON response: conversion from byte to string failed.","JSON応答を処理できません。バイトから文字列への変換に失敗しました。");
        translations.k("Invalid response.","無効な応答です。");
        translations.k("Error parsing response data.","応答データの解析でエラーがありました。");
        translations.k("The distance could not be converted into an int.","距離を整数に変換できませんでした。");
        translations.k("The input {0} is required for this operation.","この操作には入力{0}が必要です。");
        translations.k("Error attempting to delete Id {0}. {1}","ID{0}の削除でエラーがありました。{1}");
        translations.k("Error attempting to unlike the target {0}. {1}","ターゲット{0}のいいね！の取り消しでエラーがありました。{1}");
        translations.k("To retrieve an insights, you must specify the target, insight name, and period.","インサイトを取得するには、IDまたはURLが必要です。または、URLの生成が可能なターゲット、インサイト名、または期間を指定できます。");
        translations.k("An invalid insert was attempted. Make sure that at least one writable field is specified in the insert.","無効な挿入が試行されました。少なくとも1つの書き込み可能なフィールドが挿入に指定されていることを確認してください。");
        translations.k("Unable to understand privacy_type {0}. Enter OPEN, CLOSED, or SECRET.","privacy_type{0}を解釈できません。OPEN、CLOSED、またはSECRETを入力してください。");
        translations.k("Error attempting to like the Id {0}. {1}","ID{0}のいいね！でエラーがありました。{1}");
        translations.k("Either a link or a message must be specified when inserting a Post.","投稿の挿入時には、リンクまたはメッセージのいずれかを指定する必要があります。");
        translations.k("Error attempting to update the event Id {0}. {1}","イベントID{0}の更新でエラーがありました。{1}");
        translations.k("You must be using your own Facebook App to create and retrieve App Insights. Specify the OAuthClientId and OAuthClientSecret connection properties.","アプリインサイトを作成および取得するには、独自のFacebookアプリを使用する必要があります。OAuthClientIdおよびOAuthClientSecret接続プロパティを指定してください。");
        translations.k("The OAuth Access Token must be specified to perform this operation.","この操作を実行するには、OAuthアクセストークンを指定する必要があります。");
        translations.k("You must specify the Location connection string property to indicate where the schema file will be saved.","Location接続文字列プロパティを指定して、スキーマファイルの保存場所を示す必要があります。");
        translations.k("Unable to authenticate as {0}. It is not authorized for use by the current account or Facebook app.","{0}として認証できません。現在のアカウントまたはFacebookアプリでの使用は承認されていません。");
        translations.k("A target must be specified to perform this operation.","この操作を実行するには、ターゲットを指定する必要があります。");
        translations.k("Either an Id or a target must be specified to retrieve {0}.","{0}を取得するには、IDまたはターゲットのいずれかを指定する必要があります。");
        translations.k("Either a target must be specified or an access token must be set in the connection string to retrieve {0}.","{0}を取得するには、ターゲットを指定するか、接続文字列でアクセストークンを指定する必要があります。");
        translations.k("Either an Id must be specified or an access token must be set in the connection string to retrieve {0}.","{0}を取得するには、IDまたはSearchTermsを指定するか、接続文字列でアクセストークンを指定する必要があります。");
        translations.k("Either an Id, or Target must be specified or an access token must be set in the connection string to retrieve {0}.","{0}を取得するには、ID、Target、またはSearchTermsを指定するか、接続文字列でアクセストークンを指定する必要があります。");
        translations.k("Either an Id or a target must be specified to retrieve Insights.","インサイトを取得するには、IDまたはターゲットのいずれかを指定する必要があります。");
        translations.k("Could not authenticate to Facebook: {0}.","Facebookに対して認証できませんでした：{0}。");
        translations.k("Could not authenticate to Facebook. Refer to the help documentation for instructions on authenticating to Facebook.","Facebookに対して認証できませんでした。Facebookに対する認証方法については、ヘルプドキュメントを参照してください。");

  	}
  	
  	/// <summary>
  	/// Starts from the English text b and swaps in the value of translations.H(b) only when a
  	/// equals Localization.apu and that value is non-empty. A null or empty result, or any other
  	/// value of a, leaves b as it is. a must not be null, because a.Equals is called on it.
  	/// </summary>
  	public string LocalizeMessage(string a, string b) {
  		
      	string msg = b;
      	if ( a.Equals(Localization.apu) ){
      		string msg2 = translations.H(b);
      		if ( !Strings.IsNullOrEmpty(msg2)){
      			msg = msg2;
      		}
      	}
      	return msg;
    }
    
	/// <summary>
	/// Does not throw: it returns what Localization.U builds from the shared Instance, the error
	/// key a, the English message b and the format arguments c. Callers throw it themselves, as in
	/// throw MessageLocalizer.CreateException(...).
	/// </summary>
	public static FilterException CreateException(string a,string b,params object[] c) {
		FilterException e = Localization.U(Instance,a,b,c);
	    return e;
	}  

  	/// <summary>
  	/// C# initializes this static field before its first read, so the translation table is filled
  	/// before CreateException hands Instance on.
  	/// </summary>
  	public static MessageLocalizer Instance = new MessageLocalizer();

  }
} 
#pragma warning restore 109, 114, 219, 162, 628
