/*
 * Holds the settings and state of an OAuth exchange in private fields. Each field is read through
 * a parameterless method, and some are also written through a one-argument overload with the same
 * name. Most string setters replace null with a default so that their getters never return null,
 * while a later group of setters stores whatever it receives, null included. Many fields have a
 * reader but no writer in this class, so they keep their initial values. signature, digest, hash,
 * checksum, payload and request have no initializer and read as null.
 */
using System;
using System.Net;
using System.Text;
using System.IO;
using System.IO.Compression;
using System.Drawing;

namespace Twitter.Connector {
    internal class OAuthSettings {

        /// <summary>
        /// Starts empty and never becomes null, because the setter below replaces null with an
        /// empty string.
        /// </summary>
        private string consumerKey = "";

        /// <summary>
        /// Reads pendingOperation, which is declared further down. No member of this class assigns
        /// it, so this returns its empty initial value.
        /// </summary>
        public string PendingOperation() {
            string result = this.pendingOperation;
            return result;
        }

        private string consumerSecret = "";

        public string ConsumerKey() {
            string result = this.consumerKey;
            return result;
        }

        public void ConsumerKey(string value) {
            // flag is true for any non-null value, including an empty string, which is stored as
            // given; only null is swapped for "". The other coalescing setters in this class
            // repeat the same pattern.
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.consumerKey = value;
        }

        public string ConsumerSecret() {
            string result = this.consumerSecret;
            return result;
        }

        public void ConsumerSecret(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.consumerSecret = value;
        }

        /// <summary>
        /// Same null-to-empty rule as the consumer fields. An empty token is stored, not rejected.
        /// </summary>
        private string accessToken = "";

        public string AccessToken() {
            string result = this.accessToken;
            return result;
        }

        public void AccessToken(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.accessToken = value;
        }

        private string callbackUrl = "";

        public string CallbackUrl() {
            string result = this.callbackUrl;
            return result;
        }

        public void CallbackUrl(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.callbackUrl = value;
        }

        /// <summary>
        /// The initial value and the null fallback are both "1.0", so OAuthVersion(null) restores
        /// the default, whereas OAuthVersion("") stores an empty version.
        /// </summary>
        private string oauthVersion = "1.0";

        public string OAuthVersion() {
            string result = this.oauthVersion;
            return result;
        }

        public void OAuthVersion(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "1.0";
            }
            this.oauthVersion = value;
        }

        /// <summary>
        /// There is no setter in this class, so SignatureMethod always returns the empty
        /// initializer. The same holds for screenName, realm and header below.
        /// </summary>
        private string signatureMethod = "";

        public string SignatureMethod() {
            string result = this.signatureMethod;
            return result;
        }

        private string screenName = "";

        public string ScreenName() {
            string result = this.screenName;
            return result;
        }

        private string realm = "";

        public string Realm() {
            string result = this.realm;
            return result;
        }

        /// <summary>
        /// Nonce and timestamp both have coalescing setters, so an unset value reads back as an
        /// empty string rather than null.
        /// </summary>
        private string nonce = "";

        public string Nonce() {
            string result = this.nonce;
            return result;
        }

        public void Nonce(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.nonce = value;
        }

        private string timestamp = "";

        public string Timestamp() {
            string result = this.timestamp;
            return result;
        }

        public void Timestamp(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.timestamp = value;
        }

        private string header = "";

        public string Header() {
            string result = this.header;
            return result;
        }

        private string location = "";

        public string Location() {
            string result = this.location;
            return result;
        }

        public void Location(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.location = value;
        }

        private string callback = "";

        public string Callback() {
            string result = this.callback;
            return result;
        }

        public void Callback(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.callback = value;
        }

        private string source = "";

        public string Source() {
            string result = this.source;
            return result;
        }

        public void Source(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.source = value;
        }

        /// <summary>
        /// Nothing in this class sets isFinished, so IsFinished returns false.
        /// </summary>
        private bool isFinished = false;

        public bool IsFinished() {
            bool result = this.isFinished;
            return result;
        }

        /// <summary>
        /// Starts true. Its setter takes a bool, so there is no null case to handle.
        /// </summary>
        private bool isSecure = true;

        public bool IsSecure() {
            bool result = this.isSecure;
            return result;
        }

        public void IsSecure(bool value) {
            this.isSecure = value;
        }

        private string mode = "";

        public string Mode() {
            string result = this.mode;
            return result;
        }

        private string domain = "";

        public string Domain() {
            string result = this.domain;
            return result;
        }

