/*
 * Builds HTTP Digest Authorization header values from a server challenge and the request being
 * sent. SetCredentials and SetRequest store the user and the request. ParseChallenge then reads
 * realm, nonce, opaque, qop and algorithm and derives a client nonce. BuildAuthorizationHeader
 * counts the request and assembles the header, calling ComputeResponse for the response hash.
 * Reset clears only the challenge state, so credentials and request survive a new challenge, while
 * ResetAll also clears those.
 */
using System;

namespace GoogleSheets
{
    internal sealed class HttpDigestAuthenticator
    {
        public void Reset()
        {
            realm = "";
            qop = "";
            nonce = "";
            opaque = "";
            algorithm = "MD5";
            this.clientNonce = "";
            nonceCount = 0;
        }

        public void ResetAll()
        {
            Reset();

            userName = "";
            password = "";
            uri = "";
            method = "";
            body = new byte[0];
        }

        private string realm = "";
        private string qop = "";
        private string nonce = "";
        private string opaque = "";
        private string algorithm = "";
        private string clientNonce = "";
        private int nonceCount = 0;

        private string userName = "";
        private string password = "";
        private string uri = "";
        private string method = "";
        private byte[] body = new byte[0];

        public HttpDigestAuthenticator()
        {
            ResetAll();
        }

        public void SetCredentials(string user, string pass)
        {
            userName = user;
            password = pass;
        }

        public void SetRequest(string requestMethod, string requestUri, byte[] requestBody)
        {
            method = requestMethod;
            uri = requestUri;
            body = requestBody;

            // A null body is stored as an empty array, so ComputeResponse has bytes to hash when
            // qop is auth-int.
            if (body == null)
            {
                body = new byte[0];
            }
        }

        public void ParseChallenge(string challenge)
        {
            // Resetting first stops parameters missing from this challenge from keeping values
            // from an earlier one. It also empties the client nonce and sets the count to zero.
            Reset();

            qop = GetParameter(challenge, "qop");
            algorithm = GetParameter(challenge, "algorithm");

            if (algorithm.Length == 0)
            {
                algorithm = "MD5";
            }

            realm = GetParameter(challenge, "realm");
            nonce = GetParameter(challenge, "nonce");
            opaque = GetParameter(challenge, "opaque");

            // The qop value is passed to TextCodec.h with a comma, and the first option equal to
            // "auth" or "auth-int" is kept. If none matches, qop ends up empty, which turns off
            // nc, cnonce and qop in the response hash. For "auth-int,auth" the kept value is
            // "auth-int".
            if (qop.Length > 0)
            {
                string[] options = TextCodec.h(qop, ",", true);

                qop = "";
                for (int i = 0; i < options.Length; i++)
                {
                    if (options[i].Equals("auth") || options[i].Equals("auth-int"))
                    {
                        qop = options[i];
                        break;
                    }
                }
            }

            // A client nonce is made only when a qop was chosen. The challenge fields are joined
            // with BinaryUtil.F() and hashed with the MD5 hash type, and the nonce count starts
            // again from zero.
            if (qop.Length > 0 && !this.clientNonce.StartsWith("*"))
            {
                this.clientNonce = qop + algorithm + realm + nonce + opaque + BinaryUtil.F();
                this.clientNonce = HashHex(6, this.clientNonce);
                nonceCount = 0;
            }
        }

        public string ComputeResponse()
        {
            // For an algorithm not starting with "MD5", hashType stays -1 and ha1Source stays
            // empty, and both are passed on as they are.
            int hashType = -1;

            string cnonce = this.clientNonce;
            if (cnonce.StartsWith("*"))
            {
                cnonce = TextCodec.cu(cnonce, 1);
            }

            string ha1Source = "";
            if (algorithm.StartsWith("MD5"))
            {
                hashType = 6;

                // For user "u", realm "r" and password "p" this is "u:r:p". MD5-sess replaces it
                // with the hash of that text followed by ":nonce:cnonce".
                ha1Source = userName + ":" + realm + ":" + password;
                if (algorithm.Equals("MD5-sess"))
                {
                    ha1Source = HashHex(hashType, ha1Source) + ":" + nonce + ":" + cnonce;
                }
            }

            string ha2Source = method + ":" + uri;
            // When TextCodec.cx(qop, "auth-int") is true, the second part becomes "method:uri:"
            // followed by the hash of the request body; otherwise it is just "method:uri".
            if (TextCodec.cx(qop, "auth-int"))
            {
                ha2Source = ha2Source + ":" + HashHex(hashType, TextCodec.Ro(body));
            }

            // The text hashed last is hash(first part) ":" nonce ":". With a qop it continues with
            // nc ":" cnonce ":" qop ":", and it ends with hash(second part). nc uses the current
            // nonceCount.
            string response = nonce + ":";
            if (qop.Length > 0)
            {
                string count = TextCodec.Ro(TextCodec.g(8, TextCodec.t(nonceCount, 4)));
                response = response + count + ":" + cnonce + ":" + qop + ":";
            }
            response = response + HashHex(hashType, ha2Source);

            response = CombinedHash(hashType, HashHex(hashType, ha1Source), response);

            string result = response;

            return result;
        }

