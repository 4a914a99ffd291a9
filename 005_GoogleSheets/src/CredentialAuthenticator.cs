/*
 * Joins the authorization id, user name and password with NUL characters, as "z\0u\0p", and
 * encodes that string with TextCodec.W when an encryption key is set.
 */
using System;

namespace GoogleSheets
{
 internal sealed class CredentialAuthenticator : AuthenticatorBase
 {
  public override String ComputeResponse(String userName, String password, String authorizationId) {
   String response = authorizationId + "\0" + userName + "\0" + password;
   if(encryptionKey != -1) {
    response = TextCodec.W(encryptionKey, response);}
   return response;} }}
