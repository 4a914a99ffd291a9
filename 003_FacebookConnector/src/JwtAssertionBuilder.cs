/*
 * Builds a signed JWT assertion from OAuthSettings. The static Build entry creates a builder bound
 * to the settings and calls CreateAssertion. CreateAssertion checks the certificate store
 * settings, then builds the JSON header and claims with OpenObject, AppendField and CloseObject
 * and passes each through StringHelper.TB. It signs the dot-joined pair through SignData. Only the
 * RS256 algorithm yields a token, made of three dot-separated parts: header, claims and signature.
 */
using System;

namespace FacebookConnector {

    internal class JwtAssertionBuilder {
        private OAuthSettings settings;

        private JwtAssertionBuilder(OAuthSettings settings) {
            this.settings = settings;
        }

        public static string Build(OAuthSettings settings) {
            JwtAssertionBuilder builder = new JwtAssertionBuilder(settings);

            string assertion = builder.CreateAssertion();

            return assertion;
        }
        
        /// <summary>
        /// The data goes through StringHelper.Tf into a JwtSigner that holds a SigningKey built
        /// from the given store type, store name, password and certificate subject; the byte array
        /// from p() is returned as the raw signature.
        /// </summary>
        private byte[] SignData(string data, int storeType, string storeName, string storePassword, string certSubject) {

            byte[] signature = null;

            JwtSigner signer = new JwtSigner(null, new Object());
            signer.h(2);
            signer.X(new SigningKey(storeType, storeName, storePassword, certSubject));
            signer.D(StringHelper.Tf(data));
            signer.s();

            signature = signer.p();

            return signature;
        }
		
        /// <summary>
        /// Produces an object such as {"typ":"JWT","alg":"RS256"}; an algorithm for which
        /// StringHelper.Df is true is skipped by AppendField, leaving only typ.
        /// </summary>
        private string BuildHeader() {
            StringAppender builder = new StringAppender();

            this.OpenObject(builder);
            this.AppendField(builder, "typ", "JWT");
            this.AppendField(builder, "alg", settings.JwtSignatureAlgorithm());
            CloseObject(builder);

            string header = builder.ToString();

            return header;
        }
		
        private string BuildClaims() {
            StringAppender builder = new StringAppender();

            this.OpenObject(builder);

            int validityTime = settings.JwtValidityTime();

            System.DateTime unixStartTime = new System.DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc);
            System.DateTime startDateTime = System.DateTime.Now.ToUniversalTime();
            
            // Whole seconds since the Unix epoch, with the cast dropping any fraction. With a
            // validity of 3600 and currentTicks of 1000, iat is 1000 and exp is 4600.
            long currentTicks = (long)startDateTime.Subtract(unixStartTime).TotalSeconds;

            // Issuer, scope and audience are required; this check runs after the clock is read but
            // before any claim is appended.
            if(StringHelper.Df(settings.JwtIssuer()) || StringHelper.Df(settings.JwtScope()) || StringHelper.Df(settings.JwtAudience())) {
                throw OAuthMessages.CreateException("OAuthException", "The OAuth JWT Issuer, OAuth JWT Scope, OAuth JWT Audience properties must be specified.");
            }

            this.AppendField(builder, "iss", settings.JwtIssuer());     // JWT Issuer
            this.AppendField(builder, "scope", settings.JwtScope());   // JWT Scope
            this.AppendField(builder, "aud", settings.JwtAudience());     // JWT Audience

            this.AppendField(builder, "iat", currentTicks);                   // JWT issued at, seconds since epoch as number
            this.AppendField(builder, "exp", currentTicks + validityTime);    // JWT expiry, seconds since epoch as number

            if(!(StringHelper.Df(settings.JwtSubject()))) { // JWT Subject is optional
                this.AppendField(builder, "sub", settings.JwtSubject());     // JWT Subject
            }

            CloseObject(builder);

            string claims = builder.ToString();

            return claims;
        }

        private void OpenObject(StringAppender builder) {
            builder.Append("{");
        }
        
        /// <summary>
        /// Writes one "name":value pair followed by a comma, which CloseObject later handles after
        /// the last field. Strings are quoted and other values, such as the long timestamps, are
        /// written bare; both pass through StringHelper.DX. Null values and strings for which
        /// StringHelper.Df is true are skipped entirely, so optional fields are left out rather
        /// than written empty.
        /// </summary>
        private void AppendField(StringAppender builder, string name, object value) {

            if (value == null || (value is string && StringHelper.Df(value.ToString()))) { // skip empty values
                return;
            }
            
            builder.Append("\"" + name + "\":");

            if (value is string) {
                builder.Append("\"");
            }
            
            builder.Append(StringHelper.DX(value.ToString(), false));

            if (value is string) {
                builder.Append("\"");
            }

            builder.Append(",");
        }
        
        /// <summary>
        /// Finishes the object in place: a comma found at position D() - 1 is handed to V, and a
        /// closing brace is added unless one is already there, so a bare "{" becomes "{}".
        /// BuildHeader and BuildClaims ignore the returned text and read the builder themselves.
        /// </summary>
        private string CloseObject(StringAppender builder) {
            if (StringOps.CharAt(builder, builder.D() - 1).Equals(",")) {
                builder.V(builder.D() - 1, builder.D());
            }
            
            if (!StringOps.CharAt(builder, builder.D() - 1).Equals("}")) {
                builder.Append("}");
            }

            string json = builder.ToString();

            return json;
        }
		
        private string CreateAssertion() {
            int storeType = settings.JwtCertStoreType();
            string storeName = settings.JwtCertStore();
            string storeStoragePassword = settings.JwtCertStorePassword();
            string certSubject = settings.JwtCertSubject();
            string signatureAlg = settings.JwtSignatureAlgorithm();

            // A store type of zero, the settings default, fails this check just like a negative
            // one.
            if(StringHelper.Df(storeName) || StringHelper.Df(storeStoragePassword) || StringHelper.Df(certSubject) || storeType <= 0) {
                throw OAuthMessages.CreateException("OAuthException", "The OAuth JWT Store Path, OAuth JWT Store Password, OAuth JWT Scope properties must be specified.");
            }

            string encodedJwtHeader = StringHelper.TB(this.BuildHeader());
            string encodedJwtClaimSet = StringHelper.TB(this.BuildClaims());
            
            // Any algorithm other than exactly "RS256" throws here, after the header and claims
            // are built, so errors in the claim settings are reported first.
            if(!(StringHelper.Df(signatureAlg)) && signatureAlg.Equals("RS256")) {
                string encodedSignature = StringHelper.TQ(this.SignData(encodedJwtHeader + "." + encodedJwtClaimSet, storeType, storeName, storeStoragePassword, certSubject));
                return encodedJwtHeader + "." + encodedJwtClaimSet + "." + encodedSignature;
                
            } else {
                throw OAuthMessages.CreateException("OAuthException", "Unknown JWT signature algorithm.");
            }
        }
    }
}
