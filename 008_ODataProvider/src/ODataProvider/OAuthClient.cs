/*
 * Runs OAuth 1.0 and 2.0 client flows: it keeps client credentials and tokens, builds OAuth 1.0
 * signature base strings and signatures, formats authorization headers, query strings and
 * authorization URLs, and posts token requests. All flows share one list of TokenPair entries in
 * parameters. AddParameter and SetParameter fill it before a request, and BuildOAuthHeader,
 * BuildAuthorizationUrl and RequestAccessToken read its enabled entries. ParseResponse then clears
 * the list, refills it with entries created with false as the third argument, and copies any token
 * and token secret it finds into AccessToken and TokenSecret. Credentials, version, grant type and
 * callback must therefore be set before a request method is called.
 */
using System;


namespace ODataProvider {
/// <summary>
/// Holds the state of one OAuth conversation, so values added by one call, such as oauth_verifier
/// or redirect_uri, stay in parameters for later calls until a response is parsed.
/// </summary>
internal class OAuthClient
{

    /// <summary>
    /// Used only by ParseResponse, for response bodies whose trimmed text starts with "{".
    /// </summary>
    private ContentCursor jsonCursor;

    /// <summary>
    /// Used only by ParseResponse, for response bodies whose trimmed text starts with "&lt;".
    /// </summary>
    private MetadataReader xmlReader;

    private string callbackUrl;
    private string clientId;

    private string clientSecret;
    private string pendingHeader;

    /// <summary>
    /// Code of the OAuth 1.0 signature method; SignatureMethodName maps 0 to HMAC-SHA1, 1 to
    /// RSA-SHA1, 2 to PLAINTEXT and 3 to HMAC-SHA256.
    /// </summary>
    private int signatureMethod = 0;

    /// <summary>
    /// Set by SetCredentialsInHeader; in the JWT grant of RequestAccessToken a true value adds
    /// client_id and client_secret to the parameter list, which becomes the request body.
    /// </summary>
    private bool sendClientCredentials;
    /// <summary>
    /// Name of the parameter that carries assertionValue in the JWT bearer grant.
    /// </summary>
    private string assertionName;
    private string accessToken;

    /// <summary>
    /// 1 selects the OAuth 1.0 paths, 2 the OAuth 2.0 paths; Encode also chooses its helper by this
    /// value.
    /// </summary>
    private int oauthVersion = 1;
    private string tokenSecret;
    private string assertionValue;
    private bool useJwtGrant = false;
    /// <summary>
    /// Ordered TokenPair entries. Entries added here are looked up as enabled; entries parsed from
    /// a response are created with false and are skipped by every builder that only emits enabled
    /// entries.
    /// </summary>
    private EventQueue parameters = new EventQueue();
    /// <summary>
    /// 0 gives the "OAuth " header form with quoted values and commas; 1 gives name=value pairs
    /// joined by '&amp;' for use in a query string.
    /// </summary>
    private int authorizationMode = 0;
    /// <summary>
    /// Grant code set by SetGrantType: 0 code, 1 password, 2 implicit, 3 client, 4 refresh, 5
    /// web_server.
    /// </summary>
    private int grantType = 0;
    private byte[] rsaKey;
    private string pendingSignatureName;
    private string pendingSignatureKey;
    private string pendingSignatureValue;
    /// <summary>
    /// Passed to the certificate store as its alias in the RSA branch, with "*" used when empty.
    /// </summary>
    private string signedParameterNames;
    /// <summary>
    /// Built from the constructor arguments; stays null when the arguments are null, in which case
    /// the setting writers do nothing and CreateRequest returns null.
    /// </summary>
    private BuilderState settings;
    /// <summary>
    /// AppendAuthentication emits a Bearer value only while this is 0.
    /// </summary>
    private int tokenType = 0;
    /// <summary>
    /// Used as the token request body and, when contentType is form-urlencoded, merged into the
    /// OAuth 1.0 signature base.
    /// </summary>
    private string postBody;
    private string contentType;
    private string lastResponse;
    private string lastRequestBody;
    /// <summary>
    /// Creates the response parsers, copies settings from the arguments when present, and then
    /// resets every credential and mode field to its default through ResetState.
    /// </summary>
    public OAuthClient(CommandArguments arguments)
    {
        jsonCursor = new ContentCursor();
        xmlReader = new MetadataReader();
        bool noArguments = arguments == null;
        if (!noArguments)
        {
            settings = arguments.CreateItem();
            StringHelper.jL(arguments.GetVariables(), settings, false);
        }
        ResetState();
    }
    /// <summary>
    /// Writes are dropped without error when the client was built without arguments.
    /// </summary>
    public void SetSetting(string name, string value)
    {
        bool noSettings = settings == null;
        if (!noSettings)
        {
            settings.PutValue(name, value);
        }
    }
    public string ClientId()
    {
        return this.clientId;
    }

    public void ClientId(string value)
    {
        this.clientId = value;
    }

    public string ClientSecret()
    {
        return clientSecret;
    }

    public void ClientSecret(string value)
    {
        clientSecret = value;
    }

    public EventQueue GetParameters()
    {
        return this.parameters;
    }

    public int GetParameterCount()
    {
        return this.parameters.F();
    }

    public string GetParameterName(int index)
    {
        return ((TokenPair)this.parameters.vS(index)).GetToken();
    }

    public string GetParameterValue(int index)
    {
        return ((TokenPair)this.parameters.vS(index)).GetSecret();
    }

    public string LastResponse()
    {
        return lastResponse;
    }

    public string LastRequestBody()
    {
        return lastRequestBody;
    }

    /// <summary>
    /// Called by BuildOAuthHeader, so an unknown code stored through SignatureMethod makes every
    /// OAuth 1.0 header build throw a ClientException before any signing happens.
    /// </summary>
    public string SignatureMethodName()
    {
        string result;
        switch (signatureMethod)
        {
                case 0:
                {
                    result = "HMAC-SHA1";
                    break;
                }

                case 3:
                {
                    result = "HMAC-SHA256";
                    break;
                }

                case 1:
                {
                    result = "RSA-SHA1";
                    break;
                }

                case 2:
                {
                    result = "PLAINTEXT";
                    break;
                }

                default:
                {
                    throw new ClientException(OAuthMessages.FormatMessage("Unknown signature method.", new object[0]));
                }

            }

        return result;
    }

    /// <summary>
    /// No range check here; a value outside 0 to 3 only fails later when SignatureMethodName is
    /// called.
    /// </summary>
    public void SignatureMethod(int method)
    {
        signatureMethod = method;
    }

    public byte[] RsaKey()
    {
        return rsaKey;
    }

    public void RsaKey(byte[] value)
    {
        rsaKey = value;
    }

    public string PendingSignatureName()
    {
        return pendingSignatureName;
    }