        public string BuildAuthorizationHeader()
        {
            // No header is built until credentials are set and a challenge has supplied a nonce.
            if (userName.Length == 0 || nonce.Length == 0)
            {
                return "";
            }

            StringBuilderWrapper header = new StringBuilderWrapper("Digest username=\"" + userName + "\"");
            header.JM(", realm=\"" + realm + "\"");

            if (qop.Length > 0)
            {
                header.JM(", qop=\"" + qop + "\"");
            }

            header.JM(", algorithm=\"" + algorithm + "\"");
            header.JM(", uri=\"" + uri + "\"");
            header.JM(", nonce=\"" + nonce + "\"");

            // The count goes up by one before ComputeResponse runs, so the nc sent and the nc
            // inside the response hash are the same value. Each header built raises it by one.
            byte[] count = TextCodec.g(8, TextCodec.t(nonceCount = nonceCount + 1, 4));
            header.JM(", nc=" + TextCodec.Ro(count));

            // A leading '*' is removed here just as in ComputeResponse, so the cnonce sent matches
            // the one that was hashed.
            string cnonce = this.clientNonce;
            if (cnonce.StartsWith("*"))
            {
                cnonce = TextCodec.cu(cnonce, 1);
            }

            header.JM(", cnonce=\"" + cnonce + "\"");
            header.JM(", response=\"" + ComputeResponse() + "\"");

            if (opaque.Length > 0)
            {
                header.JM(", opaque=\"" + opaque + "\"");
            }

            return header.O();
        }

        /// <summary>
        /// Finds the first occurrence of name followed by '=' and reads its value, quoted or not,
        /// returning "" when the name is absent. For realm="a,b", nonce="x" and name realm, the
        /// opening quote is skipped and quotes becomes 1. The comma inside the quotes is passed
        /// over, and the closing quote brings quotes back to 0. The next comma ends the value, and
        /// the quote before it is dropped, so start and end surround a,b.
        /// </summary>
        private static string GetParameter(string header, string name)
        {
            int start = 0;
            int end = -1;
            int quotes = 0;

            start = header.IndexOf(name + "=");
            if (start == -1)
            {
                return "";
            }

            start += name.Length + 1;
            if (header[start] == '"')
            {
                start += quotes = quotes + 1;
            }

            for (int i = start; i < header.Length && end == -1; i++)
            {
                switch (header[i])
                {
                    case ',':
                        if (quotes == 0)
                        {
                            end = i;
                        }
                        if (end > 0 && header[end - 1] == '"')
                        {
                            end--;
                        }
                        break;
                    case '"':
                        quotes--;
                        break;
                }
            }

            // With no closing comma, the value runs to the end of the header, without a trailing
            // quote.
            if (end == -1)
            {
                end = header.Length;
                if (end > 0 && header[end - 1] == '"')
                {
                    end--;
                }
            }

            return TextCodec.K(header, start, end);
        }


        /// <summary>
        /// Every hash in this class goes through here. The text goes through TextCodec.RK, then
        /// TextCodec.g with hashType, then TextCodec.g with 8, and the result is returned as
        /// TextCodec.Ro of those bytes.
        /// </summary>
        private static string HashHex(int hashType, string text)
        {
            byte[] data = TextCodec.RK(text);
            data = TextCodec.g(hashType, data);
            data = TextCodec.g(8, data);

            string result = TextCodec.Ro(data);
            return result;
        }

        private static string CombinedHash(int hashType, string first, string second)
        {
            string result = HashHex(hashType, first + ":" + second);
            return result;
        }
    }
}
