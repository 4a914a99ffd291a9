namespace ODataProvider
{
	/// <summary>Receives the views ListViewOperations reads, and its status lines.</summary>
	internal interface ListViewSink
	{
		void xR(string id, string name, string type, string url, bool isDefault);
		void IJ(int code, string text);
	}

	/// <summary>Receives the permissions PermissionsClient reads, and its status lines.</summary>
	internal interface IPermissionCallback
	{
		void xk(string memberId, int mask, bool memberIsUser, bool memberGlobal, string login);
		void IQ(int code, string text);
	}
}
