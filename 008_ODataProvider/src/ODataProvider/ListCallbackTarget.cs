namespace ODataProvider
{
	/// <summary>Receives what ListItemsClient reads: uploaded files, list item rows, status.</summary>
	internal interface ListCallbackTarget
	{
		void MQ(string fileName);
		void xk(int row, string id, string title, string created);
		void IH(int code, string message);
	}
}

namespace ODataProvider
{
	/// <summary>Receives the views ListViewOperations reads, and its status lines.</summary>
	internal interface ListViewSink
	{
		void xR(string id, string name, string type, string url, bool isDefault);
		void IJ(int code, string text);
	}

	/// <summary>Receives the permissions PermissionsClient reads, and its status lines.</summary>
	internal interface PermissionCallbackTarget
	{
		void xk(string memberId, int mask, bool memberIsUser, bool memberGlobal, string login);
		void IQ(int code, string text);
	}
}