        /// <summary>
        /// Starts as an empty bag and has no setter, so Headers never returns null. The getter
        /// returns the stored bag rather than creating one per call. Query, UserParams, TweetParams
        /// and MediaParams follow the same rule.
        /// </summary>
        private ItemBag headers = new ItemBag();

        public ItemBag Headers() {
            ItemBag result = this.headers;
            return result;
        }

        private ItemBag query = new ItemBag();

        public ItemBag Query() {
            ItemBag result = this.query;
            return result;
        }

        private string host = "";

        public string Host() {
            string result = this.host;
            return result;
        }

        private string path = "";

        public string Path() {
            string result = this.path;
            return result;
        }

        /// <summary>
        /// attempts and retryCount below have readers only and stay at 0.
        /// </summary>
        private int attempts = 0;

        public int Attempts() {
            int result = this.attempts;
            return result;
        }

        private string body = "";

        public string Body() {
            string result = this.body;
            return result;
        }

        private string identifier = "";

        public string Identifier() {
            string result = this.identifier;
            return result;
        }

        private string tag = "";

        public string Tag() {
            string result = this.tag;
            return result;
        }

        private string label = "";

        public string Label() {
            string result = this.label;
            return result;
        }

        /// <summary>
        /// 3600 seconds is one hour. There is no setter here, so ExpirySeconds always returns this
        /// value.
        /// </summary>
        private int expirySeconds = 3600;

        public int ExpirySeconds() {
            int result = this.expirySeconds;
            return result;
        }

        private int retryCount = 0;

        public int RetryCount() {
            int result = this.retryCount;
            return result;
        }

        /// <summary>
        /// lastError, lastResponse and status use the coalescing setter, so each reads as "" until
        /// set and never as null.
        /// </summary>
        private string lastError = "";

        public string LastError() {
            string result = this.lastError;
            return result;
        }

        public void LastError(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.lastError = value;
        }

        private string lastResponse = "";

        public string LastResponse() {
            string result = this.lastResponse;
            return result;
        }

        public void LastResponse(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.lastResponse = value;
        }

        private string status = "";

        public string Status() {
            string result = this.status;
            return result;
        }

        public void Status(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.status = value;
        }

        private string comment = "";

        public void Comment(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.comment = value;
        }

        private ItemBag extraParameters = new ItemBag();

        public ItemBag ExtraParameters() {
            ItemBag result = this.extraParameters;
            return result;
        }

        /// <summary>
        /// Unlike the other bags, this one can be replaced. Null is turned into a fresh empty bag,
        /// so ExtraParameters never returns null.
        /// </summary>
        public void ExtraParameters(ItemBag value) {
            bool flag = !(value == null);
            if (!flag) {
                value = new ItemBag();
            }
            this.extraParameters = value;
        }

        private ItemBag userParams = new ItemBag();

        public ItemBag UserParams() {
            ItemBag result = this.userParams;
            return result;
        }

        private ItemBag tweetParams = new ItemBag();

        public ItemBag TweetParams() {
            ItemBag result = this.tweetParams;
            return result;
        }

        /// <summary>
        /// Fixed at "assertion", and useAssertion below is fixed at false; neither has a setter in
        /// this class.
        /// </summary>
        private string authAssertion = "assertion";

        public string AuthAssertion() {
            string result = this.authAssertion;
            return result;
        }

        private bool useAssertion = false;

        public bool UseAssertion() {
            bool result = this.useAssertion;
            return result;
        }

        private ItemBag mediaParams = new ItemBag();

        public ItemBag MediaParams() {
            ItemBag result = this.mediaParams;
            return result;
        }

        private string message = "";

        public string Message() {
            string result = this.message;
            return result;
        }

        public void Message(string value) {
            bool flag = !(value == null);
            if (!flag) {
                value = "";
            }
            this.message = value;
        }

        /// <summary>
        /// Has a default text, but its setter stores the value as given, so SuccessMessage(null)
        /// makes the getter return null. FailureMessage behaves the same way.
        /// </summary>
        private string successMessage = "OAuth Authorization Successful!";

        public string SuccessMessage() {
            string result = this.successMessage;
            return result;
        }

        public void SuccessMessage(string value) {
            this.successMessage = value;
        }

        private string failureMessage = "OAuth Authorization Failed!";

        public string FailureMessage() {
            string result = this.failureMessage;
            return result;
        }

        public void FailureMessage(string value) {
            this.failureMessage = value;
        }

        private string prefix = "";

        public string Prefix() {
            string result = this.prefix;
            return result;
        }

