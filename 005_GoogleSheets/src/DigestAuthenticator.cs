/*
 * Computes digest challenge-response strings. ParseChallenge is called once per server message:
 * the first non-empty call reads charset, qop, algorithm, realm, nonce and opaque and may generate
 * a client nonce, and the second stores rspauth. ComputeResponse then hashes A1 and A2 built in
 * one reused DigestBuffer and assembles the reply fields. All hashing and encoding goes through
 * one static DigestEngine, locked per call. When an encryption key is set, the incoming challenge
 * is decoded and the outgoing reply encoded with it.
 */
using System;

namespace GoogleSheets
{
 internal sealed class DigestAuthenticator : AuthenticatorBase
 {
  /// <summary>
  /// Single byte 58, ASCII ':', placed between the hashed fields.
  /// </summary>
  private static byte[] separator;
  private static DigestEngine engine;
  static DigestAuthenticator() {
   byte[] colon = new byte[1];
   colon[0] = 58;
   separator = colon;
   engine = new DigestEngine(null, new object());
   engine.qq(false);}
  /// <summary>
  /// Counts non-empty challenges: 1 reads the initial challenge, 2 reads rspauth, and later calls
  /// only increment it.
  /// </summary>
  private int step = 1;
  private string method = "AUTHENTICATE";
  private String digestUri = "";
  private String realm = "";
  private String nonce = "";
  private String opaque = "";
  private String algorithm = "MD5";
  private String qop = "";
  private String clientNonce = "";
  private String charset = "utf-8";
  /// <summary>
  /// Post-incremented by each ComputeResponse, so successive replies send 1, 2, 3; SetUri resets it
  /// to 1.
  /// </summary>
  private int nonceCount = 1;
  /// <summary>
  /// Used in A2 only when qop is auth-int or auth-conf.
  /// </summary>
  private String entityBodyHash = "00000000000000000000000000000000";
  private String serverAuth = "";
  public String GetServerAuth() {return serverAuth;}
  /// <summary>
  /// Stores the client nonce. A value starting with '*' is not replaced by ParseChallenge, and
  /// ComputeResponse strips the '*' before use.
  /// </summary>
  public void SetUri(String value) {
   clientNonce = value;
   nonceCount = 1;}
  public void SetDigestUri(String value) {digestUri = value;}
  public void ParseChallenge(String challenge) {
   // An empty challenge returns without advancing step.
   if(challenge.Length == 0) {
    return; }
   if(encryptionKey != -1) {
    challenge = DecodeText(encryptionKey, challenge, charset);}
   HeaderCollection parameters = ParamParser.h(challenge, ',');
   if(step == 1) {
    charset = ParamParser.p(parameters, "charset");
    if(charset.Length == 0) {
     charset = "utf-8";}
    qop = ParamParser.p(parameters, "qop");
    algorithm = ParamParser.p(parameters, "algorithm");
    if(algorithm.Length == 0) {
     algorithm = "MD5";}
    realm = ParamParser.p(parameters, "realm");
    nonce = ParamParser.p(parameters, "nonce");
    opaque = ParamParser.p(parameters, "opaque");
    // Keeps the first listed option equal to "auth" or "auth-int", so "auth-conf,auth-int" gives
    // "auth-int". If none matches, qop becomes empty and no client nonce is generated.
    if(qop.Length > 0) {
     String[] options = TextCodec.h(qop, ",", true);
     qop = "";
     for(int index = 0; index < options.Length; index ++) {
      if(options[index].Equals("auth") || options[index].Equals("auth-int")) {
       qop = options[index];
       break;}}}
    // The client nonce is the digest of the challenge fields plus BinaryUtil.F(), encoded to a
    // string with id 1.
    if(qop.Length > 0 && ! clientNonce.StartsWith("*")) {
     DigestBuffer seed = new DigestBuffer();
     seed.u(charset);
     seed.m(qop);
     seed.m(algorithm);
     seed.m(realm);
     seed.m(nonce);
     seed.m(opaque);
     seed.d(BinaryUtil.F());
     SetUri(EncodeToString(1, Digest(6, seed.E()), charset));}}
   else if(step == 2) {
    serverAuth = ParamParser.p(parameters, "rspauth");}
   step ++;}
  public override String ComputeResponse(String userName, String password, String authorizationId) {
   String cnonce = clientNonce;
   if(cnonce.StartsWith("*")) {
    cnonce = TextCodec.cu(cnonce, 1); }
   // The count goes through TextCodec.cY(count, 4) and the ToHex encoding to give nc.
   int count = nonceCount ++;
   byte[] nc = Encode(8, TextCodec.cY(count, 4));
   // Only an algorithm name starting with MD5, in any case, sets the id; "md5-sess" also
   // qualifies.
   int hashAlgorithm = - 1;
   if(algorithm.ToUpper().StartsWith("MD5")) {
    hashAlgorithm = 6;}
   DigestBuffer buffer = new DigestBuffer();
   buffer.u(charset);
   buffer.m(userName);
   buffer.s(separator);
   buffer.m(realm);
   buffer.s(separator);
   buffer.m(password);
   // For md5-sess, A1 becomes H(user:realm:password):nonce:cnonce, plus :authzid when one is
   // given.
   if(TextCodec.cx(algorithm, "md5-sess")) {
    buffer.W(Digest(hashAlgorithm, buffer.E()));
    buffer.s(separator);
    buffer.m(nonce);
    buffer.s(separator);
    buffer.m(cnonce);
    if(authorizationId != null && authorizationId.Length > 0) {
     buffer.s(separator);
     buffer.m(authorizationId); }}
   // A1 is captured here because B starts the buffer over for A2.
   byte[] a1 = buffer.E();
   buffer.B(method);
   buffer.s(separator);
   buffer.m(digestUri);
   // A2 is method:digestUri, plus :entityBodyHash for auth-int or auth-conf.
   if(TextCodec.cx(qop, "auth-int") || TextCodec.cx(qop, "auth-conf")) {
    buffer.s(separator);
    buffer.m(entityBodyHash); }
   byte[] a2 = buffer.E();
   buffer.W(ToHex(Digest(hashAlgorithm, a1)));
   buffer.s(separator);
   buffer.m(nonce);
   buffer.s(separator);
   // Without a qop, the hashed string is just hex(H(A1)):nonce:hex(H(A2)).
   if(qop.Length > 0) {
    buffer.s(nc);
    buffer.s(separator);
    buffer.m(cnonce);
    buffer.s(separator);
    buffer.m(qop);
    buffer.s(separator); }
   buffer.s(ToHex(Digest(hashAlgorithm, a2)));
   // response = hex(H(hex(H(A1)):nonce[:nc:cnonce:qop]:hex(H(A2)))), the bracketed part only with a qop.
   byte[] response = ToHex(Digest(hashAlgorithm, buffer.E()));
   // realm, nonce, cnonce, nc and charset are always written; qop and digest-uri only when
   // non-empty.
   buffer.B("username=\""+userName+"\"");
   buffer.m(",realm=\""+realm+"\"");
   buffer.m(",nonce=\""+nonce+"\"");
   buffer.m(",cnonce=\""+cnonce+"\"");
   buffer.m(",nc=").s(nc);
   if(qop.Length > 0) {
    buffer.m(",qop="+qop); }
   if(digestUri.Length > 0) {
    buffer.m(",digest-uri=\""+digestUri+"\""); }
   buffer.m(",response=").s(response);
   buffer.m(",charset="+charset);
   // With a key set, the whole assembled reply is encoded with it before j() returns it as a
   // string.
   if(encryptionKey != - 1) {
    buffer.W(Encode(encryptionKey, buffer.E())); }
   return buffer.j();}
  private static String DecodeText(int algorithmId, String text, String encoding) {
   byte[] bytes = TextCodec.cm(text, encoding);
   return DecodeToString(algorithmId, bytes, encoding);}
  private static String DecodeToString(int algorithmId, byte[] data, String encoding) {
   data = Decode(algorithmId, data);
   return TextCodec.cf(data, encoding);}
  /// <summary>
  /// The engine is shared and stateful: v selects the id, then data is fed and read back, so the
  /// lock keeps concurrent callers from interleaving.
  /// </summary>
  private static byte[] Decode(int algorithmId, byte[] data) {
   byte[] result;
   lock(engine) {
    engine.v(algorithmId);
    engine.E(data);
    engine.L();
    result = engine.v(); }
   return result;}
  private static String EncodeToString(int algorithmId, byte[] data, String encoding) {
   data = Encode(algorithmId, data);
   return TextCodec.cf(data, encoding);}
  private static byte[] Encode(int algorithmId, byte[] data) {
   byte[] result;
   lock(engine) {
    engine.v(algorithmId);
    engine.C(data);
    engine.s();
    result = engine.u(); }
   return result;}
  private static byte[] ToHex(byte[] data) {
   return Encode(8, data);}
  /// <summary>
  /// Digest and ToHex both go through Encode and differ only in the id passed.
  /// </summary>
  private static byte[] Digest(int algorithmId, byte[] data) {
   return Encode(algorithmId, data);} }}
