/*
 * Holds one shared catalog that maps English error texts to translated texts, and builds connector
 * exceptions from it. The constructor fills the table once. LocalizeMessage consults the table
 * only for the catalog's language. CreateException passes the shared Default catalog to
 * ErrorFactory.Create, along with a caller-supplied string, the default text and the format
 * arguments, and ErrorFactory.Create produces the exception that the commands throw.
 */
using System;
using System.Collections.Generic;

namespace Twitter.Connector {
    #pragma warning disable 109

    internal class ErrorMessages : MessageCatalogBase {
        /// <summary>
        /// Shared instance that CreateException passes to ErrorFactory.Create. As a static
        /// initializer it is built once, so the table below is filled a single time rather than for
        /// each error.
        /// </summary>
        public static ErrorMessages Default = new ErrorMessages();
        
        /// <summary>
        /// Keyed by the exact English default text, including any {0} placeholder, with the
        /// translated text as the value. A key matches only when the caller passes the identical
        /// unformatted template, so a change in wording at a throw site no longer finds its entry.
        /// </summary>
        private IndexTable<string, string> messages = null;

        /// <summary>
        /// Every entry is added up front. Each key must stay word-for-word equal to the English
        /// text passed at the throw sites, for example UserTimeline's "The user_id or screen_name
        /// must be specified.".
        /// </summary>
        protected internal ErrorMessages() {
            messages = new IndexTable<string, string>();
            this.messages.Add("Either a recipient_id or recipient_screen_name must be specified when sending a direct message.", "ãƒ€ã‚¤ãƒ¬ã‚¯ãƒˆãƒ¡ãƒƒã‚»ãƒ¼ã‚¸ã‚’é€�ä¿¡ã�™ã‚‹å\u00A0´å�ˆã�¯ã€�recipient_idã�¾ã�Ÿã�¯recipient_screen_nameã�®ã�„ã�šã‚Œã�‹ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("You must provide valid coordinates, IP address, query, or attributes.", "æœ‰åŠ¹ã�ªåº§æ¨™ã€�IPã‚¢ãƒ‰ãƒ¬ã‚¹ã€�ã‚¯ã‚¨ãƒªãƒ¼ã€�ã�¾ã�Ÿã�¯å±žæ€§ã‚’æ��ä¾›ã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("SearchTerms must be specified.", "SearchTermsã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("Either user/password or oauth access token/secret must be specified.", "ãƒ¦ãƒ¼ã‚¶ãƒ¼/ãƒ‘ã‚¹ãƒ¯ãƒ¼ãƒ‰ã�¾ã�Ÿã�¯OAuthã‚¢ã‚¯ã‚»ã‚¹ãƒˆãƒ¼ã‚¯ãƒ³/ã‚·ãƒ¼ã‚¯ãƒ¬ãƒƒãƒˆã�®ã�„ã�šã‚Œã�‹ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("The '{0}' attribute must be specified.", "'{0}'å±žæ€§ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("Either a screen name or user Id must be specified to call this operation with app-only authentication.", "ã�“ã�®æ“�ä½œã‚’èª�è¨¼ã�ªã�—ã�§å‘¼ã�³å‡ºã�™ã�«ã�¯ã€�ç”»é�¢å��ã�¾ã�Ÿã�¯ãƒ¦ãƒ¼ã‚¶ãƒ¼IDã�®ã�„ã�šã‚Œã�‹ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("You must use user authentication to interact with this table.", "ã�“ã�®ãƒ†ãƒ¼ãƒ–ãƒ«ã�¨å¯¾è©±ã�™ã‚‹ã�«ã�¯ã€�ãƒ¦ãƒ¼ã‚¶ãƒ¼èª�è¨¼ã‚’ä½¿ç”¨ã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("Could not authenticate to Twitter. Please enter your user credentials to authenticate.", "Twitterã�‹ã‚‰èª�è¨¼ã‚’å�—ã�‘ã‚‹ã�“ã�¨ã�Œã�§ã��ã�¾ã�›ã‚“ã�§ã�—ã�Ÿã€‚èª�è¨¼ã�™ã‚‹ãƒ¦ãƒ¼ã‚¶ãƒ¼è³‡æ\u00A0¼æƒ…å\u00A0±ã‚’å…¥åŠ›ã�—ã�¦ã��ã�\u00A0ã�•ã�„ã€‚");
            this.messages.Add("Could not authenticate to Twitter: {0}", "Twitterã�‹ã‚‰èª�è¨¼ã‚’å�—ã�‘ã‚‹ã�“ã�¨ã�Œã�§ã��ã�¾ã�›ã‚“ã�§ã�—ã�Ÿ: {0}");
            this.messages.Add("The user_id or screen_name must be specified.", "user_idã�¾ã�Ÿã�¯screen_nameã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("The OperationName must be specified.", "OperationNameã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("The OAuthClientId and OAuthClientSecret connection properties must be specified.", "OAuthClientIdã�¨OAuthClientSecretã�®æŽ¥ç¶šãƒ—ãƒ\u00ADãƒ‘ãƒ†ã‚£ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("Invalid AuthMode. Set AuthMode to 'Web' or 'App'.", "ç„¡åŠ¹ã�ªAuthModeã�§ã�™ã€‚AuthModeã‚’'Web'ã�¾ã�Ÿã�¯'App'ã�«è¨\u00ADå®šã�—ã�¦ã��ã�\u00A0ã�•ã�„ã€‚");
            this.messages.Add("Authentication is required in all requests to Twitter. Please set the OAuth connection properties.", "Twitterã�¸ã�®è¦�æ±‚ã�«ã�¯ã�™ã�¹ã�¦èª�è¨¼ã�Œå¿…è¦�ã�§ã�™ã€‚OAuthæŽ¥ç¶šãƒ—ãƒ\u00ADãƒ‘ãƒ†ã‚£ã‚’è¨\u00ADå®šã�—ã�¦ã��ã�\u00A0ã�•ã�„ã€‚");
            this.messages.Add("You must specify the SearchTerms, User, or List fields to retrieve Tweets with application-only authentication.", "Application-Onlyèª�è¨¼ã‚’ä½¿ç”¨ã�—ã�¦ãƒ„ã‚¤ãƒ¼ãƒˆã‚’å�–å¾—ã�™ã‚‹ã�«ã�¯ã€�SearchTermsã€�Userã€�ã�¾ã�Ÿã�¯Listãƒ•ã‚£ãƒ¼ãƒ«ãƒ‰ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");
            this.messages.Add("You must specify the Subscriber, Member, Owner, or ListId fields to retrieve Lists with application-only authentication.", "Application-Onlyèª�è¨¼ã‚’ä½¿ç”¨ã�—ã�¦ãƒªã‚¹ãƒˆã‚’å�–å¾—ã�™ã‚‹ã�«ã�¯ã€�Subscriberã€�Memberã€�Ownerã€�ã�¾ã�Ÿã�¯ListIdãƒ•ã‚£ãƒ¼ãƒ«ãƒ‰ã‚’æŒ‡å®šã�™ã‚‹å¿…è¦�ã�Œã�‚ã‚Šã�¾ã�™ã€‚");

        }
        /// <summary>
        /// Returns the translation only when lookUp equals ErrorFactory.CatalogLanguage and an entry exists;
        /// otherwise the default English text.
        /// </summary>
        public string LocalizeMessage(string lookUp, string defaultMessage) {
            // Starts from the English text, so every path that does not translate returns it
            // unchanged.
            string message = defaultMessage;
            // lookUp must be non-null because Equals is called on it directly. Any value other
            // than ErrorFactory.CatalogLanguage skips the table entirely.
            if (lookUp.Equals(ErrorFactory.CatalogLanguage)) {
                string translated = this.messages.Get(defaultMessage);
                // An empty translation counts as a missing one, so the English text is kept.
                // Example with the catalog language: "SearchTerms must be specified." returns its
                // stored entry, while "SearchTerms is required." has no key and comes back
                // unchanged.
                if (!StringHelper.IsNullOrEmpty(translated)) {
                    message = translated;
                }
            }
            return message;
        }
        /// <summary>
        /// str is passed as the first argument to ErrorFactory.Create along with the default message and
        /// format arguments.
        /// </summary>
        public static ConnectorException CreateException(string str, string defaultMessage, params object[] args) {
            // Always uses the shared Default catalog. Callers in these files pass either an
            // operation name such as "Status User Timeline" or a code string such as "500" as str.
            ConnectorException exception = ErrorFactory.Create(Default, str, defaultMessage, args);
            return exception;
        }
    }
    #pragma warning restore 109
}
