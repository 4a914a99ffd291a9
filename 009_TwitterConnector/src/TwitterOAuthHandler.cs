/*
 * Runs the Twitter auth command for a connection and saves the resulting tokens on it.
 * PersistTokens fills the request with the auth mode and the connection's user and password, and
 * runs TwitterAuthCommand with this object as receiver. It then reads only the first record
 * collected by ReceiveRow, and writes the token, the secret and an expiry value as connection
 * properties.
 */
using System;
using System.Xml.Serialization;

using System.Data.Common;
using EvdeFen.Sql;


namespace Twitter.Connector {
  /// <summary>
  /// Requests the OAuth tokens from Twitter and stores them on the connection.
  /// </summary>
  internal class TwitterOAuthHandler : IRowReceiver {
    /// <summary>The OAuth token aquired from Twitter.</summary>
    public string AccessToken = "";

    /// <summary>The OAuth secret key aquired from Twitter.</summary>
    public string SecretKey = "";

    public string AuthorizationUrl = "";

    public string Expires = "";
    private ItemList responses = new ItemList();

    public TwitterOAuthHandler() : base() {
    }

    public void PersistTokens(IOperationContext context, ExecutionContext2 request, string authMode) {
      ConnectionInfo connection = (ConnectionInfo) context.GetObject("connection");
      request.SetValue("authmode", authMode);
      request.SetValue("user", connection.GetConnectionProperty("user"));
      request.SetValue("password", connection.GetConnectionProperty("password"));

      context.Run(new TwitterAuthCommand(), request, this);
      // Properties are written only when at least one record came back. A field whose key is
      // missing keeps its previous value, and a failed property write is ignored.
      if (responses.Count() > 0) {
        Item response = (Item) responses.Get(0);
        if (response.CountValues("access_token") > 0) {
          AccessToken = response.GetValue("access_token");
          if (!StringHelper.IsNullOrEmpty(AccessToken)) {
            try {
              connection.SetConnectionProperty("_persist_oauthaccesstoken", AccessToken);
            } catch (System.Exception) { }
          }
        }
        if (response.CountValues("secret_key") > 0) {
          SecretKey = response.GetValue("secret_key");
          if (!StringHelper.IsNullOrEmpty(SecretKey)) {
            try {
              connection.SetConnectionProperty("_persist_oauthaccesstokensecret", SecretKey);
            } catch (System.Exception) { }
          }
        }
        long lifetime = 86400L;
        // Expiry is 86400 plus the current time in whole minutes (600000000 ticks of 100 ns each).
        // It is stored even when no token was returned.
        string expires = (lifetime + System.DateTime.Now.Ticks / 600000000L) + "";
        try {
          connection.SetConnectionProperty("_persist_expires", expires);
        } catch (System.Exception) { }
      }
      responses.Clear();
    }


    public void ReceiveRow(ExecutionContext2 record) {
      Item item = ((RecordAdapter)(object)record).B();
      this.responses.Add(item);
    }
  }

}
