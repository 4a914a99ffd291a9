namespace ODataProvider
{
	/// <summary>The owner a SharePoint SOAP client is made for; the client keeps it.</summary>
	internal interface ComponentOwner
	{
	}

	/// <summary>The host a sign-in session is made for; the session keeps it.</summary>
	internal interface HostContext
	{
	}
}
