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