    public void PendingSignatureName(string value)
    {
        pendingSignatureName = value;
    }

    public string PendingSignatureKey()
    {
        return pendingSignatureKey;
    }

    public void PendingSignatureKey(string value)
    {
        pendingSignatureKey = value;
    }

    public string PendingSignatureValue()
    {
        return pendingSignatureValue;
    }

    public void PendingSignatureValue(string value)
    {
        pendingSignatureValue = value;
    }

    public string SignedParameterNames()
    {
        return signedParameterNames;
    }

    public void SignedParameterNames(string value)
    {
        signedParameterNames = value;
    }

    public string AccessToken()
    {
        return accessToken;
    }

    public void AccessToken(string value)
    {
        accessToken = value;
    }

    public string TokenSecret()
    {
        return tokenSecret;
    }

    public void TokenSecret(string value)
    {
        tokenSecret = value;
    }

    /// <summary>
    /// Every stored value other than 1 is reported as "2.0".
    /// </summary>
    public string OAuthVersion()
    {
        string result = oauthVersion == 1 ? "1.0" : "2.0";
        return result;
    }

    public void OAuthVersion(string version)
    {
        // Only the first character matters: "1.0a" gives 1, while "2.0", "3" or "" give 2. A null
        // version throws because StartsWith is called on it.
        oauthVersion = version.StartsWith("1") ? 1 : 2;
    }

    public void UseJwtGrant(bool value)
    {
        useJwtGrant = value;
    }

    public void AssertionValue(string value)
    {
        assertionValue = value;
    }

    public void CallbackUrl(string url)
    {
        this.callbackUrl = url;
    }

    /// <summary>
    /// Matching is case-insensitive because the name is lowered first; a name outside the six known
    /// ones leaves grantType unchanged, and a null name throws on ToLower.
    /// </summary>
    public void SetGrantType(string grantName)
    {
        grantName = grantName.ToLower();
        bool skip = !grantName.Equals("code");
        if (!skip)
        {
            grantType = 0;
        }
        else
        {
            skip = !grantName.Equals("implicit");
            if (!skip)
            {
                grantType = 2;
            }
            else
            {
                skip = !grantName.Equals("password");
                if (!skip)
                {
                    grantType = 1;
                }
                else
                {
                    skip = !grantName.Equals("client");
                    if (!skip)
                    {
                        grantType = 3;
                    }
                    else
                    {
                        skip = !grantName.Equals("refresh");
                        if (!skip)
                        {
                            grantType = 4;
                        }
                        else
                        {
                            skip = !grantName.Equals("web_server");
                            if (!skip)
                            {
                                grantType = 5;
                            }
                        }
                    }
                }
            }
        }
    }

    public void SetPendingHeader(string value)
    {
        pendingHeader = value;
    }

    /// <summary>
    /// Any exception from storing the setting is swallowed, so a rejected log path is silently
    /// ignored.
    /// </summary>
    public void SetLogFile(string path)
    {
        bool noSettings = settings == null;
        if (!noSettings)
        {
            try
            {
                settings.PutValue("logfile", path);
            }
            catch (System.Exception )
            {
            }

        }
    }

    public void SetVerbosity(string verbosity)
    {
        bool noSettings = settings == null;
        if (!noSettings)
        {
            try
            {
                settings.PutValue("verbosity", verbosity);
            }
            catch (System.Exception )
            {
            }

        }
    }

    public void SetHideRequestFromLog(bool hide)
    {
        bool noSettings = settings == null;
        if (!noSettings)
        {
            try
            {
                // The flag is stored as the text "true" or "false", since settings hold string
                // values.
                settings.PutValue("hiderequestfromlogfile", hide ? "true" : "false");
            }
            catch (System.Exception )
            {
            }

        }
    }

    /// <summary>
    /// Seconds since 1970-01-01 UTC; the cast to long drops the fractional part, so 12.9 seconds
    /// becomes 12.
    /// </summary>
    public long GetUnixTimestamp()
    {
        return (long)(System.DateTime.UtcNow - new System.DateTime(1970, 1, 1)).TotalSeconds;
    }

    /// <summary>
    /// Returns the signature base string, not a URL; the RSA branch of BuildOAuthHeader passes it
    /// to the certificate store.
    /// </summary>
    public string BuildRequestUrl(string method, string url)
    {
        return this.BuildSignatureBase(method, url);
    }

    /// <summary>
    /// Fields not assigned here, such as postBody, contentType, rsaKey, the pending signature
    /// values and useJwtGrant, keep whatever they held before.
    /// </summary>
    private void ResetState()
    {
        this.callbackUrl = "";
        this.clientId = "";
        clientSecret = "";
        this.parameters.Clear();
        signatureMethod = 0;
        accessToken = "";
        tokenSecret = "";
        oauthVersion = 1;
        authorizationMode = 0;
        grantType = 0;
        tokenType = 0;
    }

    /// <summary>
    /// Lowers only the searched name and compares it exactly with GetToken, so a stored name
    /// containing capitals never matches. An entry must also have IsEnabled equal to enabled.
    /// Returns the first matching index, or -1 when none matches.
    /// </summary>
    private int FindParameter(string name, bool enabled)
    {
        name = name.ToLower();
        int index = 0;
        while (index < this.parameters.F())
        {
            TokenPair parameter = (TokenPair)this.parameters.vS(index);
            bool mismatch = parameter.IsEnabled() != enabled || !parameter.GetToken().Equals(name);
            if (!mismatch)
            {
                return index;
            }

            index++;
        }

        return -1;
    }

    /// <summary>
    /// First value wins: the call is a no-op when an enabled entry with this name exists or when
    /// value is null or empty. SetParameter is the way to overwrite.
    /// </summary>
    private void AddParameter(string name, string value)
    {
        bool skip = FindParameter(name, true) >= 0 || StringHelper.IsNullOrEmpty(value);
        if (!skip)
        {
            this.parameters.Add((object)new TokenPair(name, value));
        }
    }

