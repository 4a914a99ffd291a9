using System;
using System.IO;
using System.Text;
using System.Reflection;

namespace ODataProvider{
internal sealed class CryptoHelper {
public static byte[] DeriveBytes(string source, string key) {
return ByteUtils.DeriveBytes(source, key);
}
}
[System.Reflection.DefaultMember("Item")]
internal sealed class TextBuffer {
private System.Text.StringBuilder builder;

[System.Runtime.CompilerServices.SpecialName]
public int GetLength() {
return builder.Length;
}
[System.Runtime.CompilerServices.SpecialName]
public void SetLength(int length) {
builder.Length=length;
}
[System.Runtime.CompilerServices.SpecialName]
public char GetCharAt(int index) {
return builder[index];
}

internal TextBuffer(string text) : this() {
Append(text);
}
internal TextBuffer() {
builder=new System.Text.StringBuilder();
}
internal TextBuffer(int capacity) {
builder=new System.Text.StringBuilder(capacity);
}

internal void Truncate(int length) {
this.SetLength(length);
}
public TextBuffer Append(byte value) {
builder.Append(value);
return this;
}
public TextBuffer Append(object _object) {
// A null object throws, because ToString is called on it.
return Append(_object.ToString());
}
public TextBuffer Append(TextBuffer o) {
return Append(o.GetText());
}
public TextBuffer Append(byte[] b) {
return AppendBytes(b, 0, b.Length);
}
public TextBuffer AppendBytes(byte[] bh, int offset, int length) {
// Bytes are decoded with the shared encoding from ByteUtils.
builder.Append(ByteUtils.GetEncoding().GetChars(bh, offset, length));
return this;
}
public TextBuffer Append(string s) {
builder.Append(s);
return this;
}
public TextBuffer Append(char c) {
builder.Append(c);
return this;
}
public TextBuffer AppendChars(char[] c, int start, int length) {
builder.Append(c, start, length);
return this;
}
public TextBuffer RemoveRange(int start, int end) {
// The end index is exclusive. For example, (2,5) removes 3 characters.
builder.Remove(start, end-start);
return this;
}
public void SetCharAt(int i, char c) {
builder[i]=c;
}
public byte[] ToBytes() {
return ByteUtils.GetBytes(GetText());
}
public string GetText() {
return builder.ToString();
}
public string GetSubstring(int start, int end) {
// The second argument reaches StringBuilder.ToString as a length, not an end index.
return builder.ToString(start, end);
}
public int FindIndex(string s) {
return builder.ToString().IndexOf(s);
}
public int FindIndexFrom(string s, int start) {
return builder.ToString().IndexOf(s, start);
}
public TextBuffer ReplaceRange(int start, int end, string s) {
// An empty, reversed or out-of-range span leaves the buffer unchanged.
if(start <= -1 || start >= end || end > builder.Length)return this;
builder.Remove(start, end-start);
builder.Insert(start, s);
return this;
}
public TextBuffer InsertText(int index, string s) {
if(s == null){
// A null string is inserted as the literal text "null".
builder.Insert(index, "null");
return this;
}

builder.Insert(index, s);
return this;
}
public TextBuffer InsertChars(int index, params char[] c) {
builder.Insert(index, c);
return this;
}
}
internal sealed class StreamBuffer : ByteStream {
public long GetStreamLength(){
return stream.Length;
}
public byte[] ToBytes(){
return ToArray();
}
public void Reset(){
// Position is reset as well as length, so later writes start at byte 0.
stream.Position=0;
stream.SetLength(0);
}
}
internal sealed class ByteArrayStream : ByteStream {
/// <summary>
/// The stream wraps the given array. It does not copy it.
/// </summary>
internal ByteArrayStream(byte[] bh) : base(new MemoryStream(bh)) {
}
internal ByteArrayStream(byte[] bh, int index, int count) : base(new MemoryStream(bh, index, count)) {
}
}
internal sealed class FileReadStream : ByteStream {
internal FileReadStream(FileProbe file) : this(file.GetPath()) {
}
internal FileReadStream(string path) {
try{
// Other handles may keep reading or writing the file while this stream is open.
stream=FileProbe.Open(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite);
} catch (IOException) {
throw;
} catch(Exception e){
throw new IOException(e.Message, e);
}
}
}
internal sealed class FileWriteStream : ByteStream {
internal FileWriteStream(FileProbe file) : this(file.GetFullPath(), false) {
}
internal FileWriteStream(string path) : this(path, false) {
}
internal FileWriteStream(string path, bool append) : this(path, append, System.IO.FileShare.None) {
}
internal FileWriteStream(string path, bool append, System.IO.FileShare fileshare){
try{
// Without append, an existing file is truncated.
stream=FileProbe.Open(path, (append?System.IO.FileMode.Append:System.IO.FileMode.Create), System.IO.FileAccess.Write, fileshare);
} catch (Exception e) {
throw new IOException(e.Message, e);
}
}
}
internal sealed class CryptoException : DirectoryException {
public CryptoException(int code, string message) : base(code, message) {
}
}
internal sealed class CertificateStore2 {
internal static IntPtr OpenStore(int dwFlags, string storeName) {
// Failure is reported with the formatted last Windows error.
IntPtr hs=nsoftware.Sys.Internal.Public.WinSSL.CertOpenStore(10, 0, IntPtr.Zero, dwFlags, storeName);
if(hs == IntPtr.Zero){
string s="Cannot open certificate store: "+nsoftware.Sys.Internal.Public.NSSystem.FormatLastError();
throw new DirectoryException(271, s);
}
return hs;
}
}
internal sealed class CryptoProviderHandle {
private const uint CRYPT_NEWKEYSET=8;
private const uint CRYPT_DELETEKEYSET=16;

private System.IntPtr providerHandle;
private System.IntPtr keyHandle;

internal CryptoProviderHandle() {
providerHandle=System.IntPtr.Zero;
keyHandle=System.IntPtr.Zero;
}
/// <summary>
/// The finalizer frees any native handles still held if Release was never called.
/// </summary>
~CryptoProviderHandle() {
Release();
}
internal System.IntPtr GetHandle() {
return providerHandle;
}
internal void Release() {
// The provider is released before the key is destroyed.
ReleaseProvider();
DestroyKey();
}

private void ReleaseProvider() {
if(providerHandle != IntPtr.Zero){
nsoftware.Sys.Internal.Public.WinSSL.CryptReleaseContext.Invoke(providerHandle, 0);
providerHandle=IntPtr.Zero;
}
}
private void DestroyKey() {
if(keyHandle != IntPtr.Zero){
nsoftware.Sys.Internal.Public.WinSSL.CryptDestroyKey.Invoke(keyHandle);
keyHandle=IntPtr.Zero;
}
}
/// <summary>
/// An optional ":type" suffix gives the provider type and is removed from the name. For example,
/// "X:24" returns 24 and leaves "X".
/// </summary>
public static uint ParseProviderType(ref string _string) {
uint result1;
// A null or empty name means type 1.
if(ByteUtils.IsNullOrEmpty(_string))return 1;
int colonIndex=_string.IndexOf(':');
// A colon at index 0 is not treated as a suffix. A suffix that does not parse leaves the whole
// string for matching by name.
if(colonIndex > 0) {
try{
uint result=uint.Parse(_string.Substring(colonIndex+1));
_string=_string.Substring(0, colonIndex);
return result;
}catch(Exception){
}
}


if(0 == String.Compare(_string, "Microsoft Base DSS and Diffie-Hellman Cryptographic Provider", true))return 13;
if(0 == String.Compare(_string, "Microsoft Base DSS Cryptographic Provider", true))return 3;
if(0 == String.Compare(_string, "Microsoft DH SChannel Cryptographic Provider", true))return 18;
if(0 == String.Compare(_string, "Microsoft Enhanced DSS and Diffie-Hellman Cryptographic Provider", true))return 13;
if(0 == String.Compare(_string, "Microsoft Enhanced RSA and AES Cryptographic Provider", true))return 24;
if(0 == String.Compare(_string, "Microsoft RSA SChannel Cryptographic Provider", true))return 12;
// Names that are not recognised also default to type 1.
result1=1;
return result1;
}

internal void AcquireContext(string _string, string c) {
AcquireContext(_string, c, 0);
}

internal void AcquireContext(string _string, string c, uint dwFlags) {
// Any handles held from an earlier call are released first, so one instance owns at most one
// context.
Release();

// An empty name is passed as null rather than as an empty string.
if(_string != null && _string.Length == 0)_string=null;

uint dwProvType=ParseProviderType(ref _string);


if(!nsoftware.Sys.Internal.Public.WinSSL.CryptAcquireContext.Invoke(ref providerHandle, c, _string, dwProvType, dwFlags)){


// With the delete flag the keyset does not exist afterwards, so a failure there is not retried or
// reported.
if((dwFlags & CRYPT_DELETEKEYSET) != CRYPT_DELETEKEYSET){
if(-2146893802 == nsoftware.Sys.Internal.Public.NSSystem.GetLastError()){
// On this one error the acquire is retried with the new-keyset flag added. Any other error is
// raised.
if(!nsoftware.Sys.Internal.Public.WinSSL.CryptAcquireContext.Invoke(ref providerHandle, c, _string, dwProvType, (CRYPT_NEWKEYSET|dwFlags))){
string sMessage=String.Format("Could not create new keyset: {0}", nsoftware.Sys.Internal.Public.NSSystem.FormatLastError());
throw new DirectoryException(221, sMessage);
}
}else{
string sMessage=String.Format("Could not acquire CSP: {0}", nsoftware.Sys.Internal.Public.NSSystem.FormatLastError());
throw new DirectoryException(221, sMessage);
}
}
}
}

internal void GenerateKey(int Algid, uint KeyLength) {
GenerateKey(Algid, KeyLength, 1);
}

internal void GenerateKey(int Algid, uint KeyLength, int Flags) {
// The key length goes in the upper 16 bits and the flags in the lower. For example, 2048 with
// flags 1 is 0x08000001.
if(!nsoftware.Sys.Internal.Public.WinSSL.CryptGenKey.Invoke(providerHandle, Algid, (KeyLength << 16|(uint)Flags), ref keyHandle))throw new DirectoryException(222, "Could not generate key.");
}

internal void ImportKey(byte[] bh, uint flags) {
if(!nsoftware.Sys.Internal.Public.WinSSL.CryptImportKey.Invoke(providerHandle, bh, bh.Length, System.IntPtr.Zero, flags, ref keyHandle))throw new CryptoException(nsoftware.Sys.Internal.Public.NSSystem.GetLastError(), "Could not import key.");
}
}

internal sealed class FederatedLoginSession : LogSinkBase, ISessionHandler {
private int authState;
private int realmType;
private ObjectList2 items;
private XmlTextParser xmlParser;
private HostContext hostContext;
private bool decryptAssertion;
private string ssoDomain;
private TextBuffer rawRequest;
private TextBuffer rawResponse;

public FederatedLoginSession(object aa, object ab) : base(aa, ab) {
xmlParser=new XmlTextParser(this, ab);
xmlParser.SetBuildDom(true);
hostContext=(HostContext)aa;
items=new ObjectList2();
authState=0;
this.SetUseCookies(true);
}
private int tokenLifetime=5;
private string applicationUrn="";
private string stsUrl="";
private string loginEndpoint="";
private string realmEndpoint="";
private string userRealm="";
private string securityToken="";
private string assertionXPath="/Assertion";
private string encryptedAssertionXPath="/EncryptedAssertion";
private string idcrlType="";
private string idcrlEndpoint="";
private string idcrlRootDomain="";
private string idcrlPolicy="";

public string GetApplicationUrn() {
return applicationUrn;
}
public void SetApplicationUrn(string Value) {
applicationUrn=Value;
}
public int GetAuthState() {
return authState;
}
public int GetRealmType() {
return realmType;
}
public void SetRealmType(int Value) {
realmType=Value;
// Realm types 0 and 1 use the same endpoints. Any other type clears all three, so they must be set
// explicitly.
switch(realmType){
case 1:



SetUserRealm("https://login.microsoftonline.com/GetUserRealm.srf");
SetStsUrl("https://login.microsoftonline.com/RST2.srf");
SetLoginEndpoint("urn:federation:MicrosoftOnline");
break;
case 0:



SetUserRealm("https://login.microsoftonline.com/GetUserRealm.srf");
SetStsUrl("https://login.microsoftonline.com/RST2.srf");
SetLoginEndpoint("urn:federation:MicrosoftOnline");
break;
default:



SetUserRealm("");
SetStsUrl("");
SetLoginEndpoint("");
break;
}
}
public string GetStsUrl() {
return stsUrl;
}
public void SetStsUrl(string Value) {
stsUrl=Value;
}
public string GetLoginEndpoint() {
return loginEndpoint;
}
public void SetLoginEndpoint(string Value) {
loginEndpoint=Value;
}
public string GetRealmEndpoint() {
return realmEndpoint;
}
public string GetUserRealm() {
return userRealm;
}
public void SetUserRealm(string Value) {
userRealm=Value;
}
public void Authenticate() {
this.ResetLogs();
string stsAuthUrl=this.GetStsAuthUrl();
string msolppRootDomain=GetLoginEndpoint();
// When no login endpoint is set, the application URN serves as the federation scope.
if(ByteUtils.IsNullOrEmpty(msolppRootDomain))msolppRootDomain=this.GetApplicationUrn();
string tokenStsUrl=GetStsUrl();
string serviceUrn=this.GetServiceUrn();
string token=RequestSecurityToken(GetUser(), GetPassword(), tokenStsUrl, stsAuthUrl, serviceUrn, msolppRootDomain);
SetSecurityToken(token);
}
protected internal override string GetOption(IParameterSource args) {
if(args.Matches("DecryptAssertion")){
if(args.IsGet())return ""+decryptAssertion;
else decryptAssertion=args.GetBool();
}else if(args.Matches("RawRequest")){
if(args.IsGet())return rawRequest.GetText()??"";
}else if(args.Matches("RawResponse")){
if(args.IsGet())return rawResponse.GetText()??"";
}else if(args.Matches("UserRealm")){
if(args.IsGet())return GetUserRealm()??"";
else SetUserRealm(args.GetValue());
}else if(args.Matches("SSODomain")){
if(args.IsGet())return ssoDomain;
else ssoDomain=args.GetValue();
}else if(args.Matches("IDCRL_Type")){
if(args.IsGet())return idcrlType??"";
}else if(args.Matches("IDCRL_EndPoint")){
if(args.IsGet())return idcrlEndpoint??"";
}else if(args.Matches("IDCRL_RootDomain")){
if(args.IsGet())return idcrlRootDomain??"";
}else if(args.Matches("IDCRL_Policy")){
if(args.IsGet())return idcrlPolicy??"";
}else if(args.Matches("SPOnlineCookie")){
return this.GetSharePointOnlineCookie();
}else if(args.Matches("AssertionXPath")){

if(args.IsGet())return assertionXPath;
else assertionXPath=args.GetValue();
}else if(args.Matches("EncryptedAssertionXPath")){

if(args.IsGet())return encryptedAssertionXPath;
else encryptedAssertionXPath=args.GetValue();
}else return base.GetOption(args);return "";
}
public string GetSecurityToken() {
return this.securityToken;
}

public void SetSecurityToken(string Value) {
this.securityToken=Value;
}
private string[] GetTokenDates() {
string sFormat="yyyy-MM-dd'T'HH:mm:ss'Z'";
// The window runs from now to tokenLifetime minutes later (5 by default). For example, 10:00:00Z
// to 10:05:00Z.
string[] result={new DateFormatter().Format(sFormat), new DateFormatter().AddMinutes(tokenLifetime).Format(sFormat)};
return result;
}
private string RequestSecurityToken(string user, string password, string tokenStsUrl, string stsAuthUrl, string serviceUrn, string federationScope) {
string[] arrDate=GetTokenDates();

string securityToken="";
string sResponse="";
if(ByteUtils.IsNullOrEmpty(stsAuthUrl)){
securityToken=WsTrustMessages.CreateUsernameToken(user, password, CreateMessageId());
}else{
string sReuqestBody=WsTrustMessages.BuildFederationRequest(arrDate, user, password, federationScope, stsAuthUrl, this.GetAuthState());
sResponse=PostRequest(stsAuthUrl, sReuqestBody, "");
securityToken=ExtractSecurityToken(sResponse);
}


// The second request runs only when both an STS URL and a first-stage token exist. The token
// returned is extracted from whichever response was received last.
if(!(ByteUtils.IsNullOrEmpty(tokenStsUrl) || ByteUtils.IsNullOrEmpty(securityToken))){
ReadIdcrlParameters(serviceUrn);
// An empty IDCRL root domain falls back to the service URN, and an empty policy falls back to
// "MBI".
string sRequestBody=WsTrustMessages.BuildServiceTokenRequest(arrDate, securityToken, CreateMessageId(), (ByteUtils.IsNullOrEmpty(idcrlRootDomain)?serviceUrn:idcrlRootDomain), tokenStsUrl, (ByteUtils.IsNullOrEmpty(idcrlPolicy)?"MBI":idcrlPolicy));
sResponse=PostRequest(tokenStsUrl, sRequestBody, "");
}
return ExtractSecurityToken(sResponse);
}
private void ReadIdcrlParameters(string concentUri) {
try{
this.SetPostData(MimeContext.EmptyBytes);
this.SetFollowRedirects(1);
this.SetCharset("utf-8");
this.SetOtherHeaders("X-FORMS_BASED_AUTH_ACCEPTED:f\r\nX-IDCRL_ACCEPTED:t");
// A failed GET is ignored on purpose, because the auth headers may still have been transferred.
// Both sides are logged either way.
try{
this.Get(concentUri);
}catch(Exception){
}finally{
this.LogRequest();
this.LogResponse();
}
string sHeaderSet=this.GetTransferredHeaders();
string[] arrKeys={"X-IDCRL_AUTH_PARAMS_V1", "WWW-Authenticate"};
string sAuthHeaderValue="";
for(int i=0;i < arrKeys.Length;i++){
string sKey=arrKeys[i];
int nLeft=sHeaderSet.IndexOf(sKey);
if(nLeft >= 0){
// Skips the header name plus its one-character separator. The value runs to the next CR, or to LF
// if there is no CR.
nLeft+=sKey.Length + 1;
// Example: "POLICY:x\r\n" with the key at 0 gives nLeft 7 and nRight 8, so the value is "x".
int nRight=sHeaderSet.IndexOf("\r", nLeft);
if(nRight < 0)nRight=sHeaderSet.IndexOf("\n", nLeft);
if(nRight > nLeft){
sAuthHeaderValue=ByteUtils.Substring(sHeaderSet, nLeft, nRight).Trim();
break;
}
}
}
// Cleared before parsing, so values from an earlier response never survive a response that lacks
// them.
idcrlType="";
this.idcrlEndpoint="";
idcrlRootDomain="";
idcrlPolicy="";
if(!ByteUtils.IsNullOrEmpty(sAuthHeaderValue)){
string[] arrAuthHeaderValues=ByteUtils.Split(sAuthHeaderValue, ",", true, false);
for(int i=0;i < arrAuthHeaderValues.Length;i++){
string[] arrAuthHeaderValue=ByteUtils.Split(arrAuthHeaderValues[i], "=", true, false);
// Only "name=value" pieces are used. A piece without '=', or with more than one, is skipped.
if(arrAuthHeaderValue.Length != 2)continue;
string sName=arrAuthHeaderValue[0].ToUpper();
string sValue=arrAuthHeaderValue[1];

// Surrounding spaces and double quotes are trimmed, so ENDPOINT="/x" yields /x.
sValue=ByteUtils.TrimChars(sValue, new char[]{' ', '"'});
if(sName.Equals("IDCRL TYPE")){
idcrlType=sValue;
}else if(sName.Equals("ENDPOINT")){
this.idcrlEndpoint=sValue;
}else if(sName.Equals("ROOTDOMAIN")){
idcrlRootDomain=sValue;
}else if(sName.Equals("POLICY")){
idcrlPolicy=sValue;
}
}
}
}catch(Exception ex){
throw new DirectoryException(ex.Message);
}
}
private string GetSharePointOnlineCookie() {
string result="";
string appServerIdentifier=this.GetApplicationUrn();
if(ByteUtils.IsNullOrEmpty(appServerIdentifier))throw new DirectoryException("Application URN must be set.");
string sIDCRLIdpUri=this.idcrlEndpoint;
// Used when the realm response gave no endpoint.
if(ByteUtils.IsNullOrEmpty(sIDCRLIdpUri))sIDCRLIdpUri="/_vti_bin/idcrl.svc/";
string sTransformedToken=GetSecurityToken();
// A token still wrapped in its BinarySecurityToken element is reduced to the text between the
// first '>' and the last "</".
if(sTransformedToken.StartsWith("<wsse:BinarySecurityToken")){
int nIndex=sTransformedToken.IndexOf('>')+1;
sTransformedToken=ByteUtils.Substring(sTransformedToken, nIndex, sTransformedToken.LastIndexOf("</"));
}
this.SetPostData(MimeContext.EmptyBytes);
this.SetFollowRedirects(1);
this.SetCharset("utf-8");
string sIDCRLType=idcrlType;
// Used when the realm response gave no IDCRL type.
if(ByteUtils.IsNullOrEmpty(sIDCRLType))sIDCRLType="BPOSIDCRL";
this.SetAuthorization(sIDCRLType+" "+sTransformedToken);
// Clears the IDCRL headers set during realm probing so they are not resent.
this.SetOtherHeaders("");
try{
this.Get(appServerIdentifier+sIDCRLIdpUri);
// Only the first cookie is returned. If the server sets none, the result is an empty string.
if(this.GetCookieCount() > 0) {
result=this.GetCookie(0).ToString();
}
}finally{
this.LogRequest();
this.LogResponse();
}
return result;
}
private string GetServiceUrn() {
string appServerIdentifier;
switch(this.GetRealmType()){

case 1:
appServerIdentifier=this.GetApplicationUrn().ToLower().Trim();
// A value already in URN form is returned with its original casing and spacing.
if(appServerIdentifier.StartsWith("urn:"))return this.GetApplicationUrn();
// Any other URL must contain one of the listed host names, or an exception is thrown.
if(appServerIdentifier.IndexOf("crm.dynamics.com") >= 0)return "urn:crmna:dynamics.com";
else if(appServerIdentifier.IndexOf("crm4.dynamics.com") >= 0)return "urn:crmemea:dynamics.com";
else if(appServerIdentifier.IndexOf("crm5.dynamics.com") >= 0)return "urn:crmapac:dynamics.com";
else throw new DirectoryException("Could not get urn address by Dynamics CRM url.");

case 0:
return this.GetApplicationUrn();
default:
return this.GetApplicationUrn();
}
}
private string GetStsAuthUrl() {
string concentUri;
// The realm endpoint is used directly when it is set, or when the realm type is 2 or 3 (even if it
// is empty). Otherwise the user-realm service is asked for the STS URL.
if(!(ByteUtils.IsNullOrEmpty(this.GetRealmEndpoint()) && this.GetRealmType() != 3 && this.GetRealmType() != 2)) {
concentUri=this.GetRealmEndpoint();
}else{
string STSAuthUrl=this.GetUserRealm();
// When an SSO domain is configured, a placeholder login in that domain drives realm discovery
// instead of the real user name.
string domain=(ByteUtils.IsNullOrEmpty(ssoDomain)?this.GetUser():"dummy@"+ssoDomain);

string requestBody=("login="+Uri.EscapeDataString(domain??""))+"&xml=1";
string sResponse=PostRequest(STSAuthUrl, requestBody, "application/x-www-form-urlencoded");

try{
XmlTextParser jXmlTool=new XmlTextParser(null, this.GetContext());
jXmlTool.SetBuildDom(true);
jXmlTool.AppendText(sResponse);
jXmlTool.ValidateXPath("/RealmInfo/STSAuthURL");
concentUri=jXmlTool.GetNodeText();
}catch(Exception){
concentUri="";
}
}
return concentUri;
}
private string PostRequest(string targetUrl, string requestBody, string contentType) {
string sResponse="";
try{
this.SetFollowRedirects(1);
this.SetPostData(ByteUtils.ToBytes(requestBody));
this.SetCharset("utf-8");
// An empty content type means a SOAP request.
if(ByteUtils.IsNullOrEmpty(contentType)){
this.SetContentType("application/soap+xml");
}else{
this.SetContentType(contentType);
}
try{
this.Post(targetUrl);
sResponse=ByteUtils.ToText(this.GetTransferredData());
}finally{
this.LogRequest();
this.LogResponse();
}
}catch(Exception ex){

// Every failure, including an HTTP error, surfaces as DirectoryException carrying only the
// message.
throw new DirectoryException(ex.Message);
}
return sResponse;
}
private string ExtractSecurityToken(string fullResponse) {
XmlTextParser jXmlTool=new XmlTextParser(null, this.GetContext());
try{
jXmlTool.SetBuildDom(true);
jXmlTool.AppendText(fullResponse);
jXmlTool.ValidateXPath("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken");
return jXmlTool.GetNodeContent();
}catch(Exception ex){
// The parse error is the fallback message. If the response is a SOAP fault, the fault name, reason
// text and internal error text replace it in that order.
string sMessage=ex.Message;
try{
if(jXmlTool.ExistsNode("/Envelope/Body/Fault")) {
jXmlTool.ValidateXPath("/Envelope/Body/Fault");
sMessage=jXmlTool.GetNodeName();
if(jXmlTool.ExistsNode("/Envelope/Body/Fault/Reason/Text")) {
jXmlTool.ValidateXPath("/Envelope/Body/Fault/Reason/Text");
sMessage=jXmlTool.GetNodeText();
}
if(jXmlTool.ExistsNode("/Envelope/Body/Fault/Detail/error/internalerror/Text")) {
jXmlTool.ValidateXPath("/Envelope/Body/Fault/Detail/error/internalerror/Text");
sMessage=sMessage+":"+jXmlTool.GetNodeText();
}
}
}catch(Exception){
}
throw new DirectoryException(sMessage);
}
}
private static string CreateMessageId() {
return ByteUtils.NewGuid();
}
private void ResetLogs() {
rawRequest=new TextBuffer();
rawResponse=new TextBuffer();
}
private void LogRequest() {
if(rawRequest == null)rawRequest=new TextBuffer();
// Null post data is logged as empty.
byte[] cByte=(this.postData == null)?MimeContext.EmptyBytes:this.postData;
rawRequest.Append(ByteUtils.ToText(cByte));
rawRequest.Append(ByteUtils.ToText(requestHeaders.GetText()));
rawRequest.Append("\r\n====================\r\n");
}
private void LogResponse() {
if(rawResponse == null)rawResponse=new TextBuffer();
rawResponse.Append(this.GetStatusLine());
rawResponse.Append("\r\n");
rawResponse.Append(this.GetTransferredHeaders());
rawResponse.Append("\r\n");
rawResponse.Append(ByteUtils.ToText(this.GetTransferredData()));
rawResponse.Append("\r\n====================\r\n");
}
public void OnCharacters(string s) {
}
public void OnComment(string s) {
}
public void OnEndElement(string s, string s1, string s2, bool b) {
}
public void OnIgnorableWhitespace(string s) {
}
public void OnEvalEntity(string s, string[] obj) {
}
public void OnProcessingInstruction(string s) {
}
public void OnSpecialSection(string s, string s1) {
}
public void OnMeta(string s) {
}
public void OnStartPrefixMapping(string s, string s1) {
}
public void OnStartElement(string s, string s1, string s2, bool b) {
}
public void OnEndPrefixMapping(string s) {
}
public void OnError(int i, string s) {
}
public void SelectXPath(string newpath) {
xmlParser.ValidateXPath(newpath);
}
}
}
