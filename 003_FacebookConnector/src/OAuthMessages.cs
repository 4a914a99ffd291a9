/*
 * Supplies Japanese translations for OAuth error texts and builds localized messages and
 * exceptions through ResourceLocale. A single shared Instance is created when the type is
 * initialized, and its constructor fills a dictionary keyed by the exact English text. Localize
 * looks texts up in that dictionary. Format and CreateException pass Instance, the message and the
 * arguments to ResourceLocale.X and ResourceLocale.s.
 */
using System;
using System.Resources;

namespace FacebookConnector {

    internal class OAuthMessages : ErrorResources {
        /// <summary>
        /// Keys must match, character for character, the English text passed to CreateException,
        /// such as the JWT messages thrown by JwtAssertionBuilder. The last entry maps to its own
        /// English text, so it reads the same in either language.
        /// </summary>
        protected internal OAuthMessages() {
            translations = new ConnectionDictionary<string, string>();
            translations.o("Timeout. Please try again.", "タイムアウトしました。再度試してください。");
            translations.o("The verifier property must be set before calling this method.", "このメソッドを呼び出す前にVerifierプロパティを設定する必要があります。");
            translations.o("Unknown signature method.", "不明な署名方法。");
            translations.o("Cryptographic packages not available, unable to compute HMAC.", "暗号パッケージは利用不可能です。HMACを計算できません。。");
            translations.o("oauth signature must be specified.", "oauth_signatureを指定する必要があります。");
            translations.o("Unable to set the oauth signature.", "oauth_signatureを設定できません。");
            translations.o("No access token URL specified.", "アクセストークンURLは指定されていません。");
            translations.o("No client Id specified in ClientId property.", "ClientIdプロパティにクライアントIDは指定されていません。");
            translations.o("No client secret specified in ClientSecret property.", "ClientSecretプロパティにクライアントコードは指定されていません。");
            translations.o("Invalid authorization grant type.", "無効な承認許可タイプ。");
            translations.o("RefreshToken is required to refresh the access token.", "アクセストークンを更新するにはRefreshTokenが必要です。");
            translations.o("No request token URL specified.", "リクエストトークンURLは指定されていません。");
            translations.o("No authorization URL specified.", "承認URLは指定されていません。");
            translations.o("No token specified in Token property.", "Tokenプロパティにトークンは指定されていません。");
            translations.o("Invalid URL.", "無効なURL。");
            translations.o("Invalid CallbackURL '{0}'. Protocol scheme must be specified.", "無効なCallbackURL '{0}'。プロトコルスキームを指定する必要があります。");
            translations.o("Unknown JWT signature algorithm.", "不明なJWT署名アルゴリズム。");
            translations.o("The OAuth JWT Issuer, OAuth JWT Scope, OAuth JWT Audience properties must be specified.", "OAuth JWT Issuer、OAuth JWT Scope、OAuth JWT Audienceプロパティを指定する必要があります。");
            translations.o("The OAuth JWT Store Path, OAuth JWT Store Password, OAuth JWT Scope properties must be specified.", "OAuth JWT Store Path、OAuth JWT Store Password、OAuth JWT Scopeプロパティを指定する必要があります。");
            translations.o("Invalid URL.", "無効なURL。");
            translations.o("The RSA-SHA1 oauth signature must be specified.", "RSA-SHA1 oauth_signatureを指定する必要があります。");
            translations.o("Unable to set the oauth signature.", "OAuth署名を設定できません。");
            translations.o("No AuthorizationCode specified.", "No AuthorizationCode specified.");
        }
        
        private ConnectionDictionary<string, string> translations = null;

        /// <summary>
        /// Translates only when the language equals ResourceLocale.S and a translation exists; any
        /// other language, or a text with no entry, gives back the input. A null language throws,
        /// because Equals is called on it.
        /// </summary>
        public string Localize(string language, string text) {
            string result = text;
            if (language.Equals(ResourceLocale.S))
            {
                string translated = translations.t(text);
                if (translated != null)
                {
                    result = translated;
                }
            }

            return result;
        }

        public static string Format(string message, params object[] args) {
            string result = ResourceLocale.X(Instance, message, args);
            return result;
        }

        /// <summary>
        /// Returns the DateException built by ResourceLocale.s instead of throwing it, so callers
        /// write throw OAuthMessages.CreateException(...).
        /// </summary>
        public static DateException CreateException(string code, string message, params object[] args) {
            DateException exception = ResourceLocale.s(Instance, code, message, args);
            return exception;
        }

        /// <summary>
        /// Built during type initialization, so the dictionary is filled before Format,
        /// CreateException or Localize can use it.
        /// </summary>
        public static OAuthMessages Instance = new OAuthMessages();
    }
}