    /// <summary>
    /// Bubble-style pass that compares adjacent "name=value" strings from the end of the list down
    /// to outer. Names are compared first by ordinal order, and values decide only when names are
    /// equal; for example "a=2" and "a=1" compare by "2" versus "1". An entry without '=' compares
    /// with an empty value and is passed to h with "=" appended.
    /// </summary>
    private void SortParameters(EventQueue list)
    {
        int count = list.F();
        int outer = 0;
        while (outer < count)
        {
            int inner = count - 1;
            while (inner > outer)
            {
                string first = (string)list.vS(inner - 1);
                string second = (string)list.vS(inner);
                int firstEquals = first.IndexOf('=');
                string firstName;
                string firstValue;
                bool skip = firstEquals != -1;
                if (!skip)
                {
                    firstName = first;
                    firstValue = "";
                }
                else
                {
                    firstName = TextHelper.Substring(first, 0, firstEquals);
                    firstValue = TextHelper.Substring(first, firstEquals + 1);
                }

                int secondEquals = second.IndexOf('=');
                string secondName;
                string secondValue;
                skip = secondEquals != -1;
                if (!skip)
                {
                    secondName = second;
                    secondValue = "";
                }
                else
                {
                    secondName = TextHelper.Substring(second, 0, secondEquals);
                    secondValue = TextHelper.Substring(second, secondEquals + 1);
                }

                skip = !(firstEquals == -1);
                if (!skip)
                {
                    list.h(first + "=", inner - 1);
                }

                skip = !(secondEquals == -1);
                if (!skip)
                {
                    list.h(second + "=", inner);
                }

                skip = firstName.Equals(secondName);
                if (!skip)
                {
                    bool greater = System.String.Compare(firstName, secondName, System.StringComparison.Ordinal) > 0;
                    skip = !greater;
                    if (!skip)
                    {
                        list.h(second, inner - 1);
                        list.h(first, inner);
                    }
                }
                else
                {
                    bool greater = System.String.Compare(firstValue, secondValue, System.StringComparison.Ordinal) > 0;
                    skip = !greater;
                    if (!skip)
                    {
                        list.h(second, inner - 1);
                        list.h(first, inner);
                    }
                }

                inner--;
            }

            outer++;
        }
    }

    /// <summary>
    /// Each element of the array returned for text and separator is appended to target in order; a
    /// null array leaves target untouched.
    /// </summary>
    private void SplitInto(string text, string separator, EventQueue target)
    {
        string[] parts = StringHelper.sZ(text, separator);
        bool skip = parts == null;
        if (!skip)
        {
            int index = 0;
            while (index < parts.Length)
            {
                target.Add((object)parts[index]);
                index++;
            }
        }
    }

    /// <summary>
    /// Builds the OAuth 1.0 base string: the upper-cased method, '&amp;', the encoded scheme, host
    /// and path, '&amp;', then the encoded, sorted parameter string. A URL without a scheme or with
    /// a scheme other than http or https, or with an empty host, throws an OAuthException.
    /// </summary>
    private string BuildSignatureBase(string method, string url)
    {
        CamlStringBuilder builder = new CamlStringBuilder();
        builder.vQ(method.ToUpper());
        builder.vQ('&');
        int index = url.IndexOf("://");
        bool skip = index >= 0;
        // With no "://" the URL is treated as http; index is set to 4 so that adding 3 below lands
        // just past the inserted "://", the same spot as for a URL that had one.
        if (!skip)
        {
            url = "http://" + url;
            index = 4;
        }

        index = index + 3;
        string scheme = TextHelper.Substring(url, 0, index).ToLower();
        skip = scheme.Equals("http://") || scheme.Equals("https://");
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "Invalid URL.", new object[0]);
        }

        builder.vQ(Encode(scheme, oauthVersion));
        url = TextHelper.Substring(url, index);
        // The host ends at the first '/', else at the first '?', else at the end of the text, so
        // "h:8080?x=1" gives host "h:8080".
        index = url.IndexOf('/');
        skip = index >= 0;
        if (!skip)
        {
            index = url.IndexOf('?');
        }

        skip = index >= 0;
        if (!skip)
        {
            index = url.Length;
        }