        private string suffix = "";

        public string Suffix() {
            string result = this.suffix;
            return result;
        }

        /// <summary>
        /// Stores null unchanged, unlike the coalescing setters. prefix has no setter and stays
        /// empty.
        /// </summary>
        public void Suffix(string value) {
            this.suffix = value;
        }

        private string format = "";

        public string Format() {
            string result = this.format;
            return result;
        }

        private string encoding = "";

        public string Encoding() {
            string result = this.encoding;
            return result;
        }

        /// <summary>
        /// The response code starts at -1. Only a setter exists, and it accepts any int.
        /// </summary>
        private int responseCode = -1;

        public void ResponseCode(int value) {
            this.responseCode = value;
        }

        private bool isValid = false;

        public bool IsValid() {
            bool result = this.isValid;
            return result;
        }

        private string pendingOperation = "";

        /// <summary>
        /// 120 seconds, that is two minutes, returned by TimeoutSeconds with no way to change it in
        /// this class.
        /// </summary>
        private int timeoutSeconds = 120;

        public int TimeoutSeconds() {
            int result = this.timeoutSeconds;
            return result;
        }

        private string scheme = "";

        public string Scheme() {
            string result = this.scheme;
            return result;
        }

        /// <summary>
        /// This setter and every later string setter store the argument directly: Scheme,
        /// Authority, Audience, RedirectUri, Issuer, Subject, Resource, Action, Target, Language,
        /// Region, Locale, Environment and Context. A null argument therefore makes the matching
        /// getter return null, although each of these fields starts as an empty string.
        /// </summary>
        public void Scheme(string value) {
            this.scheme = value;
        }

        private string authority = "";

        public string Authority() {
            string result = this.authority;
            return result;
        }

        public void Authority(string value) {
            this.authority = value;
        }

        private string audience = "";

        public string Audience() {
            string result = this.audience;
            return result;
        }

        public void Audience(string value) {
            this.audience = value;
        }

        private string redirectUri = "";

        public string RedirectUri() {
            string result = this.redirectUri;
            return result;
        }

        public void RedirectUri(string value) {
            this.redirectUri = value;
        }

        private string issuer = "";

        public string Issuer() {
            string result = this.issuer;
            return result;
        }

        public void Issuer(string value) {
            this.issuer = value;
        }

        private string subject = "";

        public string Subject() {
            string result = this.subject;
            return result;
        }

        public void Subject(string value) {
            this.subject = value;
        }

        /// <summary>
        /// signature has no initializer and nothing here assigns it, so this returns null rather
        /// than an empty string. Digest, Hash and Checksum likewise read null, and callers must
        /// allow for that.
        /// </summary>
        public string Signature() {
            string result = this.signature;
            return result;
        }

        public string Digest() {
            string result = this.digest;
            return result;
        }

        public string Hash() {
            string result = this.hash;
            return result;
        }

        private string checksum;

        private string signature;

        private string digest;

        private string hash;

        private string resource = "";

        public string Resource() {
            string result = this.resource;
            return result;
        }

        public void Resource(string value) {
            this.resource = value;
        }

        private string action = "";

        public string Action() {
            string result = this.action;
            return result;
        }

        public void Action(string value) {
            this.action = value;
        }

        private string target = "";

        public string Target() {
            string result = this.target;
            return result;
        }

        public void Target(string value) {
            this.target = value;
        }

        private string language = "";

        public string Language() {
            string result = this.language;
            return result;
        }

        public void Language(string value) {
            this.language = value;
        }

        private string region = "";

        public string Region() {
            string result = this.region;
            return result;
        }

        public void Region(string value) {
            this.region = value;
        }

        private string locale = "";

        public string Locale() {
            string result = this.locale;
            return result;
        }

        public void Locale(string value) {
            this.locale = value;
        }

        private string environment = "";

        public string Environment() {
            string result = this.environment;
            return result;
        }

        public void Environment(string value) {
            this.environment = value;
        }

        private string context = "";

        public string Context() {
            string result = this.context;
            return result;
        }

        public void Context(string value) {
            this.context = value;
        }

        /// <summary>
        /// No initializer and no setter, so Payload returns null. The request field below behaves
        /// the same way.
        /// </summary>
        private byte[] payload;

        public byte[] Payload() {
            byte[] result = this.payload;
            return result;
        }

        public string Checksum() {
            string result = this.checksum;
            return result;
        }

        private IOperationContext request;

        public IOperationContext Request() {
            IOperationContext result = this.request;
            return result;
        }

    }
}
