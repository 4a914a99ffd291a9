/*
 * Exception that keeps the numeric code of a ClientException and drops leading ClientException
 * links from its inner-exception chain, so InnerException starts at the first other cause.
 */
using System;

namespace SharePointProvider {
  internal class NativeException : System.SystemException {
    /// <summary>
    /// Stays -1 when no ClientException was supplied.
    /// </summary>
    private int code = -1;

    [System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter = true)]
    public override void GetObjectData(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext context) {
      base.GetObjectData(si, context);
      si.AddValue("code", code);
    }

    /// <summary>
    /// For example, a chain of ClientException, then ClientException, then IOException yields the
    /// IOException, while a chain made only of ClientExceptions yields null.
    /// </summary>
    static Exception SkipClientExceptions(Exception e) {
      while(e != null && e is ClientException) {
        e = e.InnerException;
      }

      return e;
    }

    public NativeException() {
    }
    
    internal NativeException(ClientException e) : this(e.n(), (Exception)e) {
    }

    public NativeException(string msg, Exception e) : base(msg, SkipClientExceptions(e)) {
      if(e != null && e is ClientException) {
        code = ((ClientException)e).j();
      }
    }
  }

}
