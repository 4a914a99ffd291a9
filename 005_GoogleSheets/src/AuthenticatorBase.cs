/*
 * Abstract base for response builders; an encryptionKey of -1, the default, makes subclasses skip
 * encoding their strings with the key.
 */
using System;

namespace GoogleSheets
{
 internal abstract class AuthenticatorBase
 {
  protected internal int encryptionKey = - 1;
  public void SetEncryptionKey(int key) {encryptionKey = key;}
  protected AuthenticatorBase() {}
  public abstract String ComputeResponse(String userName, String password, String authorizationId); }}
