namespace ODataProvider
{
	/// <summary>
	/// Stand-in: the WS-Trust messages of the SharePoint Online sign-in (the online identity
	/// service's token requests). That sign-in service can't be reached here, so building its
	/// requests is refused.
	/// </summary>
	internal static class WsTrustMessages
	{
		public static string CreateUsernameToken(string user, string password, string messageId)
		{
			throw new DirectoryException(909, "SharePoint Online sign-in is not available.");
		}

		public static string BuildFederationRequest(string[] dates, string user, string password, string federationScope, string stsAuthUrl, int authState)
		{
			throw new DirectoryException(909, "SharePoint Online sign-in is not available.");
		}

		public static string BuildServiceTokenRequest(string[] dates, string securityToken, string messageId, string serviceUrn, string tokenStsUrl, string policy)
		{
			throw new DirectoryException(909, "SharePoint Online sign-in is not available.");
		}
	}
}