        string host = TextHelper.Substring(url, 0, index).ToLower();
        skip = host.Length > 0;
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "Invalid URL.", new object[0]);
        }

        url = index < url.Length ? TextHelper.Substring(url, index) : "";
        // A default port is dropped: "h:80" with http and "h:443" with https both become "h",
        // while "h:8080" is kept. A colon at position 0, or none at all, skips this check.
        index = host.IndexOf(':');
        skip = index <= 0;
        if (!skip)
        {
            skip = (!scheme.Equals("http://") || !TextHelper.Substring(host, index + 1).Equals("80")) && (!scheme.Equals("https://") || !TextHelper.Substring(host, index + 1).Equals("443"));
            if (!skip)
            {
                host = TextHelper.Substring(host, 0, index);
            }
        }

        builder.vQ(Encode(host, oauthVersion));
        string query = "";
        // The rest of the URL is split at '?': "/a/b?x=1" appends the encoded path "/a/b" and
        // keeps "x=1" as the query; an empty rest appends no path at all.
        skip = url.Length <= 0;
        if (!skip)
        {
            index = url.IndexOf('?');
            skip = index >= 0;
            if (!skip)
            {
                builder.vQ(Encode(url, oauthVersion));
            }
            else
            {
                builder.vQ(Encode(TextHelper.Substring(url, 0, index), oauthVersion));
                query = TextHelper.Substring(url, index + 1);
            }
        }

        builder.vQ('&');
        EventQueue pairs = new EventQueue();
        int position = 0;
        while (position < this.parameters.F())
        {
            TokenPair parameter = (TokenPair)this.parameters.vS(position);
            // Disabled entries, which come from parsed responses, and "realm" are kept out of the
            // signed set.
            skip = !parameter.IsEnabled() || parameter.GetToken().Equals("realm");
            if (!skip)
            {
                pairs.Add((object)(Encode(parameter.GetToken(), oauthVersion) + "=" + Encode(parameter.GetSecret(), oauthVersion)));
            }

            position++;
        }

        // The body is signed only when both it and the content type are set and the type equals
        // application/x-www-form-urlencoded, ignoring case; it is joined to the query with '&'.
        skip = StringHelper.IsNullOrEmpty(postBody) || StringHelper.IsNullOrEmpty(this.contentType);
        if (!skip)
        {
            skip = !this.contentType.ToLower().Equals("application/x-www-form-urlencoded");
            if (!skip)
            {
                skip = query.Length <= 0;
                if (!skip)
                {
                    query = query + "&";
                }

                query = query + postBody;
            }
        }

        skip = query.Length <= 0;
        if (!skip)
        {
            // Query and body fields are added as they appear in the text, not passed through
            // Encode as the stored parameters are; a field with no '=' becomes "name=".
            EventQueue fields = new EventQueue();
            SplitInto(query, "&", fields);
            EventQueue parts = new EventQueue();
            position = 0;
            while (position < fields.F())
            {
                parts.Clear();
                SplitInto((string)fields.vS(position), "=", parts);
                bool hasName = parts.F() >= 1;
                if (hasName)
                {
                    pairs.Add((object)((string)parts.vS(0) + "=" + (parts.F() < 2 ? "" : (string)parts.vS(1))));
                }

                position++;
            }
        }

        // With no pairs at all the base string ends with the second '&' and nothing after it.
        skip = pairs.F() > 0;
        if (!skip)
        {
            return builder.ToString();
        }

        CamlStringBuilder normalized = new CamlStringBuilder();
        SortParameters(pairs);
        position = 0;
        while (position < pairs.F())
        {
            // Each sorted pair has every "+" turned into "%20" before the pairs are joined with
            // '&' and encoded once more as a whole.
            normalized.vQ(StringHelper.Replace((string)pairs.vS(position), "+", "%20"));
            skip = position == pairs.F() - 1;
            if (!skip)
            {
                normalized.vQ('&');
            }

            position++;
        }

        builder.vQ(Encode(normalized.ToString(), oauthVersion));
        return builder.ToString();
    }

    /// <summary>
    /// mode 0 yields "OAuth name=\"value\",..." for an Authorization header, and mode 1 yields
    /// "name=value&amp;...". Any other mode keeps the quoted, comma-separated form without the
    /// prefix. Every enabled parameter is emitted, including ones added by earlier calls such as
    /// oauth_callback or oauth_verifier.
    /// </summary>
    private string BuildOAuthHeader(string method, string url, int mode)
    {
        // AddParameter skips names that already exist and empty values, so an oauth_token left
        // over from an earlier call is kept, not replaced. Timestamp, nonce and signature are
        // renewed on every call.
        int oldSignature = FindParameter("oauth_signature", true);
        // The old signature is passed to vf first, since AddParameter further down would otherwise
        // keep it instead of adding the new one.
        if (oldSignature >= 0)
        {
            this.parameters.vf(oldSignature);
        }

        AddParameter("oauth_token", accessToken);
        AddParameter("oauth_version", OAuthVersion());
        AddParameter("oauth_signature_method", SignatureMethodName());
        AddParameter("oauth_consumer_key", ClientId());
        SetParameter("oauth_timestamp", "" + GetUnixTimestamp());
        SetParameter("oauth_nonce", StringHelper.i());
        string secret = TokenSecret();
        // "+" is turned into "%2B" before decoding so that UrlDecode cannot change a literal plus
        // in the token secret into a space.
        string encodedSecret = StringHelper.sd(StringHelper.UrlDecode(secret.Replace("+", "%2B")), true);
        bool skip = !(signatureMethod == 2);
        if (!skip)
        {
            // PLAINTEXT needs no base string: the signature is the client secret, '&' and the
            // processed token secret.
            AddParameter("oauth_signature", ClientSecret() + "&" + encodedSecret);
        }
        else
        {
            // Computed once here for the HMAC branches; the RSA branch builds the base string
            // again through BuildRequestUrl.
            byte[] baseBytes = StringHelper.ToUtf8Bytes(this.BuildSignatureBase(method, url));
            skip = !(signatureMethod == 0);
            if (!skip)
            {
                // The HMAC key is the UTF-8 bytes of clientSecret + "&" + token secret; any
                // failure while hashing is reported as one OAuthException.
                byte[] key = StringHelper.ToUtf8Bytes(ClientSecret() + "&" + encodedSecret);
                try
                {
                    AddParameter("oauth_signature", StringHelper.ToBase64(HmacSigner.ComputeHmac(System.Security.Cryptography.HashAlgorithm.Create("SHA1"), HmacSigner.NormalizeKey(System.Security.Cryptography.HashAlgorithm.Create("SHA1"), key), baseBytes)));
                }
                catch (System.Exception )
                {
                    throw OAuthMessages.CreateException("OAuthException", "Cryptographic packages not available, unable to compute HMAC.", new object[0]);
                }
            }
            else
            {
                skip = !(signatureMethod == 3);
                if (!skip)
                {
                    byte[] key = StringHelper.ToUtf8Bytes(ClientSecret() + "&" + encodedSecret);
                    try
                    {
                        AddParameter("oauth_signature", StringHelper.ToBase64(HmacSigner.ComputeHmac(System.Security.Cryptography.HashAlgorithm.Create("SHA-256"), HmacSigner.NormalizeKey(System.Security.Cryptography.HashAlgorithm.Create("SHA-256"), key), baseBytes)));
                    }
                    catch (System.Exception )
                    {
                        throw OAuthMessages.CreateException("OAuthException", "Cryptographic packages not available, unable to compute HMAC.", new object[0]);
                    }
                }
                else
                {
                    skip = !(signatureMethod == 1);
                    if (!skip)
                    {
                        // When rsaKey is set its bytes are Base64-encoded and used directly as the
                        // signature; only when it is null is the certificate store driven with the
                        // base string and the pending signature name, key and value.
                        byte[] signature = this.RsaKey();
                        skip = !(this.RsaKey() == null);
                        if (!skip)
                        {
                            CertificateStore store = new CertificateStore();
                            store.SaveStore(BuildRequestUrl(method, url));
                            store.SetOptions(0);
                            store.ResetStore();
                            store.AddCertificate(PendingSignatureName());
                            store.SetStoreKindByName(PendingSignatureKey());
                            store.SetPassword(PendingSignatureValue());
                            store.SetAlias(StringHelper.IfEmpty(SignedParameterNames(), "*"));
                            store.CloseStore();
                            signature = store.GetCertificateData();
                        }

                        try
                        {
                            AddParameter("oauth_signature", StringHelper.ToBase64(signature));
                        }
                        catch (System.Exception )
                        {
                            throw OAuthMessages.CreateException("OAuthException", "Unable to set the oauth signature.", new object[0]);
                        }
                    }
                }
            }
        }

        CamlStringBuilder header = new CamlStringBuilder();
        string assign = "=\"";
        string separator = "\",";
        skip = !(mode == 0);
        if (!skip)
        {
            header.vQ("OAuth ");
        }
        else
        {
            skip = !(mode == 1);
            if (!skip)
            {
                assign = "=";
                separator = "&";
            }
        }

        int index = 0;
        while (index < this.parameters.F())
        {
            TokenPair parameter = (TokenPair)this.parameters.vS(index);
            // Only enabled entries are written, so values that came from a parsed response never
            // reach the header.
            skip = !parameter.IsEnabled();
            if (!skip)
            {
                header.vQ(parameter.GetToken());
                header.vQ(assign);
                header.vQ(Encode(parameter.GetSecret(), oauthVersion));
                header.vQ(separator);
            }

            index++;
        }

        // The Substring stops one character short of header.X(); with mode 0's two-character
        // separator this keeps the closing quote of the last value.
        string result = TextHelper.Substring(header, 0, header.X() - 1);
        return result;
    }

    /// <summary>
    /// For OAuth 1.0 the mode 0 header string is passed to request.lR before the POST. A
    /// CompileException is held back instead of thrown so that lastResponse is always recorded and
    /// the body can still be parsed.
    /// </summary>
    private void PostRequest(string url, HttpRequest request, HttpRequestHandler handler)
    {
        CompileException error = null;
        string response = null;
        HttpExecutor executor = new HttpExecutor();
        bool skip;
        try
        {
            try
            {
                skip = !(oauthVersion == 1);
                if (!skip)
                {
                    request.lR(BuildOAuthHeader("POST", url, 0));
                }

                request.iO(url);
                response = executor.N(handler, "POST");
            }
            catch (CompileException ex)
            {
                error = ex;
            }

        }
        finally
        {
            // When the POST produced no response text, for example because it threw, the response
            // comes from the no-argument N call instead.
            skip = !(response == null);
            if (!skip)
            {
                response = executor.N();
            }
            lastResponse = response;
        }

        // Parsing runs even after a failure, so a token pair returned in an error body is still
        // captured; ParseResponse rethrows the held error at its end.
        ParseResponse(error, response);
    }

    /// <summary>
    /// Throws at once only when there is an error and no response text. Otherwise it clears every
    /// stored parameter, chooses JSON, XML or form decoding by the first character of the trimmed
    /// response, stores the fields as entries created with false, and then copies the token fields
    /// into AccessToken and TokenSecret.
    /// </summary>
    private void ParseResponse(CompileException error, string response)
    {
        bool skip = error == null || !StringHelper.IsNullOrEmpty(response);
        if (!skip)
        {
            throw error;
        }

        this.parameters.Clear();
        response = response.Trim();
        skip = !response.StartsWith("{");
        if (!skip)
        {
            jsonCursor.V();
            jsonCursor.M(true);
            jsonCursor.V("StringProcessingOptions=3");
            jsonCursor.n(response);
            jsonCursor.Y("/");
            int jsonIndex = 0;
            while (jsonIndex < jsonCursor.f())
            {
                jsonCursor.Y(jsonCursor.E() + "/" + jsonCursor.a(jsonIndex));
                string valueType = jsonCursor.W();
                // JSON members whose reported type is NULL, in any case, are not stored.
                skip = StringHelper.EqualsIgnoreCase(valueType, "NULL");
                if (!skip)
                {
                    string name = jsonCursor.G();
                    string value = jsonCursor.x();
                    this.parameters.Add((object)new TokenPair(name, value, false));
                }

                jsonCursor.Y("/");
                jsonIndex++;
            }
        }
        else
        {
            skip = !response.StartsWith("<");
            if (!skip)
            {
                xmlReader.ResetValues();
                xmlReader.SetFlag(true);
                xmlReader.ConvertValue("StringProcessingOptions=1");
                xmlReader.SetValue(response);
                xmlReader.SetStringValue("/");
                int xmlIndex = 0;
                while (xmlIndex < xmlReader.GetCountC())
                {
                    string name = xmlReader.GetNameC(xmlIndex);
                    string value = xmlReader.GetDescriptionC(xmlIndex);
                    this.parameters.Add((object)new TokenPair(name, value, false));
                    xmlIndex++;
                }
            }
            else
            {
                // The whole body is URL-decoded before it is split on '&' and '='.
                response = StringHelper.UrlDecode(response);
                EventQueue fields = new EventQueue();
                SplitInto(response, "&", fields);
                EventQueue pair = new EventQueue();
                int fieldIndex = 0;
                while (fieldIndex < fields.F())
                {
                    pair.Clear();
                    string field = (string)fields.vS(fieldIndex);
                    // A field becomes name and value only when '=' is neither first nor last:
                    // "a=1" gives "a" and "1", while "a=" gives name "a=" and "=x" gives name
                    // "=x", each with an empty value. An empty field still adds an entry with
                    // empty name and value.
                    skip = field.IndexOf('=') <= 0 || !(field.IndexOf('=') < field.Length - 1);
                    if (!skip)
                    {
                        string name = TextHelper.Substring(field, 0, field.IndexOf('='));
                        string value = TextHelper.Substring(field, field.IndexOf('=') + 1);
                        pair.Add((object)name);
                        pair.Add((object)value);
                    }
                    else
                    {
                        skip = StringHelper.IsNullOrEmpty(field);
                        if (!skip)
                        {
                            pair.Add((object)field);
                            pair.Add((object)"");
                        }
                        else
                        {
                            pair.Add((object)"");
                            pair.Add((object)"");
                        }
                    }

                    this.parameters.Add((object)new TokenPair((string)pair.vS(0), (string)pair.vS(1), false));
                    fieldIndex++;
                }
            }
        }

        // Only the just-parsed, disabled entries are checked; names are matched ignoring case, and
        // a later oauth_token or access_token overwrites an earlier one.
        int position = 0;
        while (position < this.parameters.F())
        {
            TokenPair parameter = (TokenPair)this.parameters.vS(position);
            skip = parameter.IsEnabled();
            if (!skip)
            {
                string parameterName = parameter.GetToken().ToLower();
                skip = !parameterName.Equals("oauth_token") && !parameterName.Equals("access_token");
                if (!skip)
                {
                    AccessToken(parameter.GetSecret());
                }
                else
                {
                    skip = !parameterName.Equals("oauth_token_secret");
                    if (!skip)
                    {
                        TokenSecret(parameter.GetSecret());
                    }
                }
            }

            position++;
        }

        // Raised only after the tokens have been captured, so callers see the failure but keep any
        // token it carried.
        skip = error == null;
        if (!skip)
        {
            throw error;
        }
    }

    /// <summary>
    /// Overwrites the first enabled entry whose name matches, with FindParameter's lowering, and
    /// otherwise appends a new entry. Unlike AddParameter, it also stores empty values.
    /// </summary>
    public void SetParameter(string name, string value)
    {
        int index = FindParameter(name, true);
        bool missing = index < 0;
        if (!missing)
        {
            ((TokenPair)this.parameters.vS(index)).SetSecret(value);
        }
        else
        {
            this.parameters.Add((object)new TokenPair(name, value));
        }
    }

    /// <summary>
    /// Returns the SHA-256 hash of the UTF-8 text as 64 lowercase hex digits, two per byte. Any
    /// exception, including the one from a null text, results in an empty string.
    /// </summary>
    public static string Sha256Hex(string text)
    {
        try
        {
            System.Security.Cryptography.SHA256Managed sha = new System.Security.Cryptography.SHA256Managed();
            byte[] hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text), 0, System.Text.Encoding.UTF8.GetByteCount(text));
            CamlStringBuilder builder = new CamlStringBuilder();
            int index = 0;
            while (index < hash.Length)
            {
                string hex = hash[index].ToString("x2");
                bool skip = !(hex.Length == 1);
                if (!skip)
                {
                    builder.vQ('0');
                }

                builder.vQ(hex);
                index++;
            }

            string result = builder.ToString();
            return result;
        }
        catch (System.Exception )
        {
            return "";
        }
    }

    /// <summary>
    /// Builds and posts a token request. For OAuth 1.0 it adds oauth_verifier and relies on the
    /// signed header added in PostRequest. For OAuth 2.0 it adds the grant parameters and replaces
    /// the body with the form-encoded enabled parameters plus overrides. The parsed response then
    /// updates AccessToken.
    /// </summary>
    public void RequestAccessToken(string url, string code, string refreshToken, bool useHash, bool useBasicAuth, bool includeClientId, NameValueStore headers, NameValueStore extraParameters, NameValueStore overrides)
    {
        HttpRequest request = CreateRequest(settings);
        HttpRequestHandler handler = new HttpRequestHandler(request);
        bool skip = !useBasicAuth;
        if (!skip)
        {
            // The Basic credential is built from clientId, ':' and clientSecret and passed to
            // request.lR.
            request.lR("Basic " + StringHelper.bu(this.clientId + ":" + clientSecret));
            // With Basic auth the Authorization header is cleared afterwards.
        }

        handler.SetListener(new NullRequestHandler());
        // Used as-is only in the OAuth 1.0 path; the OAuth 2.0 path further down always replaces
        // the body.
        skip = StringHelper.IsNullOrEmpty(postBody);
        if (!skip)
        {
            handler.SetRequestBody(postBody);
            request.lJ(this.contentType);
        }

        skip = headers == null;
        if (!skip)
        {
            KeyEnumerator headerKeys;
            for (headerKeys = headers.i(); headerKeys.Dn(); )
            {
                string headerName = headerKeys.DS().ToString();
                request.W(headerName, headers.r(headerName).ToString());
            }
        }

        // The URL is checked only after the request has been prepared, but before anything is
        // sent.
        skip = !StringHelper.IsNullOrEmpty(url);
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "No access token URL specified.", new object[0]);
        }

        // OAuth 1.0 needs both client values because the consumer key and secret go into the
        // signature.
        skip = !(oauthVersion == 1);
        if (!skip)
        {
            skip = StringHelper.IsNullOrEmpty(code);
            if (!skip)
            {
                AddParameter("oauth_verifier", code);
            }

            skip = !StringHelper.IsNullOrEmpty(this.clientId);
            if (!skip)
            {
                throw OAuthMessages.CreateException("OAuthException", "No client Id specified in ClientId property.", new object[0]);
            }

            skip = !StringHelper.IsNullOrEmpty(clientSecret);
            if (!skip)
            {
                throw OAuthMessages.CreateException("OAuthException", "No client secret specified in ClientSecret property.", new object[0]);
            }
        }
        else
        {
            skip = !(oauthVersion == 2);
            if (!skip)
            {
                CamlStringBuilder body = new CamlStringBuilder();
                // The JWT bearer grant ignores grantType and code; the assertion is added under
                // assertionName, and AddParameter drops it if the value is empty.
                skip = !useJwtGrant;
                if (!skip)
                {
                    AddParameter("grant_type", "urn:ietf:params:oauth:grant-type:jwt-bearer");
                    AddParameter(assertionName, assertionValue);
                    skip = !sendClientCredentials;
                    if (!skip)
                    {
                        AddParameter("client_id", this.clientId);
                        AddParameter("client_secret", clientSecret);
                    }
                }
                else
                {
                    // The implicit grant (2) is rejected, since it never exchanges a code at a
                    // token endpoint.
                    skip = !(grantType == 2);
                    if (!skip)
                    {
                        throw OAuthMessages.CreateException("OAuthException", "Invalid authorization grant type.", new object[0]);
                    }

                    // Only the code grant (0) demands a code here; other grants may pass an empty
                    // one, which AddParameter then leaves out.
                    skip = !(grantType == 0);
                    if (!skip)
                    {
                        skip = !StringHelper.IsNullOrEmpty(code);
                        if (!skip)
                        {
                            throw OAuthMessages.CreateException("OAuthException", "No AuthorizationCode specified.", new object[0]);
                        }
                    }

                    // With Basic auth the client credentials are not put in the body, and a client
                    // grant sends only grant_type and the extra parameters.
                    skip = useBasicAuth && grantType == 3;
                    if (!skip)
                    {
                        // client_id goes in the body only when includeClientId is set and Basic
                        // auth is off. With useHash, a SHA-256 hex of clientSecret + "|" + code is
                        // sent instead of client_secret, except for the refresh grant, which adds
                        // neither here.
                        skip = !includeClientId || useBasicAuth;
                        if (!skip)
                        {
                            AddParameter("client_id", this.clientId);
                            skip = !useHash;
                            if (!skip)
                            {
                                skip = grantType == 4;
                                if (!skip)
                                {
                                    AddParameter("hash", Sha256Hex(clientSecret + "|" + code));
                                }
                            }
                            else
                            {
                                AddParameter("client_secret", clientSecret);
                            }
                        }

                        // Every grant except refresh adds code and redirect_uri, using
                        // "urn:ietf:wg:oauth:2.0:oob" when no callback URL is set.
                        skip = grantType == 4;
                        if (!skip)
                        {
                            AddParameter("code", code);
                            skip = !StringHelper.IsNullOrEmpty(this.callbackUrl);
                            if (!skip)
                            {
                                AddParameter("redirect_uri", "urn:ietf:wg:oauth:2.0:oob");
                            }
                            else
                            {
                                AddParameter("redirect_uri", this.callbackUrl);
                            }
                        }
                        else
                        {
                            // The refresh grant needs a refresh token; with useHash and no Basic
                            // auth it also sends the hash of clientSecret + "|" + refresh token.
                            skip = !StringHelper.IsNullOrEmpty(refreshToken);
                            if (!skip)
                            {
                                throw OAuthMessages.CreateException("OAuthException", "RefreshToken is required to refresh the access token.", new object[0]);
                            }

                            AddParameter("refresh_token", refreshToken);
                            skip = !useHash || useBasicAuth;
                            if (!skip)
                            {
                                AddParameter("hash", Sha256Hex(clientSecret + "|" + refreshToken));
                            }
                        }
                    }

                    // web_server (5) adds "type" rather than grant_type, and implicit never gets
                    // here because it was rejected above.
                    switch (grantType)
                        {
                            case 0:
                            {
                                AddParameter("grant_type", "authorization_code");
                                break;
                            }


                            case 1:
                            {
                                AddParameter("grant_type", "password");
                                break;
                            }


                            case 3:
                            {
                                AddParameter("grant_type", "client_credentials");
                                break;
                            }


                            case 4:
                            {
                                AddParameter("grant_type", "refresh_token");
                                break;
                            }


                            case 5:
                            {
                                AddParameter("type", "web_server");
                                break;
                            }
                        }
                }

                // Each enabled parameter is written with its encoded name. When overrides contain
                // that encoded name, the override value is used without encoding and the name is
                // recorded, so it is not written a second time in the loop below.
                ItemCollection<System.String> overridden = new ItemCollection<System.String>();
                int index = 0;
                while (index < this.parameters.F())
                {
                    TokenPair parameter = (TokenPair)this.parameters.vS(index);
                    skip = !parameter.IsEnabled();
                    if (!skip)
                    {
                        string name = Encode(parameter.GetToken(), oauthVersion);
                        body.vQ(name);
                        body.vQ('=');
                        string value;
                        skip = !overrides.ContainsKey((object)name);
                        if (!skip)
                        {
                            value = (string)overrides.r(name);
                            overridden.Add((object)name);
                        }
                        else
                        {
                            value = Encode(parameter.GetSecret(), oauthVersion);
                        }

                        body.vQ(value);
                        body.vQ('&');
                    }

                    index++;
                }

                // Overrides that matched no parameter are appended with raw names and values.
                KeyEnumerator overrideKeys;
                for (overrideKeys = overrides.i(); overrideKeys.Dn(); )
                {
                    string overrideName = (string)overrideKeys.DS();
                    skip = overridden.Contains((object)overrideName);
                    if (!skip)
                    {
                        body.vQ(overrideName);
                        body.vQ('=');
                        body.vQ(overrides.r(overrideName));
                        body.vQ('&');
                    }
                }

                // The last '&' is removed; with no parameters and no overrides the body is empty.
                skip = body.X() <= 0;
                if (!skip)
                {
                    handler.SetRequestBody(TextHelper.Substring(body, 0, body.X() - 1));
                }
                else
                {
                    handler.SetRequestBody("");
                }

                // OAuth 2.0 token requests are always sent as form-urlencoded, whatever
                // contentType was set.
                request.lJ("application/x-www-form-urlencoded");
            }
        }

        try
        {
            PostRequest(url, request, handler);
        }
        finally
        {
            // handler.GetContentTypeHeader() is stored as lastRequestBody whether the post
            // succeeded or not, before the handler is reset.
            lastRequestBody = handler.GetContentTypeHeader();
            skip = !useBasicAuth;
            if (!skip)
            {
                request.lR("");
            }

            handler.Reset();
        }
    }

    /// <summary>
    /// With mode 1 and a URL, the result starts with the URL and '?' or '&amp;'. OAuth 1.0 then
    /// appends the signed parameters in the form set by mode, and OAuth 2.0 mode 1 appends
    /// "access_token=" and the encoded token. OAuth 2.0 mode 0 with tokenType 0 discards that start
    /// and returns "Bearer " + token. Any other combination returns only the start, or an empty
    /// string.
    /// </summary>
    public string AppendAuthentication(string method, string url)
    {
        CamlStringBuilder builder = new CamlStringBuilder();
        bool skip = authorizationMode != 1 || StringHelper.IsNullOrEmpty(url);
        if (!skip)
        {
            builder.vQ(url);
            builder.vQ(url.IndexOf('?') < 0 ? '?' : '&');
        }

        skip = !(oauthVersion == 1);
        if (!skip)
        {
            builder.vQ(BuildOAuthHeader(method, url, authorizationMode));
        }
        else
        {
            skip = !(oauthVersion == 2);
            if (!skip)
            {
                skip = !(authorizationMode == 1);
                if (!skip)
                {
                    builder.vQ("access_token=");
                    builder.vQ(Encode(accessToken, oauthVersion));
                }
                else
                {
                    skip = !(authorizationMode == 0);
                    if (!skip)
                    {
                        skip = !(tokenType == 0);
                        if (!skip)
                        {
                            builder = new CamlStringBuilder();
                            builder.vQ("Bearer ");
                            builder.vQ(accessToken);
                        }
                    }
                }
            }
        }

        return builder.ToString();
    }

    /// <summary>
    /// Requires the client id, client secret and URL, then posts with "oob" as oauth_callback when
    /// no callback URL is set. The signed header is only added in PostRequest when oauthVersion is
    /// 1.
    /// </summary>
    public void RequestRequestToken(string url)
    {
        bool skip = !StringHelper.IsNullOrEmpty(this.clientId);
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "No client Id specified in ClientId property.", new object[0]);
        }

        skip = !StringHelper.IsNullOrEmpty(clientSecret);
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "No client secret specified in ClientSecret property.", new object[0]);
        }

        skip = !StringHelper.IsNullOrEmpty(url);
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "No request token URL specified.", new object[0]);
        }

        skip = !StringHelper.IsNullOrEmpty(this.callbackUrl);
        if (!skip)
        {
            AddParameter("oauth_callback", "oob");
        }
        else
        {
            AddParameter("oauth_callback", this.callbackUrl);
        }

        HttpRequest request = CreateRequest(settings);
        HttpRequestHandler handler = new HttpRequestHandler(request);
        handler.SetListener(new NullRequestHandler());
        try
        {
            PostRequest(url, request, handler);
        }
        finally
        {
            lastRequestBody = handler.GetContentTypeHeader();
            handler.Reset();
        }

    }

    /// <summary>
    /// When extraParameters has entries, only those are written, after the URL and '?' or '&amp;'.
    /// Otherwise OAuth 1.0 writes oauth_token, and OAuth 2.0 adds client_id, response_type and
    /// redirect_uri and then writes every enabled parameter. A trailing '&amp;' is removed at the
    /// end.
    /// </summary>
    public string BuildAuthorizationUrl(string url, NameValueStore extraParameters)
    {
        bool skip = !StringHelper.IsNullOrEmpty(url);
        if (!skip)
        {
            throw OAuthMessages.CreateException("OAuthException", "No authorization URL specified.", new object[0]);
        }

        CamlStringBuilder builder = new CamlStringBuilder();
        builder.vQ(url);
        builder.vQ(url.IndexOf('?') < 0 ? '?' : '&');
        skip = extraParameters.e() <= 0;
        if (!skip)
        {
            KeyEnumerator keys;
            for (keys = extraParameters.i(); keys.Dn(); )
            {
                object key = keys.DS();
                string value = (string)extraParameters.r(key);
                // The value is replaced only when the key is "token" or "oauth_token" and the
                // value is exactly "fromresponse"; then the current accessToken is written
                // instead.
                skip = !key.Equals("token") && !key.Equals("oauth_token") || !value.Equals("fromresponse");
                if (!skip)
                {
                    value = accessToken;
                }

                builder.vQ(System.Convert.ToString(key) + "=");
                builder.vQ(Encode(value, oauthVersion));
                builder.vQ('&');
            }
        }
        else
        {
            skip = !(oauthVersion == 1);
            if (!skip)
            {
                skip = !StringHelper.IsNullOrEmpty(accessToken);
                if (!skip)
                {
                    throw OAuthMessages.CreateException("OAuthException", "No token specified in Token property.", new object[0]);
                }

                builder.vQ("oauth_token=");
                builder.vQ(Encode(accessToken, oauthVersion));
            }
            else
            {
                skip = !(oauthVersion == 2);
                if (!skip)
                {
                    skip = !StringHelper.IsNullOrEmpty(clientId);
                    if (!skip)
                    {
                        throw OAuthMessages.CreateException("OAuthException", "No client Id specified in ClientId property.", new object[0]);
                    }

                    // Only the code, implicit and web_server grants may build an authorization
                    // URL; response_type is "code" for 0 and "token" for 2 and 5.
                    skip = (grantType == 0 || grantType == 2 || grantType == 5);
                    if (!skip)
                    {
                        throw OAuthMessages.CreateException("OAuthException", "Invalid authorization grant type.", new object[0]);
                    }

                    AddParameter("client_id", clientId);
                    AddParameter("response_type", (grantType == 0) ? "code" : "token");
                    skip = !StringHelper.IsNullOrEmpty(callbackUrl);
                    if (!skip)
                    {
                        AddParameter("redirect_uri", "urn:ietf:wg:oauth:2.0:oob");
                    }
                    else
                    {
                        AddParameter("redirect_uri", callbackUrl);
                    }

                    int index = 0;
                    while (index < this.parameters.F())
                    {
                        TokenPair parameter;
                        skip = !(parameter = (TokenPair)this.parameters.vS(index)).IsEnabled();
                        if (!skip)
                        {
                            builder.vQ(Encode(parameter.GetToken(), oauthVersion));
                            builder.vQ('=');
                            builder.vQ(Encode(parameter.GetSecret(), oauthVersion));
                            builder.vQ('&');
                        }

                        index++;
                    }
                }
            }
        }

        skip = !builder.ToString().EndsWith("&");
        if (!skip)
        {
            builder.V(builder.X() - 1);
        }

        string result = builder.ToString();
        return result;
    }

    /// <summary>
    /// Clears the "password" and "user" settings before the request is created. The body is written
    /// directly from the arguments rather than from the parameter list: user, password and the
    /// optional scope, then client_id and client_secret when Basic auth is off and each is
    /// non-empty, then the extra parameters with raw names.
    /// </summary>
    public void RequestTokenByPassword(string url, string user, string password, string scope, NameValueStore extraParameters, bool useBasicAuth)
    {
        settings.PutValue("password", null);
        settings.PutValue("user", null);
        HttpRequest request = CreateRequest(settings);
        HttpRequestHandler handler = new HttpRequestHandler(request);
        CamlStringBuilder body = new CamlStringBuilder();
        body.vQ("grant_type=password&username=" + StringHelper.UrlEncode(user) + "&password=" + StringHelper.UrlEncode(password) + (StringHelper.IsNullOrEmpty(scope) ? "" : "&scope=" + StringHelper.UrlEncode(scope)));
        bool skip = !useBasicAuth;
        if (!skip)
        {
            request.lR("Basic " + StringHelper.bu(this.clientId + ":" + clientSecret));
        }
        else
        {
            skip = StringHelper.IsNullOrEmpty(this.clientId);
            if (!skip)
            {
                body.vQ("&client_id=").vQ(StringHelper.UrlEncode(this.clientId));
            }

            skip = StringHelper.IsNullOrEmpty(clientSecret);
            if (!skip)
            {
                body.vQ("&client_secret=").vQ(StringHelper.UrlEncode(clientSecret));
            }
        }

        KeyEnumerator keys;
        for (keys = extraParameters.i(); keys.Dn(); )
        {
            string name = (string)keys.DS();
            body.vQ("&" + name + "=" + StringHelper.UrlEncode((string)extraParameters.r(name)));
        }

        handler.SetRequestBody(body.ToString());
        request.lJ("application/x-www-form-urlencoded");
        try
        {
            PostRequest(url, request, handler);
        }
        finally
        {
            lastRequestBody = handler.GetContentTypeHeader();
            handler.Reset();
        }

    }

    public void SetPostBody(string body)
    {
        postBody = body;
    }

    public void SetContentType(string type)
    {
        contentType = type;
    }

    /// <summary>
    /// Sets sendClientCredentials, whose only shown effect is adding client_id and client_secret to
    /// the JWT grant parameters in RequestAccessToken.
    /// </summary>
    public void SetCredentialsInHeader(bool value)
    {
        sendClientCredentials = value;
    }

    public void SetAssertionName(string name)
    {
        assertionName = name;
    }

    /// <summary>
    /// Returns null when there are no settings. Otherwise it stores "OAuthOputils" as the
    /// connection pool key unless GetIndex for "connectionpoolkey" is above 0, and builds the
    /// request from the settings.
    /// </summary>
    private static HttpRequest CreateRequest(BuilderState state)
    {
        bool hasState = !(state == null);
        if (!hasState)
        {
            return null;
        }

        hasState = state.GetIndex("connectionpoolkey") > 0;
        if (!hasState)
        {
            state.PutValue("connectionpoolkey", "OAuthOputils");
        }

        HttpRequest request = new HttpRequest(state);
        return request;
    }

    /// <summary>
    /// Version 1 goes through StringHelper.Gm and every other version through
    /// StringHelper.UrlEncode, so the same value may encode differently for OAuth 1.0 and 2.0.
    /// </summary>
    private static string Encode(string value, int version)
    {
        string result;
        bool skip = !(version == 1);
        if (!skip)
        {
            result = StringHelper.Gm(value);
        }
        else
        {
            result = StringHelper.UrlEncode(value);
        }

        return result;
    }
}

/// <summary>
/// Every callback has an empty body; the token requests pass an instance to SetListener, so status,
/// header, log and data events from those requests are dropped.
/// </summary>
internal sealed class NullRequestHandler : IHeaderSink, IBodySink {

    public void OnStatus(int code, string text)
    {
    }

    public void OnInfo(string name, int code, string text)
    {
    }

    public void OnWarning(int code, string text)
    {
    }

    public void OnCompleted(int code)
    {
    }

    public void OnErrorMessage(int code, string text)
    {
    }

    public void OnHeader(string name, string value)
    {
    }

    public void OnAuthentication(int code, string first, string second)
    {
    }

    public void OnRedirect(string text, bool[] flags)
    {
    }

    public void OnCookie(string first, string second, string third, string fourth, string fifth, bool flag)
    {
    }

    public void OnResponseStored(byte[] data, string first, string second, string third, bool[] accept)
    {
    }

    public void OnLogLine(string label)
    {
    }

    public void OnRequestStage(int number)
    {
    }

    public void OnResponseStatus(string label, int code, string text)
    {
    }

    public void OnData(int kind, long offset, int length, byte[] data)
    {
    }
}
}
