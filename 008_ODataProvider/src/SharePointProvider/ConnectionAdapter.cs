/*
 * Wraps a ListViewsClient behind flat get, set and action methods, and hands the client's download
 * events on to an optional IConnectionCallback. The adapter passes itself to the client as both
 * event sink and connection base, so events raised while the client works come back through
 * OnMessage, OnBinaryData, OnTextData and OnRowData. Setters and actions turn any ClientException
 * into a ProviderException, while getters let exceptions through as thrown. Dispose releases the
 * client and clears the field, so any call made after it fails.
 */
using System;


namespace SharePointProvider {
  internal class ConnectionAdapter : ConnectionBase, IDownloadEvents, System.IDisposable {
    /// <summary>
    /// Chains with a null callback, so every event the client raises is dropped by the null checks
    /// in the On* handlers.
    /// </summary>
    public ConnectionAdapter() : this(null) {
    }

    /// <summary>
    /// Owned by this adapter and released only by Dispose, which also sets it back to null.
    /// </summary>
    private ListViewsClient client = null;
    /// <summary>
    /// May be null; each event handler checks it before forwarding.
    /// </summary>
    private IConnectionCallback callback = null;

    public ConnectionAdapter(IConnectionCallback c) {
      callback = c;

      // A ClientException thrown during setup is discarded so construction does not fail on it;
      // other exception types still propagate.
      try {
        // The same instance is passed twice, as IDownloadEvents and as ConnectionBase, so the
        // client calls back into this object for both roles.
        client = new ListViewsClient((IDownloadEvents)this, (ConnectionBase)this);
        // These startup values are the ones that SetOptionValue, SetServerUrl, SetConnectTimeout,
        // SetLocale and SetRemoteAddress later replace, because those methods call the same client
        // setters.
        client.SetAuthMode(4);
        ((SharePointClient)client).SetPassword("");
        client.JB(60);
        client.SetSiteUrl("");
        client.SetUserName("");

      } catch(ClientException) {
      }
    }

    /// <summary>
    /// A second call does nothing, because the first one leaves the field null.
    /// </summary>
    public void Dispose() {
      if(client != null) {
        client.Dispose();

        client = null;
      }
    }

    public int GetOptionValue() {
      // Reads through the SharePointClient cast and has no catch, so a ClientException reaches the
      // caller unwrapped.
      int result = ((SharePointClient)client).GetAuthMode();
      return result;
    }

    public void SetOptionValue(int value) {
      try {
        client.SetAuthMode(value);

      } catch(ClientException ex) {
        // Every setter and action below follows this pattern: the original ClientException becomes
        // the wrapped cause of a ProviderException.
        throw new ProviderException(ex);
      }
    }

    public void ExecuteBatch() {
      try {
        client.MM(new BatchCommand());

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetRowLimit(int value) {
      try {
        // SetRowLimit, SetCatalog, SetFilter, SetPageSize and SetQuery all call Xn() again on each
        // use and pass their value to a member of the object it returns.
        client.Xn().P(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetCatalog(string value) {
      try {
        client.Xn().v(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetFilter(string value) {
      try {
        client.Xn().e(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetPageSize(int value) {
      try {
        client.Xn().G(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetQuery(string value) {
      try {
        client.Xn().I(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string GetDataSource() {
      string result = client.GetListName();
      return result;
    }

    public void SetPath(string value) {
      try {
        client.SetAgentString(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    /// <summary>
    /// The value goes to the same SharePointClient SetPassword call that the constructor seeds with
    /// an empty string.
    /// </summary>
    public void SetServerUrl(string value) {
      try {
        ((SharePointClient)client).SetPassword(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void ResetState() {
      try {
        client.Fu(new ResetCommand());

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetLimit(int value) {
      try {
        // SetLimit through SetCertificate each call Bv() again and pass their value to a member of
        // the result.
        client.Bv().L(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetDomain(string value) {
      try {
        client.Bv().W(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetPort(int value) {
      try {
        client.Bv().I(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetPassword(string value) {
      try {
        client.Bv().M(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetRetryCount(int value) {
      try {
        client.Bv().h(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetCertificate(string value) {
      try {
        client.Bv().b(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetConnectTimeout(int value) {
      try {
        // The same client call that the constructor makes for its startup value.
        client.JB(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetLocale(string value) {
      try {
        client.SetSiteUrl(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void SetRemoteAddress(string value) {
      try {
        client.SetUserName(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string GetProxyUrl() {
      string result = client.GetViewFields();
      return result;
    }

    public void SetAuthScheme(string value) {
      try {
        client.SetViewFields(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string GetAuthScheme() {
      string result = client.GetViewId();
      return result;
    }

    public void SetHeader(string value) {
      try {
        client.DecodeValue(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public bool IsEnabled() {
      bool result = client.IsDefaultView();
      return result;
    }

    public void SetEnabled(bool value) {
      try {
        client.SetDefaultView(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string GetVersion() {
      // Returns the client's GetAuthMode result as a string, whereas GetOptionValue reads an int
      // through the SharePointClient cast.
      string result = client.GetAuthMode();
      return result;
    }

    public void SetAlias(string value) {
      try {
        // Unlike SetServerUrl, this calls SetPassword on the client as a ListViewsClient, without
        // the SharePointClient cast.
        client.SetPassword(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string GetProxyHost() {
      string result = client.GetQuery();
      return result;
    }

    public void SetProxyHost(string value) {
      try {
        client.SetQuery(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string GetSiteUrl() {
      string result = client.GetResponse();
      return result;
    }

    public void SetSiteUrl(string value) {
      try {
        client.SetViewType(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void Connect() {
      try {
        // Connect, Commit, Rollback, Begin and Refresh each make exactly one view call on the
        // client, and none of them keeps a returned value.
        client.AddView();

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public string Translate(string value) {
      try {
        // Casts the client to IResponseReader and returns whatever its n call produces.
        return ((IResponseReader)client).n(value);

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void Commit() {
      try {
        client.DeleteView();

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void Rollback() {
      try {
        client.GetView();

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void Begin() {
      try {
        client.GetViewCollection();

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    public void Refresh() {
      try {
        client.UpdateView();

      } catch(ClientException ex) {
        throw new ProviderException(ex);
      }
    }

    /// <summary>
    /// Each handler forwards its arguments unchanged and in order. The handlers are virtual, so a
    /// subclass can intercept events before the callback sees them.
    /// </summary>
    public virtual void OnMessage(int code, string text) {
      if(callback != null) {
        callback.cN(code, text);
      }
    }

    /// <summary>
    /// Arrays are passed by reference, so if the callback writes into flags, the change is visible
    /// to whoever raised the event.
    /// </summary>
    public virtual void OnBinaryData(byte[] data, string value1, string value2, string value3, bool[] flags) {
      if(callback != null) {
        callback.d(data, value1, value2, value3, flags);
      }
    }

    public virtual void OnTextData(string text) {
      if(callback != null) {
        callback.AB(text);
      }
    }

    public virtual void OnRowData(string value1, string value2, string value3, string value4, bool flag) {
      if(callback != null) {
        callback.r(value1, value2, value3, value4, flag);
      }
    }
  }
}
